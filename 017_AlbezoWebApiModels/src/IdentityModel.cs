#region

using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models
{
    /// <summary>
    /// Reference to another record: its id and display name. Abbreviation and Accessible are
    /// filled by the identity access check (the entity code and whether the caller may open it);
    /// references it skips keep their values.
    /// </summary>
    /// <typeparam name="T">Type of the id: Guid, Guid?, string, int, short or bool.</typeparam>
    [DataContract]
    public class IdentityModel<T>
    {
        [DataMember]
        public T Id { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Abbreviation { get; set; }

        [DataMember]
        public bool Accessible { get; set; }
    }
}

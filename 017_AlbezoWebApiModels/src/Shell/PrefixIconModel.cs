using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Icon shown before a field value, chosen by the value (ImageMap).
    /// </summary>
    [DataContract]
    public class PrefixIconModel
    {
        [DataMember]
        public ImageMapModel ImageMap { get; set; }
    }
}

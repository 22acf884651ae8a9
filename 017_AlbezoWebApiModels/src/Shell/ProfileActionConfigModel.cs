using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Cards of profile actions whose captions are resolved together.
    /// </summary>
    [DataContract]
    public class ProfileActionConfigModel : BaseModel
    {
        [DataMember]
        public CardConfigModel[] Actions { get; set; }
    }
}

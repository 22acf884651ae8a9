using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Features of the window a menu item opens.
    /// </summary>
    [DataContract]
    public class WindowFeatures
    {
        [DataMember]
        public bool Fullscreen { get; set; }

        [DataMember]
        public int Height { get; set; }

        [DataMember]
        public bool Resizable { get; set; }

        [DataMember]
        public int Width { get; set; }
    }
}

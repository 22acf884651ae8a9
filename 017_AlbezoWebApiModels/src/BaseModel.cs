#region

using System.Runtime.Serialization;

#endregion

namespace Albezo.WebApi.Models
{
    /// <summary>
    ///     Base "Marker" for all Change Patch Models.
    /// </summary>
    [DataContract]
    public abstract class BaseModel
    {
    }
}

using System;

namespace Albezo.WebApi.Models.Shell
{
    /// <summary>
    /// Quick link of a session (an e-mailed link): its code, the entity it points to and the URL.
    /// Sessions.EntityId may be null.
    /// </summary>
    public class QuickLinkModel
    {
        public string Code { get; set; }

        public Guid? EntityId { get; set; }

        public string QuickLinkUrl { get; set; }
    }
}

/*
 * Declares reading the quick link model for a session id.
 */
namespace Albezo.CommonServices.Shell
{
    using System;
    using Albezo.WebApi.Models.Shell;

    public interface IQuickLinkRepository
    {
        QuickLinkModel Get(Guid sessionId);
    }
}

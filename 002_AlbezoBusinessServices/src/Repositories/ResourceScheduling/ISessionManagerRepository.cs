/*
 * Its single member deletes by a resource id.
 */
using System;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    public interface ISessionManagerRepository
    {
        void Delete(Guid resourceId);
    }
}

/*
 * Declares populating an environment, and preparing one or checking its readiness for a resource
 * and entity.
 */
using System;

namespace Albezo.CommonServices.TempDb
{
    public interface IPopulateEnvironment
    {
        void PopulateEnvironment();
    }

    public interface IPrepareEnvironment
    {
        void PrepareEnvironment(Guid resourceId, Guid entityId);

        bool IsEnvironmentReady(Guid resourceId, Guid entityId);
    }
}

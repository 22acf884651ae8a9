/*
 * Answers with a bool whether a source id has edit access to a target id.
 */
using System;

namespace Albezo.BusinessServices.Resource
{
    public interface IResourceAccessProvider
    {
        bool HasEditAccess(Guid sourceId, Guid targetId);
    }
}

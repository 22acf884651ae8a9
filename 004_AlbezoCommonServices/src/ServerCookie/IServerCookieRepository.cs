/*
 * Declares reading, deleting, inserting and updating a stored record keyed by rid, objId and
 * objId2; both writes take XML text and return a DateTime.
 */
using System;

namespace Albezo.CommonServices.ServerCookie
{
    public interface IServerCookieRepository
    {
        ServerCookieDTO Get(Guid rid, string objId, string objId2);

        void Delete(Guid rid, string objId, string objId2);

        DateTime Update(Guid rid, string objId, string objId2, string xmlStr);

        DateTime Insert(Guid rid, string objId, string objId2, string xmlStr);
    }
}

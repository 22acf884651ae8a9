/*
 * Cookie storage contract: the single-cookie methods take resourceId, objId and objId2, while
 * DeleteCookies and GetCookies leave out objId2 and work on collections.
 */
using System;
using System.Collections.Generic;
using Albezo.WebApi.Models.Cookie;

namespace Albezo.BusinessServices.WebEntities.Cookie
{
    public interface ICookieProvider
    {
        void DeleteCookie(Guid resourceId, string objId, string objId2);
        void DeleteCookies(Guid resourceId, string objId);
        CookieModel GetCookie(Guid resourceId, string objId, string objId2);
        IEnumerable<CookieModel> GetCookies(Guid resourceId, string objId);
        void SaveCookie(CookieModel cookie);
        void SaveCookies(IEnumerable<CookieModel> cookies);
    }
}

namespace Albezo.BusinessServices.Repositories.Cookie
{
    using System;
    using System.Collections.Generic;

    using Albezo.WebApi.Models.Cookie;

    /// <summary>
    /// Cookie Repository.
    /// </summary>
    public interface ICookieRepository
    {
        /// <summary>
        /// Deletes the cookie for the combination of the resource, object type and object id.
        /// </summary>
        /// <param name="resourceId">Resource Identifier</param>
        /// <param name="objId">Object Type</param>
        /// <param name="objId2">Object Identifier</param>
        void DeleteCookie(Guid resourceId, string objId, string objId2);

        /// <summary>
        /// Deletes the cookies for the combination of the resource and object type.
        /// </summary>
        /// <param name="resourceId">Resource Identifier</param>
        /// <param name="objId">Object Type</param>
        void DeleteCookies(Guid resourceId, string objId);

        /// <summary>
        /// Gets the cookie associated with the given identifier, or returns null if no cookie is found.
        /// </summary>
        /// <param name="resourceId">Resource Identifier</param>
        /// <param name="objId">Object Type</param>
        /// <param name="objId2">Object Identifier</param>
        /// <returns>Cookie Model</returns>
        CookieModel GetCookie(Guid resourceId, string objId, string objId2);

        /// <summary>
        /// Gets all of the cookies for the resource and entity type.
        /// </summary>
        /// <param name="resourceId">Resource Identifier</param>
        /// <param name="objId">Object Type</param>
        /// <returns>List of Cookie Models</returns>
        IEnumerable<CookieModel> GetCookies(Guid resourceId, string objId);

        /// <summary>
        /// Saves a cookie.
        /// </summary>
        /// <param name="cookie">Cookie Model</param>
        void SaveCookie(CookieModel cookie);

        /// <summary>
        /// Saves the collection of cookies.
        /// </summary>
        /// <param name="cookies">List of Cookie Models</param>
        void SaveCookies(IEnumerable<CookieModel> cookies);
    }
}

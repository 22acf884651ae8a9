using System;
using System.Collections.Generic;
using Albezo.BusinessServices.Repositories.Cookie;
using Albezo.CommonServices.Extensions;
using Albezo.WebApi.Models.Cookie;

namespace Albezo.BusinessServices.WebEntities.Cookie
{
    /// <summary>
    /// Each method checks its arguments before calling the repository, so a bad argument throws
    /// before any storage call is made.
    /// </summary>
    public class CookieProvider : ICookieProvider
    {
        private ICookieRepository _cookieRepository;

        /// <summary>
        /// Initializes a new instance of the <see cref="CookieProvider" /> class.
        /// </summary>
        /// <param name="cookieRepository"></param>
        public CookieProvider(ICookieRepository cookieRepository)
        {
            // Ensure the bound entity is not null as all our code below makes use of it, so if it is null
            // we want to return an error early on so the code behind will know something went wrong instead
            // of causing null references here in the web entity, which typically propagates up and returns
            // a 500 without any logging, we also want to preserve the HTTP response codes this way that's 
            // why in this instance the exception is thrown rather than handled here.
            cookieRepository.ArgumentIsNotNull(nameof(cookieRepository));
            // The null check above runs before this assignment, so every method below can use the
            // repository without checking for null.
            this._cookieRepository = cookieRepository;
        }


        public void DeleteCookie(Guid resourceId, string objId, string objId2)
        {
            // A Guid is a value type and can never be null, so this check cannot fail; Guid.Empty
            // still gets through.
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));
            // objId2 may be an empty string but not null, while objId must be non-empty.
            objId2.ArgumentIsNotNull(nameof(objId2));
            _cookieRepository.DeleteCookie(resourceId, objId, objId2);
        }

        /// <summary>
        /// Deletes the whole group for objId, where DeleteCookie removes only the one entry keyed
        /// by objId2.
        /// </summary>
        public void DeleteCookies(Guid resourceId, string objId)
        {
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));
            _cookieRepository.DeleteCookies(resourceId, objId);
        }

        public CookieModel GetCookie(Guid resourceId, string objId, string objId2)
        {
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));
            objId2.ArgumentIsNotNull(nameof(objId2));
            return _cookieRepository.GetCookie(resourceId, objId, objId2);
        }

        public IEnumerable<CookieModel> GetCookies(Guid resourceId, string objId)
        {
            resourceId.ArgumentIsNotNull(nameof(resourceId));
            objId.ArgumentIsNotNullOrEmpty(nameof(objId));
            return _cookieRepository.GetCookies(resourceId, objId);
        }

        public void SaveCookie(CookieModel cookie)
        {
            cookie.ArgumentIsNotNull(nameof(cookie));
            _cookieRepository.SaveCookie(cookie);
        }

        public void SaveCookies(IEnumerable<CookieModel> cookies)
        {
            // Only the collection reference is checked; null entries inside it still go to the
            // repository.
            cookies.ArgumentIsNotNull(nameof(cookies));
            _cookieRepository.SaveCookies(cookies);
        }
    }
}

using System;
using System.Net;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.ServerCookie.WCF.DataContracts;
using Csla;
using Csla.Data;

namespace Albezo.CommonServices.ServerCookie
{
    public class ServerCookieService
    {

        #region Constants

        /// <summary>
        /// Members skipped when copying the business object to the data contract, so framework
        /// state is not mapped onto it.
        /// </summary>
        private static readonly string[] IgnoreList = new string[] { "ExternalClient", "MetaDataCheck", "IsChild", "SuppressRuleCheck", "OriginalValueMaps", "PropertySetName", "BusinessRulesCheckProperties", "EnableOrigianlValueTrack", "FieldDataManager" };

        #endregion

        #region Service Operations

        public void DeleteServerCookie1(string rid, string objId)
        {
            DeleteServerCookie2(rid, objId, string.Empty);
        }

        /// <summary>
        /// An empty objId2 is a valid key part; the two-argument forms pass string.Empty for it.
        /// </summary>
        public void DeleteServerCookie2(string rid, string objId, string objId2)
        {
            // Input is checked before new Guid(rid), so a badly formed id gives 400 and not a
            // format exception.
            if (!CPUtilities.ValidateGuid(rid) || string.IsNullOrEmpty(objId))
                throw new Microsoft.ServiceModel.Web.WebProtocolException(HttpStatusCode.BadRequest);

            ServerCookieEntity.DeleteCookie(new Guid(rid), objId, objId2);
        }

        /// <summary>
        /// Retrieve the Server Cookie based on the given identification
        /// </summary>
        /// <param name="rid">The ID for the Resource</param>
        /// <param name="objId">The identification for the Object the cookie applies to </param>
        /// <returns>ServerCookieData</returns>
        public ServerCookieData GetServerCookie1(string rid, string objId)
        {
            return GetServerCookie2(rid, objId, string.Empty);
        }

        /// <summary>
        /// Retrieve the Server Cookie based on the given identification
        /// </summary>
        /// <param name="rid">The ID for the Resource</param>
        /// <param name="objId">The identification for the Object the cookie applies to </param>
        /// <returns>ServerCookieData</returns>
        public ServerCookieData GetServerCookie2(string rid, string objId, string objId2)
        {
            if (!CPUtilities.ValidateGuid(rid) || string.IsNullOrEmpty(objId))
                throw new Microsoft.ServiceModel.Web.WebProtocolException(HttpStatusCode.BadRequest);


            var cookie = ServerCookieEntity.GetCookie(new Guid(rid), objId, objId2);
            // A fetch that finds no row leaves Rid at Guid.Empty, which is how a missing cookie is
            // told apart; the caller then gets null, not 404.
            if (cookie.Rid == Guid.Empty) return null;


            var wcfCookie = new ServerCookieData();
            DataMapper.Map(cookie, wcfCookie, IgnoreList);

            return wcfCookie;
        }

        /// <summary>
        /// Stores the given Server Cookie
        /// </summary>
        /// <param name="cookie">The Server Cookie to store</param>
        /// <returns>ServerCookieData</returns>
        public ServerCookieData SaveServerCookie(ServerCookieData cookie)
        {
            // Missing cookie, empty Rid or empty ObjId returns null instead of raising an error,
            // unlike the get and delete operations.
            if (cookie == null || cookie.Rid == Guid.Empty || string.IsNullOrEmpty(cookie.ObjId))
                return null;

            ServerCookieEntity savedCookie;

            try
            {
                // create new ServerCookieEntity to save
                var cpCookie = ServerCookieEntity.NewCookie(cookie.Rid, Microsoft.JScript.GlobalObject.unescape(cookie.ObjId), Microsoft.JScript.GlobalObject.unescape(cookie.ObjId2), cookie.XMLStr, cookie.IsNew);
                // IsNew chooses between insert and update: when false the entity is marked old and
                // dirty so Save runs the update path.
                savedCookie = cpCookie.Save();
            }
            catch (DataPortalException ex)
            {
                // A RecordNotFoundException from the data layer maps to 404; any other data portal
                // failure maps to 500.
                if (ex.BusinessException is RecordNotFoundException)
                    throw new Microsoft.ServiceModel.Web.WebProtocolException(HttpStatusCode.NotFound);
                else
                    throw new Microsoft.ServiceModel.Web.WebProtocolException(HttpStatusCode.InternalServerError);
            }

            var wcfCookie = new ServerCookieData();
            DataMapper.Map(savedCookie, wcfCookie, IgnoreList);

            return wcfCookie;
        }

        #endregion

    }
}

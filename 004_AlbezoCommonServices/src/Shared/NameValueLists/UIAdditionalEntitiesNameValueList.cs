/*
 * Fetches the additional entities linked to a given entity and request type by calling the
 * UIGetAdditionalEntities stored procedure, and exposes them as a read-only list. The public
 * factory wraps its two arguments in a Csla criteria object, and the data portal routes that
 * criteria to the matching DataPortal_Fetch. That fetch adds language, company-profile and user
 * values taken from Csla's GlobalContext, then stores each row keyed by the additional entity's
 * name. Nothing is cached, so each call queries the database.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Web;
using System.Runtime.Serialization.Formatters.Binary;

using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices;
using CoreBO = Albezo.CommonServices.BO;
using Enums = Albezo.CommonServices.Enumerations;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Each key is an additional entity name, and each value holds that entity's caption and parent
    /// entity.
    /// </summary>
    [Serializable]
    public class UIAdditionalEntitiesNameValueList : CommonServices.BO.CPNameValueListBase<string, UIAdditionalEntitiesNameValueList.UIEntityResult>
    {
        #region " Criteria "

        /// <summary>
        /// Registered Csla properties let the criteria serialize through the data portal with the
        /// rest of the call.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAdditionalEntities : CoreBO.CPCriteriaBase<CriteriaGetAdditionalEntities>
        {
            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
            internal string Entity
            {
                get { return ReadProperty<string>(EntityProperty); }
                set { LoadProperty<string>(EntityProperty, value); }
            }
            public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);
            internal string RequestType
            {
                get { return ReadProperty<string>(RequestTypeProperty); }
                set { LoadProperty<string>(RequestTypeProperty, value); }
            }

            internal CriteriaGetAdditionalEntities() { /* required by MobileFormatter */ }

            internal CriteriaGetAdditionalEntities(string entity, string requestType)
            {
                Entity = entity;
                RequestType = requestType;
            }
        }

        #endregion " Criteria "

        /// <summary>
        /// Results depend on the caller's GlobalContext values as well as on the two arguments, so
        /// the same arguments can return different lists for different users or languages.
        /// </summary>
        public static UIAdditionalEntitiesNameValueList GetAdditionalEntities(string entity, string requestType)
        {
            return Csla.DataPortal.Fetch<UIAdditionalEntitiesNameValueList>(new CriteriaGetAdditionalEntities(entity, requestType));
        }

        #region " Data Access "

        /// <summary>
        /// The list is unlocked for loading and locked again at the end, the same pattern used by
        /// the other name/value lists here.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetAdditionalEntities criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand obj = CPUtilities.GetStoredProcCommand(db, "UIGetAdditionalEntities"))
            {
                db.AddInParameter(obj, "@Entity", DbType.String, criteria.Entity);
                db.AddInParameter(obj, "@RequestType", DbType.String, criteria.RequestType);
                // Calling ToString on a missing GlobalContext entry throws, so Language,
                // CompanyProfile and LoggedInUser must be set before any fetch.
                db.AddInParameter(obj, "@Lang", DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                // The comparison ignores case, so a profile of "itd" or "ITD" sends 1, while
                // anything else, including "ITDX", sends 0.
                db.AddInParameter(obj, "@ITD", DbType.Byte, (Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD" ? 1 : 0));
                // LoggedInUser must hold text that the Guid constructor accepts; otherwise a
                // FormatException is thrown before the procedure runs.
                db.AddInParameter(obj, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                using (CommonServices.BO.Data.CPSafeDataReader dr = new CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(obj)))
                {
                    while (dr.Read())
                    {
                        // If the procedure returns the same AdditionalEntity twice, both pairs are
                        // added under that key.
                        Add(new NameValuePair(dr.GetString("AdditionalEntity"), new UIEntityResult(
                              dr.GetString("AdditionalEntityCaption")
                            , dr.GetString("ParentEntity")

                        )));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion " Data Access "

        /// <summary>
        /// Holds the caption shown for an additional entity and the name of the entity it belongs
        /// to.
        /// </summary>
        [Serializable]
        public class UIEntityResult
        {
            public string AdditionalEntityCaption { get; set; }
            public string ParentEntity { get; set; }
            public UIEntityResult(string caption, string parentEntity)
            {
                AdditionalEntityCaption = caption;
                ParentEntity = parentEntity;
            }
        }
    }
}

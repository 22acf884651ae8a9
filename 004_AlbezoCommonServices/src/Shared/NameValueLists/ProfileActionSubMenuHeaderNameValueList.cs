/*
 * Loads the action sub menu headers that the logged-in user's profile allows for one entity type,
 * as a read-only list keyed by header name. GetActionSubMenuHeaders wraps the entity type in a
 * criteria object and sends it through the CSLA data portal to DataPortal_Fetch. The fetch runs
 * the stored procedure GetActionSubMenuHeadersforProfile. The user, language and company profile
 * come from CSLA's GlobalContext rather than from the caller, so those entries must be set before
 * the call. Each returned row becomes a HeaderResult holding the header's id and name.
 */
using System;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Xml;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ProfileActionSubMenuHeaderNameValueList : CPNameValueListBase<String, ProfileActionSubMenuHeaderNameValueList.HeaderResult>
    {
        #region Factory Methods

        public static ProfileActionSubMenuHeaderNameValueList GetActionSubMenuHeaders(String entityType)
        {
            return Csla.DataPortal.Fetch<ProfileActionSubMenuHeaderNameValueList>
                             (new CriteriaGetHeaderList(entityType));
         }

        #endregion

        #region Constructor

        public ProfileActionSubMenuHeaderNameValueList() { }

        #endregion

        #region Data Access

        #region Criteria

        /// <summary>
        /// Used to indentify what to pass back in the result set.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetHeaderList : CPCriteriaBase<CriteriaGetHeaderList>
        {
            #region Properties
            internal String EntityType
            {
                get { return ReadProperty<String>(EntityTypeProperty); }
                set { LoadProperty<String>(EntityTypeProperty, value); }
            }
            #endregion

            #region Constructors
            internal CriteriaGetHeaderList()
            {
                // force use of factory methods
            }

            internal CriteriaGetHeaderList(String entityType)
            {
                EntityType = entityType;
            }
            #endregion

            #region Property Defs
            public static readonly PropertyInfo<String> EntityTypeProperty = RegisterProperty<String>(c => c.EntityType);

            #endregion
        }

        /// <summary>
        /// Holds one action sub menu header.
        /// </summary>
        [Serializable]
        public class HeaderResult
        {
            /// <summary>
            /// The GUID and display name of one header, copied from a single result row; both
            /// setters are public, so the values can be changed after loading.
            /// </summary>
            public Guid HeaderId { get; set; }
            public string HeaderName { get; set; }

            public HeaderResult(Guid HeaderId, string HeaderName)
            {
                this.HeaderId = HeaderId;
                this.HeaderName = HeaderName;
            }
        }

        /// <summary>
        /// Load the NameValueListBase object with the action sub menu headers
        /// of the logged in user's profile for the given entity.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetHeaderList criteria)
        {
            // Notifications stay off and the list stays writable during the load, because Add
            // needs IsReadOnly false; both are restored at the end.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            XmlDocument _criteriaXML = null;
            _criteriaXML = new XmlDocument();
            _criteriaXML.LoadXml("<headers/>");
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand myCommand = CPUtilities.GetStoredProcCommand(db, "GetActionSubMenuHeadersforProfile"))
            {
                // GlobalContext["LoggedInUser"] must hold text that parses as a GUID. A missing
                // entry or any other text throws before the procedure runs.
                db.AddInParameter(myCommand, "@ResourceId", System.Data.DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(myCommand, "@Entity", System.Data.DbType.String, criteria.EntityType);
                // The Language entry must be present, since ToString on a missing entry throws.
                db.AddInParameter(myCommand, "@Lang", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                // The flag is true only when the CompanyProfile entry, upper-cased with invariant
                // culture, equals "ITD". Thus "itd" and "ITD" give true, and "ITDX" gives false.
                db.AddInParameter(myCommand, "@ITDFlag", System.Data.DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? true : false);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(myCommand)))
                {
                    while (reader.Read())
                    {
                        // The header name is both the key and the HeaderName of the value. Two
                        // headers with the same name give two entries with the same key.
                        Add(new NameValuePair
                            (reader.GetString("HeaderName"),
                                 new HeaderResult(reader.GetGuid("HeaderId"),
                                     reader.GetString("HeaderName"))));
                    }
                }
            }
            _criteriaXML = null;
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        #endregion


      
    }
}

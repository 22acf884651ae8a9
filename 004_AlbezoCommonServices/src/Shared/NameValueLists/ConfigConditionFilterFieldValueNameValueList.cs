/*
 * Builds a read-only lookup list of field values for configuration condition filters from the
 * stored procedure GetConfigConditionFilterFieldValues. Callers use GetFieldValueList, which packs
 * its nine arguments into a CriteriaGetFieldValueList and passes it to the CSLA data portal. The
 * portal then runs the DataPortal_Fetch overload that takes that criteria type. Each result row
 * becomes a name/value pair keyed by the first column, holding a FieldValueResult built from the
 * first two columns. The list is unlocked only while it is being filled.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System;
using System.Data;
using System.Data.Common;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ConfigConditionFilterFieldValueNameValueList : CPNameValueListBase<String, ConfigConditionFilterFieldValueNameValueList.FieldValueResult>
    {
        /// <summary>
        /// Read-only item for one row. The private setters mean Id and Description can only be set
        /// through the two-argument constructor.
        /// </summary>
        [Serializable]
        public class FieldValueResult : CPReadOnlyBase<FieldValueResult>
        {

            public static readonly PropertyInfo<String> IdProperty = RegisterProperty<String>(c => c.Id);
            public String Id
            {
                get { return this.GetProperty(FieldValueResult.IdProperty); }
                private set { this.LoadProperty(FieldValueResult.IdProperty, value); }
            }

            public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
            public String Description
            {
                get { return GetProperty(FieldValueResult.DescriptionProperty); }
                private set { LoadProperty(FieldValueResult.DescriptionProperty, value); }
            }

            public FieldValueResult()
            { }

            /// <summary>
            /// Both values are stored through LoadProperty, which sets them directly without
            /// running business rules or authorization checks.
            /// </summary>
            public FieldValueResult(String id, String description)
            {
                Id = id;
                Description = description;
            }
        }//End Class

        /// <summary>
        /// Used to filter the retrieved list
        /// </summary>
        public static ConfigConditionFilterFieldValueNameValueList GetFieldValueList(string searchCriteria, string LookupId, string LookupObject, string LookupType, string LevelType, string LevelId, string Entity, bool bPlanningRequest, string BillingOfficeId)
        {
            // The portal picks the DataPortal_Fetch overload whose parameter type matches the
            // criteria object. The result is not cached here, so every call runs the stored
            // procedure again.
            return DataPortal.Fetch<ConfigConditionFilterFieldValueNameValueList>(
                new CriteriaGetFieldValueList(searchCriteria,
                    LookupId, LookupObject, LookupType, LevelType, LevelId, Entity, bPlanningRequest, BillingOfficeId));
        }

        protected void DataPortal_Fetch(CriteriaGetFieldValueList criteria)
        {
            // Notifications are switched off and the read-only lock is lifted so that Add is
            // accepted while rows are loaded. A locked list would refuse the additions.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            String val;
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand objCommand =
                CPUtilities.GetStoredProcCommand(db, "GetConfigConditionFilterFieldValues"))
            {
                // Each criteria value goes in as a typed parameter rather than being concatenated
                // into command text. The names must match the parameters the stored procedure
                // declares.
                db.AddInParameter(objCommand, "@searchTxt", DbType.String, criteria.SearchCriteria);
                db.AddInParameter(objCommand, "@LookupId", DbType.String, criteria.LookupId);
                db.AddInParameter(objCommand, "@LookupObject", DbType.String, criteria.LookupObject);
                db.AddInParameter(objCommand, "@LookupType", DbType.String, criteria.LookupType);
                db.AddInParameter(objCommand, "@LevelType", DbType.String, criteria.LevelType);
                db.AddInParameter(objCommand, "@LevelId", DbType.String, criteria.LevelId);
                db.AddInParameter(objCommand, "@Entity", DbType.String, criteria.Entity);
                db.AddInParameter(objCommand, "@bPlanningRequest", DbType.Boolean, criteria.bPlanningRequest);
                db.AddInParameter(objCommand, "@BillingOfficeId", DbType.String, criteria.BillingOfficeId);
                // The reader is disposed when its using block ends, which is before the command is
                // disposed.
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    while (dr.Read())
                    {
                        // Column 0 is read as a string and serves as both the pair's key and the
                        // item's Id. Column 1 goes through GetValue and ToString, so any column
                        // type becomes text; for example, an integer 5 becomes "5". Rows are added
                        // in the order the procedure returns them, with no check here for repeated
                        // keys.
                        val = dr.GetString(0);
                        this.Add(new NameValuePair(val,
                                new FieldValueResult(val, dr.GetValue(1).ToString())));
                    }
                }
            }
            // The lock is restored before notifications resume, so listeners only ever see a
            // finished, read-only list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Carries the search values across the data portal. It is serializable so it can be sent
        /// to wherever the fetch runs.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetFieldValueList : CPCriteriaBase<CriteriaGetFieldValueList>
        {
            /// <summary>
            /// Each value is registered as a CSLA property so it is serialized with the criteria.
            /// The internal ReadProperty and LoadProperty accessors read and write it without
            /// authorization checks.
            /// </summary>
            public static readonly PropertyInfo<string> SearchCriteriaProperty = RegisterProperty<String>(c => c.SearchCriteria);
            internal String SearchCriteria
            {
                get { return ReadProperty(SearchCriteriaProperty); }
                set { LoadProperty(SearchCriteriaProperty, value); }
            }

            public static readonly PropertyInfo<string> LookupIdProperty = RegisterProperty<String>(c => c.LookupId);
            internal String LookupId
            {
                get { return ReadProperty(LookupIdProperty); }
                set { LoadProperty(LookupIdProperty, value); }
            }

            public static readonly PropertyInfo<string> LookupObjectProperty = RegisterProperty<String>(c => c.LookupObject);
            internal String LookupObject
            {
                get { return ReadProperty(LookupObjectProperty); }
                set { LoadProperty(LookupObjectProperty, value); }
            }

            public static readonly PropertyInfo<string> LookupTypeProperty = RegisterProperty<String>(c => c.LookupType);
            internal String LookupType
            {
                get { return ReadProperty(LookupTypeProperty); }
                set { LoadProperty(LookupTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> LevelTypeProperty = RegisterProperty<String>(c => c.LevelType);
            internal String LevelType
            {
                get { return ReadProperty(LevelTypeProperty); }
                set { LoadProperty(LevelTypeProperty, value); }
            }


            public static readonly PropertyInfo<string> LevelIdProperty = RegisterProperty<String>(c => c.LevelId);
            internal String LevelId
            {
                get { return ReadProperty(LevelIdProperty); }
                set { LoadProperty(LevelIdProperty, value); }
            }

            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<String>(c => c.Entity);
            internal String Entity
            {
                get { return ReadProperty(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            public static readonly PropertyInfo<bool> bPlanningRequestProperty = RegisterProperty<bool>(c => c.bPlanningRequest);
            internal bool bPlanningRequest
            {
                get { return ReadProperty(bPlanningRequestProperty); }
                set { LoadProperty(bPlanningRequestProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingOfficeIdProperty = RegisterProperty<String>(c => c.BillingOfficeId);
            internal String BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> SelectedIdProperty = RegisterProperty<Guid>(c => c.SelectedId);
            internal Guid SelectedId
            {
                get { return ReadProperty(SelectedIdProperty); }
                set { LoadProperty(SelectedIdProperty, value); }
            }

            /// <summary>
            /// Used on server to create the criteria.
            /// </summary>
            internal CriteriaGetFieldValueList()
            { /* no-op */ }


            /// <summary>
            /// Used by UI to set the criteria
            /// </summary>
            internal CriteriaGetFieldValueList(string searchCriteria,
                    string LookupId,
                    string LookupObject,
                    string LookupType,
                    string LevelType,
                    string LevelId,
                    string Entity,
                    bool bPlanningRequest,
                    string BillingOfficeId)
            {
                // The constructor copies each argument into its registered property; the fetch
                // later reads these properties back as stored procedure parameters.
                this.SearchCriteria = searchCriteria;
                this.LookupId = LookupId;
                this.LookupObject = LookupObject;
                this.LookupType = LookupType;
                this.LevelType = LevelType;
                this.LevelId = LevelId;
                this.Entity = Entity;
                this.bPlanningRequest = bPlanningRequest;
                this.BillingOfficeId = BillingOfficeId;
            }

        }//End Class

    }
}

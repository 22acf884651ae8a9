/*
 * Loads the active, non-deleted billing offices that one resource may access, filtered by a
 * description prefix, into a read-only list keyed by billing office id. If a second resource id is
 * given, the list keeps only offices that resource may also access. GetList packs its arguments
 * into a criteria object and passes it to the CSLA data portal, which calls DataPortal_Fetch with
 * it. The fetch builds SQL text, binds the parameters, and adds one pair per row whose value is a
 * Result holding the office id, description and cost-rate flag. The list is unlocked, and its
 * change events are suppressed, only while rows are being added.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class OpportunityBillingOfficeNameValueList : CPNameValueListBase<Guid, OpportunityBillingOfficeNameValueList.Result>
    {
        /// <summary>
        /// Passing Guid.Empty as SalesRepId drops the second access check, so only ResourceId's
        /// access decides which offices are returned.
        /// </summary>
        public static OpportunityBillingOfficeNameValueList GetList(Guid ResourceId, Guid SalesRepId, string CurrencyId, string sSearch)
        {
            var criteria = new CriteriaGetOpportunityBillingOffices(ResourceId, SalesRepId, CurrencyId, sSearch);
            return DataPortal.Fetch<OpportunityBillingOfficeNameValueList>(criteria);
        }

        /// <summary>
        /// Called by the data portal with the criteria built in GetList. Read-only mode and change
        /// events are switched off before any Add and restored at the end. An exception during the
        /// read skips the restore lines.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetOpportunityBillingOffices criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            
            // The second join is spliced into the SQL only when SalesRepId is non-empty. Each join
            // needs a matching AccessCheck_BillingOffice row with Accessible set, so with both
            // joins an office is listed only when both resources can reach it. The NOLOCK hints
            // mean rows are read without waiting on other transactions' locks.
            string SQL = @"
SELECT bo.BillingOfficeId,
       bo.DESCRIPTION,
       bo.CostRateToUse
FROM   BillingOffice bo WITH (NOLOCK)
       INNER JOIN AccessCheck_BillingOffice ac WITH (NOLOCK)
         ON ac.ResourceId = @ResourceId
            AND ac.BillingOfficeId = bo.BillingOfficeId
            AND ac.Accessible = 0x1
" + ( !criteria.SalesRepId.Equals(Guid.Empty) ? @"INNER JOIN AccessCheck_BillingOffice acs WITH (NOLOCK)
         ON acs.ResourceId = @SalesRepId
            AND acs.BillingOfficeId = bo.BillingOfficeId
            AND acs.Accessible = 0x1" : string.Empty) + @"
WHERE  bo.Deleted = 0x0
       AND bo.Active = 0x1
       AND bo.[Description] LIKE @Description
ORDER BY Description
";

            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, SQL))
            {
                // The appended % turns LIKE into a prefix match. For example, "Lon" matches
                // "London", and an empty search matches every office. A null SearchString
                // concatenates to just "%". Any % or _ typed into the search also acts as a
                // wildcard.
                db.AddInParameter(dbCommand, "@Description", DbType.String, criteria.SearchString + "%");
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                
                // Uses the same test as the SQL splice, so @SalesRepId is bound exactly when the
                // query text refers to it.
                if (!criteria.SalesRepId.Equals(Guid.Empty))
                {
                    db.AddInParameter(dbCommand, "@SalesRepId", DbType.Guid, criteria.SalesRepId);
                }

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The same BillingOfficeId column supplies both the list key and the
                        // Result's id. Rows arrive, and are added, in Description order.
                        this.Add(new NameValuePair(reader.GetGuid("BillingOfficeId"),
                                                        new Result(reader.GetGuid("BillingOfficeId"),
                                                                    reader.GetString("Description"),
                                                                    reader.GetBoolean("CostRateToUse"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        
        #region Criteria

        /// <summary>
        /// Carries the four lookup values through the data portal. ReadProperty and LoadProperty
        /// skip CSLA authorization checks, so these accessors always read and write the raw values.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunityBillingOffices : CPCriteriaBase<CriteriaGetOpportunityBillingOffices>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> SalesRepIdProperty = RegisterProperty<Guid>(c => c.SalesRepId);

            internal Guid SalesRepId
            {
                get { return ReadProperty<Guid>(SalesRepIdProperty); }
                set { LoadProperty<Guid>(SalesRepIdProperty, value); }
            }

            public static readonly PropertyInfo<string> CurrencyIdProperty = RegisterProperty<string>(c => c.CurrencyId);

            internal string CurrencyId
            {
                get { return ReadProperty<string>(CurrencyIdProperty); }
                set { LoadProperty<string>(CurrencyIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);

            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            internal CriteriaGetOpportunityBillingOffices()
            { }

            internal CriteriaGetOpportunityBillingOffices(Guid resourceId, Guid salesRepId, string currencyId, string searchString)
            {
                ResourceId = resourceId;
                SalesRepId = salesRepId;
                CurrencyId = currencyId;
                SearchString = searchString;
            }
        }

        #endregion

        #region Result

        /// <summary>
        /// One read-only list entry. BillingOfficeId and Description have private setters and can
        /// only be set through the constructor, while CostRateToUse has a public setter.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty =
                RegisterProperty<Guid>(c => c.BillingOfficeId);
            public Guid BillingOfficeId
            {
                // GetProperty applies CSLA read authorization, unlike the ReadProperty calls used
                // in the criteria class.
                get { return GetProperty<Guid>(BillingOfficeIdProperty); }
                private set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> DescriptionProperty =
                RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get { return GetProperty<string>(DescriptionProperty); }
                private set { LoadProperty<string>(DescriptionProperty, value); }
            }

            public static readonly PropertyInfo<bool> CostRateToUseProperty =
                RegisterProperty<bool>(c => c.CostRateToUse);
            public bool CostRateToUse
            {
                get { return GetProperty<bool>(CostRateToUseProperty); }
                set { LoadProperty<bool>(CostRateToUseProperty, value); }
            }

            public Result()
            {}

            public Result(Guid billingOfficeId, String description, bool costRateToUse)
            {
                BillingOfficeId = billingOfficeId;
                Description = description;
                CostRateToUse = costRateToUse;
            }
        }

        #endregion
    }
}

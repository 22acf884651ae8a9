/*
 * Loads one engagement and all its related data from a single call to the stored procedure
 * "daEngagementEdit_GetPK", which returns many result sets. The sets are read in a fixed order:
 * the engagement row, available-to users, allow-edit-to users, taxation, contact and access
 * fields, view fields, audit entries, split billing rules, SLAs, request billing rules and
 * projected resources. Both DataPortal_Fetch overloads follow the same path, and the second also
 * sends a bypass-access flag. Each overload then sets up property tracking and runs the business
 * rules on the loaded object.
 */
using System;
using System.Data;
using System.Data.Common;
using System.ComponentModel;
using System.Transactions;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;
using Csla.Rules.CommonRules;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, Albezo.CommonServices.BO.IChangeTracking, IPropertyTracking, IMetadata
    {
        #region Data Access

        /// <summary>
        /// Get Engagement
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(SingleCriteria<EngagementEntity, Guid> criteria)
        {
            // Create a new instance of a specific object to put the result.
            this.InitializeReferenceTypeProperties();
            // Both initializers run before the database is touched, so they still take effect when
            // the record is missing and the method throws below.
            this.InitializeLists();

            // Create db connector
            SqlDatabase database = CPUtilities.CreateDatabase();

            // Create and execute a Command
            DbCommand command = CPUtilities.GetStoredProcCommand(database, "daEngagementEdit_GetPK");
            database.AddInParameter(command, "@EngagementId", DbType.Guid, criteria.Value);
            // The user id and language come from CSLA's GlobalContext. A null entry makes ToString
            // throw, and a user value that is not a valid Guid string makes the Guid constructor
            // throw FormatException.
            database.AddInParameter(command, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            database.AddInParameter(command, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

            // Create the Engagement object data reader and load it with data
            using (CPSafeDataReader info = new CPSafeDataReader(database.ExecuteReader(command)))
            {
                // The first result set holds the engagement row and only its first row is read. If
                // that set is empty, RecordNotFoundException is thrown before any later result set
                // is consumed.
                if (info.Read())
                {                    
                    this.Fetch(info);
                }
                else
                {
                    throw new RecordNotFoundException();
                }

                #region Read the Result Set for Available To/Allow Edit To

                // Each NextResult call moves the reader to the next result set. The order of these
                // calls must match the order in which the procedure returns its sets, and adding
                // or removing one shifts every mapping after it.
                info.NextResult();
                #region "Available To"
                // One factory builds both user lists, and the last argument tells them apart:
                // false here for available-to, true below for allow-edit-to. The id passed is the
                // object's own EngagementId property, not criteria.Value.
                this.LoadProperty(EngagementAvailableToProperty, EngagementAvailableToEntityList.GetEngagementAvailableToEntityList(info, EngagementId, false));                
                #endregion

                info.NextResult();
                #region "Allow Edit To"
                this.LoadProperty(EngagementAllowEditToProperty, EngagementAvailableToEntityList.GetEngagementAvailableToEntityList(info, EngagementId, true));
                #endregion
                #endregion

                #region Read the Result Set for Taxation
                info.NextResult();
                // Taxation is optional. When this set has no row, EngagementTaxationProperty keeps
                // whatever value it held before this point.
                if(info.Read())
                {
                    LoadProperty(EngagementTaxationProperty, EngagementTaxationEntity.GetItem(info));
                }
                #endregion

                #region Read the result Set for User Access
                info.NextResult();
                if (info.Read())
                {
                    LoadProperty(MainContactPrefixProperty, info.GetString("MainContactPrefix"));
                    LoadProperty(MainContactSuffixProperty, info.GetString("MainContactSuffix"));
                    LoadProperty(MainContactPrimaryPhoneProperty, info.GetString("MainContactPrimaryPhone"));
                    LoadProperty(ClientMainPhoneProperty, info.GetString("ClientMainPhone"));
                    // An integer flag becomes true only when it equals exactly 1. For example, a
                    // CustAccess of 0, 2 or -1 all load as false.
                    LoadProperty(CustAccessProperty, info.GetInt32("CustAccess") == 1 ? true : false);
                    LoadProperty(MainContactAvailableProperty, info.GetInt32("MainContactAvailable") == 1 ? true : false);
                }
                #endregion

                #region Read the result Set for View Fields
                info.NextResult();
                if (info.Read())
                {
                    // These two access values are stored as raw integers, unlike the flag columns
                    // below, which are reduced to booleans by the == 1 test.
                    LoadProperty(AssociatedEngagementAvailableProperty, info.GetInt32("AssociatedEngagementAvailable"));
                    LoadProperty(MainEngagementAccessProperty, info.GetInt32("MainEngagementAccess"));
                    LoadProperty(WorkPerformedforAccessProperty, info.GetInt32("WorkPerformedForAccess") == 1 ? true : false);
                    // The nullable getters keep a database NULL as null, so a missing budget
                    // leaves BudgetId, BudgetCreator and the two budget flags null rather than
                    // zero or false.
                    LoadProperty(SplitPercentProperty, info.GetNullableDecimal("SplitPercent"));
                    LoadProperty(OpportunityAccessProperty, info.GetInt32("OpportunityAccess") == 1 ? true : false);
                    LoadProperty(BudgetIdProperty, info.GetNullableGuid("BudgetId"));
                    LoadProperty(BudgetAllowEditToAllProperty, info.GetNullableBoolean("BudgetAllowEditToAll"));
                    LoadProperty(BudgetAvailableToAllProperty, info.GetNullableBoolean("BudgetAvailableToAll"));
                    LoadProperty(BudgetCreatorProperty, info.GetNullableGuid("BudgetCreator"));
                }
                #endregion

                #region Read the result set for Entity Audit
                info.NextResult();
                // From here on, each list factory receives the reader already on its result set,
                // with no Read call before it, so stepping through the rows happens inside
                // GetList. These lists are loaded whether or not their sets hold rows.
                LoadProperty(EngagementAuditProperty, EngagementAuditEntityList.GetList(info));
                #endregion

                #region Read the result Set for Split Billing Rule
                info.NextResult();
                LoadProperty(SplitBillingRuleProperty, SplitBillingRuleEntityList.GetList(info));
                #endregion

                #region Read the result Set for SLA
                info.NextResult();
                LoadProperty(SLAProperty, SLAEntityList.GetList(info));
                #endregion

                #region Read the result Set for Request Billing Rule
                info.NextResult();
                LoadProperty(RequestBillingRuleProperty, RequestBillingRuleEntityList.GetList(info));
                #endregion

                #region Read the result Set for Projected Resource
                info.NextResult();
                // Projected resources are the last set read. Any later sets the procedure might
                // return are left unread when the reader is disposed.
                LoadProperty(ProjectedResourceProperty, ProjectedResourceEntityList.GetList(info));
                #endregion
            }
            // This call sits after the using block, so the reader is closed and every property has
            // its loaded value first. An exception anywhere above skips both this call and the
            // rule check.
            this.SetupPropertyTracking();

            // CheckRules runs the object's business rules against the fetched values, so
            // broken-rule state matches the loaded data.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Get Engagement
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetEngagement criteria)
        {
            // Create a new instance of a specific object to put the result.
            this.InitializeReferenceTypeProperties();
            // From here the method matches the overload above step for step. The only differences
            // are that the id comes from CriteriaGetEngagement.EngagementId and that
            // @BypassAccessCheck is sent.
            this.InitializeLists();

            // Create db connector
            SqlDatabase database = CPUtilities.CreateDatabase();

            // Create and execute a Command
            DbCommand command = CPUtilities.GetStoredProcCommand(database, "daEngagementEdit_GetPK");
            database.AddInParameter(command, "@EngagementId", DbType.Guid, criteria.EngagementId);
            database.AddInParameter(command, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            database.AddInParameter(command, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
            // The flag is passed to the procedure unchanged. The result-set reading below is the
            // same as in the other overload, so the procedure must return the same sets in the
            // same order whatever the flag's value.
            database.AddInParameter(command, "@BypassAccessCheck", DbType.Boolean, criteria.BypassAccessCheck);

            // Create the Engagement object data reader and load it with data
            using (CPSafeDataReader info = new CPSafeDataReader(database.ExecuteReader(command)))
            {
                if (info.Read())
                {
                    this.Fetch(info);
                }
                else
                {
                    // As above, an empty first set throws at this point, so no partial child data
                    // is loaded into the object.
                    throw new RecordNotFoundException();
                }

                #region Read the Result Set for Available To/Allow Edit To

                info.NextResult();
                #region "Available To"
                // As in the first overload, false selects the available-to list and true, two
                // calls below, the allow-edit-to list, both keyed by the loaded EngagementId.
                this.LoadProperty(EngagementAvailableToProperty, EngagementAvailableToEntityList.GetEngagementAvailableToEntityList(info, EngagementId, false));
                #endregion

                info.NextResult();
                #region "Allow Edit To"
                this.LoadProperty(EngagementAllowEditToProperty, EngagementAvailableToEntityList.GetEngagementAvailableToEntityList(info, EngagementId, true));
                #endregion
                #endregion

                #region Read the Result Set for Taxation
                info.NextResult();
                if (info.Read())
                {
                    LoadProperty(EngagementTaxationProperty, EngagementTaxationEntity.GetItem(info));
                }
                #endregion

                #region Read the result Set for User Access
                info.NextResult();
                if (info.Read())
                {
                    LoadProperty(MainContactPrefixProperty, info.GetString("MainContactPrefix"));
                    LoadProperty(MainContactSuffixProperty, info.GetString("MainContactSuffix"));
                    LoadProperty(MainContactPrimaryPhoneProperty, info.GetString("MainContactPrimaryPhone"));
                    LoadProperty(ClientMainPhoneProperty, info.GetString("ClientMainPhone"));
                    // Only an exact value of 1 becomes true, so a CustAccess of 2 loads as false.
                    LoadProperty(CustAccessProperty, info.GetInt32("CustAccess") == 1 ? true : false);
                    LoadProperty(MainContactAvailableProperty, info.GetInt32("MainContactAvailable") == 1 ? true : false);
                }
                #endregion

                #region Read the result Set for View Fields
                info.NextResult();
                if (info.Read())
                {
                    LoadProperty(AssociatedEngagementAvailableProperty, info.GetInt32("AssociatedEngagementAvailable"));
                    LoadProperty(MainEngagementAccessProperty, info.GetInt32("MainEngagementAccess"));
                    // WorkPerformedForAccess and OpportunityAccess go through the same == 1 test,
                    // while the two preceding access values stay integers.
                    LoadProperty(WorkPerformedforAccessProperty, info.GetInt32("WorkPerformedForAccess") == 1 ? true : false);
                    LoadProperty(SplitPercentProperty, info.GetNullableDecimal("SplitPercent"));
                    LoadProperty(OpportunityAccessProperty, info.GetInt32("OpportunityAccess") == 1 ? true : false);
                    LoadProperty(BudgetIdProperty, info.GetNullableGuid("BudgetId"));
                    LoadProperty(BudgetAllowEditToAllProperty, info.GetNullableBoolean("BudgetAllowEditToAll"));
                    LoadProperty(BudgetAvailableToAllProperty, info.GetNullableBoolean("BudgetAvailableToAll"));
                    LoadProperty(BudgetCreatorProperty, info.GetNullableGuid("BudgetCreator"));
                }
                #endregion

                #region Read the result set for Entity Audit
                info.NextResult();
                // The audit list and the four lists after it read their own rows from the current
                // set, and an empty set still produces a loaded list.
                LoadProperty(EngagementAuditProperty, EngagementAuditEntityList.GetList(info));
                #endregion

                #region Read the result Set for Split Billing Rule
                info.NextResult();
                LoadProperty(SplitBillingRuleProperty, SplitBillingRuleEntityList.GetList(info));
                #endregion

                #region Read the result Set for SLA
                info.NextResult();
                LoadProperty(SLAProperty, SLAEntityList.GetList(info));
                #endregion

                #region Read the result Set for Request Billing Rule
                info.NextResult();
                LoadProperty(RequestBillingRuleProperty, RequestBillingRuleEntityList.GetList(info));
                #endregion

                #region Read the result Set for Projected Resource
                info.NextResult();
                LoadProperty(ProjectedResourceProperty, ProjectedResourceEntityList.GetList(info));
                #endregion
            }
            // Tracking starts only after the reader is disposed and every result set above has
            // been applied to the object.
            this.SetupPropertyTracking();

            BusinessRules.CheckRules();
        }
        #endregion
    }
}

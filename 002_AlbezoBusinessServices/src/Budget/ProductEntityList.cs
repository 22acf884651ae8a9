/*
 * Loads, holds and saves a list of budget product entities through the CSLA data portal. GetList
 * packs its identifiers into a CriteriaLoadProductWorksheet, and DataPortal_Fetch runs one stored
 * procedure that returns two result sets. In the first set, product rows (Type -1 or 1) become
 * list items, and the remaining rows become fiscal periods attached to an already-loaded product.
 * In the second set, milestone rows are attached to their product. FindProduct is the lookup both
 * passes rely on, so each product row must come before its child rows.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BackgroundJobs;

namespace Albezo.BusinessServices.Budget
{
    [Serializable()]
    public class ProductEntityList : CPBusinessListBase<ProductEntityList, ProductEntity>
    {

        #region Business Methods

        /// <summary>
        /// Creates a child product through the data portal from a create criteria and adds it while
        /// list-change notifications are off, so the Add raises no ListChanged event; notifications
        /// are turned back on before the new item is returned.
        /// </summary>
        public ProductEntity NewItem(Guid budgetId, Guid revisionId, Guid fpBillingOfficeId, Guid newBudgetProductId)
        {
            RaiseListChangedEvents = false;
            ProductEntity newItem = DataPortal.CreateChild<ProductEntity>(new ProductEntity.CriteriaCreateProductEntity(budgetId, revisionId, fpBillingOfficeId, newBudgetProductId));
            this.Add(newItem);
            RaiseListChangedEvents = true;
            return newItem;
        }

        #endregion

        /// <summary>
        /// Builds an empty list directly, without a data portal call.
        /// </summary>
        internal static ProductEntityList NewList()
        {
            return new ProductEntityList();
        }

        /// <summary>
        /// The data portal chooses the DataPortal_Fetch overload by criteria type, so this call
        /// ends in DataPortal_Fetch(CriteriaLoadProductWorksheet) below.
        /// </summary>
        public static ProductEntityList GetList(Guid budgetId, Guid engagementId, Guid projectId, Guid revisionId, Guid fpBillingOfficeId, Guid budgetProductId, Boolean bProjectTotal )
        {
            return DataPortal.Fetch<ProductEntityList>(new CriteriaLoadProductWorksheet(budgetId, engagementId, projectId, revisionId, fpBillingOfficeId, budgetProductId,bProjectTotal));
        }

        public ProductEntity FindProduct(Guid id)
        {
            // Linear scan returning the first item whose BudgetProductId equals id, or null when
            // none matches; duplicates after the first are never returned.
            return this.Where(s => s.BudgetProductId == id).FirstOrDefault();
        }

  

        #region Data Access Methods

        /// <summary>
        /// Load list of <see cref="ProductEntityList"/> on Guid
        /// </summary>
        /// <param name="criteria"><see cref="CriteriaLoadProductWorksheet"/></param>
        protected void DataPortal_Fetch(CriteriaLoadProductWorksheet criteria)
        {

            SqlDatabase databaseRef = CPUtilities.CreateDatabase();

            // The procedure name is passed through ParseQueryForTempDb with the logged-in user's
            // id and the budget id; GlobalContext["LoggedInUser"] must hold a value whose string
            // form parses as a Guid, or the Guid constructor throws before the command exists.
            using (DbCommand commandRef = CPUtilities.GetStoredProcCommand(databaseRef, "[~BGT_LoadBAWProductById]".ParseQueryForTempDb(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
            {

                // Parameter names must match those declared by the stored procedure; all seven
                // criteria values are sent, including Guid.Empty ones.
                databaseRef.AddInParameter(commandRef, "@BudgetId", DbType.Guid, criteria.BudgetId);
                databaseRef.AddInParameter(commandRef, "@EngagementId", DbType.Guid, criteria.EngagementId);
                databaseRef.AddInParameter(commandRef, "@ProjectId", DbType.Guid, criteria.ProjectId);
                databaseRef.AddInParameter(commandRef, "@RevisionId", DbType.Guid, criteria.RevisionId);
                databaseRef.AddInParameter(commandRef, "@BillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                databaseRef.AddInParameter(commandRef, "@BudgetProductId", DbType.Guid, criteria.BudgetProductId);
                databaseRef.AddInParameter(commandRef, "@bProjectTotal", DbType.Boolean, criteria.bProjectTotal);

                using (CPSafeDataReader reader = new CPSafeDataReader(databaseRef.ExecuteReader(commandRef)))
                {
                    //Turn off notification
                    RaiseListChangedEvents = false;

                    // productEntityRef is reused for every row: the product just added for Type -1
                    // or 1, or the looked-up owner for a period row.
                    ProductEntity productEntityRef = null;
                    Guid productIdCheck = Guid.Empty;
                    //Type = -1 is project default row
                    //Type = 1 normal row
                    while (reader.Read())
                    {
                        // Type -1 and 1 rows become products; every other Type value is treated as
                        // a fiscal period row. BudgetId, RevisionId, billing office and engagement
                        // are copied from the criteria, not from the row.
                        if ((reader.GetInt32("Type") == -1) || (reader.GetInt32("Type") == 1))
                        {
                            productEntityRef = ProductEntity.GetItem(reader);
                            productEntityRef.BudgetId = criteria.BudgetId;
                            productEntityRef.RevisionId = criteria.RevisionId;
                            productEntityRef.FPBillingOfficeId = criteria.FPBillingOfficeId;
                            productEntityRef.EngagementId = criteria.EngagementId;
                            this.Add(productEntityRef);
                        }
                        else //type = 0 break out the fiscal periods
                        {
                            //now the fiscal periods
                            productIdCheck = reader.GetGuid("BudgetProductId");
                            // The owning product must already be in the list, meaning the
                            // procedure returns it earlier in this result set; if FindProduct
                            // returns null, the next line dereferences null and throws.
                            productEntityRef = FindProduct(productIdCheck);
                            if (productEntityRef.ProductFiscalPeriods == null)
                            {
                                // The periods list is created lazily on the first period row for a
                                // product, so a product with no period rows keeps whatever GetItem
                                // set.
                                productEntityRef.ProductFiscalPeriods = ProductFiscalPeriodEntityList.NewList();
                            }
                            // Notifications on the child list are suppressed only for this single
                            // Add and restored right after it.
                            productEntityRef.ProductFiscalPeriods.RaiseListChangedEvents = false;
                            productEntityRef.ProductFiscalPeriods.Add(ProductFiscalPeriodEntity.GetItem(reader));
                            productEntityRef.ProductFiscalPeriods.RaiseListChangedEvents = true;

                        }

                    }
                    // result set 2 to load milestones we have problem with
                    reader.NextResult();
                    //  load milestones we have problem with
                    ProductEntity prodRef = null;
                    // Caches the last BudgetEntityId so consecutive rows for one entity trigger a
                    // single lookup; for rows with ids A, A, B, FindProduct runs twice. Starting
                    // from Guid.Empty means the first row always triggers a lookup unless its id
                    // is itself empty.
                    Guid parentProductRef = Guid.Empty;
                    while (reader.Read())
                    {
                        //to avoid an unnecessary find, we check to see if we are in the same budget entity 
                        if (!parentProductRef.Equals(reader.GetGuid("BudgetEntityId")))
                        {
                            parentProductRef = reader.GetGuid("BudgetEntityId");
                            // FindProduct compares this BudgetEntityId against each product's
                            // BudgetProductId.
                            prodRef = FindProduct(parentProductRef);
                            if (prodRef != null && prodRef.Milestones == null)
                            {
                                prodRef.Milestones = ProductMilestoneEntityList.NewList();
                            }
                        }
                        // Rows whose entity has no product in the list are skipped; prodRef stays
                        // null for the following rows with the same id, so they are skipped too
                        // without another lookup.
                        if (prodRef == null) continue;
                        // Milestones was created above whenever prodRef is non-null and the list
                        // was still null, so it is non-null here unless GetItem left it null and
                        // it was set elsewhere.
                        prodRef.Milestones.RaiseListChangedEvents = false;
                        prodRef.Milestones.Add(MilestoneEntity.GetItem(reader));
                        prodRef.Milestones.RaiseListChangedEvents = true;
                    }

                    //Turn on notification
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Called by the generated Save method to insert or update Budget Products if there are any
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Save routes here for this root list; the inserts and updates happen in Child_Update
            // of the base list type.
            Child_Update();
        }

        #endregion
            
        /// <summary>
        /// Local class to hold criterias for Budget Product Worksheet loading 
        /// </summary>
        [Serializable()]
        protected internal class CriteriaLoadProductWorksheet : CPCriteriaBase<CriteriaLoadProductWorksheet>
        {
            #region Static Initialization

            /// <summary>
            /// Registered properties let the criteria be serialized when it crosses the data
            /// portal.
            /// </summary>
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(p => p.RevisionId);
            internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal static PropertyInfo<Guid> BudgetProductIdProperty = RegisterProperty<Guid>(c => c.BudgetProductId);
            internal static PropertyInfo<Boolean> bProjectTotalProperty = RegisterProperty<Boolean>(c => c.bProjectTotal);

            #endregion

            #region Other Properties

            /// <summary>
            /// ReadProperty and LoadProperty read and write the field directly, without running
            /// authorization or business-rule checks.
            /// </summary>
            internal Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            internal Guid RevisionId
            {
                get { return ReadProperty(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal Guid BudgetProductId
            {
                get { return ReadProperty(BudgetProductIdProperty); }
                set { LoadProperty(BudgetProductIdProperty, value); }
            }

            internal Boolean bProjectTotal
            {
                get { return ReadProperty(bProjectTotalProperty); }
                set { LoadProperty(bProjectTotalProperty, value); }
            }

            #endregion

            # region Constructors

            /// <summary>
            /// Parameterless constructor used when the criteria is deserialized on the other side
            /// of the data portal.
            /// </summary>
            internal CriteriaLoadProductWorksheet() { }

            /// <summary>
            /// Create Criteria for Budget Engagement Entity
            /// </summary>
            /// <param name="budgetId">The identifier of the Budget instance</param>
            /// <param name="engagementId">The identifier of the Engagement instance</param>
            /// <param name="projectId">The identifier of the Project instance</param>
            /// <param name="revisionId">The identifier of the revision instance</param>
            /// <param name="fpBillingOfficeId">BillingOfficeId</param>
            /// <param name="budgetProductId">BudgetProductId</param>
            /// <param name="bProjectTotal">Is Project Total</param>
            internal CriteriaLoadProductWorksheet(Guid budgetId, Guid engagementId, Guid projectId, Guid revisionId, Guid fpBillingOfficeId, Guid budgetProductId, Boolean bProjectTotal)
            {
                BudgetId = budgetId;
                EngagementId = engagementId;
                ProjectId = projectId;
                RevisionId = revisionId;
                FPBillingOfficeId = fpBillingOfficeId;
                BudgetProductId = budgetProductId;
                // The this qualifier is needed because the parameter has the same name as the
                // property.
                this.bProjectTotal = bProjectTotal;
            }

            #endregion
        }
    }

    /// <summary>
    /// Extension methods for ProductEntityList.
    /// </summary>
    public static class ProductEntityListUtility
    {
        /// <summary>
        /// Returns the broken-rules message of the first item that has any broken rule and ignores
        /// all later items: for items [valid, invalid1, invalid2], only invalid1's rules are
        /// reported. A null list, an empty list or a list with no broken rules yields String.Empty.
        /// </summary>
        public static String RenderBrokenRulesMessages(this ProductEntityList entityRef)
        {
            if (entityRef != null)
            {
                foreach (ProductEntity itemRef in entityRef)
                {
                    System.Text.StringBuilder brokenRuleMsgRef = new System.Text.StringBuilder();
                    // GetAllBrokenRules is called per item, so the scan stops at the first item
                    // whose collection has Count above zero.
                    Csla.Rules.BrokenRulesCollection brokenRuleList = itemRef.GetAllBrokenRules();
                    if (brokenRuleList.Count > 0)
                    {

                        return CPBusinessRule.GetBrokenRulesMessage(brokenRuleList, false);
                    }
                }
            }
            return String.Empty;
        }
    }
}

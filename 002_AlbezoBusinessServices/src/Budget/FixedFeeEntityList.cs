/*
 * Holds the fixed-fee lines of one budget revision as a CSLA business list, each line carrying its
 * own fiscal periods, schedules and milestones. GetList packs its arguments into a criteria object
 * and sends it through DataPortal.Fetch, which runs DataPortal_Fetch. That method calls one stored
 * procedure and reads three result sets in order, attaching child rows to parents already in the
 * list through FindFixedFee. NewItem appends a freshly created child, and saving is passed to
 * Child_Update. A separate extension method reports the broken rules of the first invalid line.
 */
using System;
using System.Collections.ObjectModel;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;
using System.Security.Cryptography;
using Albezo.CommonServices.BO.Rules;
using System.Linq;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Csla;
using Csla.Rules;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Collection of FixedFeeEntity objects.<br />
    /// This is a generated <see cref="FixedFeeEntityList"/> business object.
    /// </summary>
    [Serializable]
    public class FixedFeeEntityList : CPBusinessListBase<FixedFeeEntityList, FixedFeeEntity>
    {

        #region Business Methods

        /// <summary>
        /// Create a new item.
        /// </summary>
        /// <returns>The new item</returns>
        public FixedFeeEntity NewItem(Guid budgetId, Guid revisionId, Guid fpBillingOfficeId, Guid newBudgetFixedFeeId)
        {
            //This is to increase performance when adding item
            RaiseListChangedEvents = false;
            // The child is built through the child data portal from the four ids, so it starts as
            // a new child object; list-changed events stay off only for the Add and are turned
            // back on before the item is returned.
            var newFixTimeEntity = DataPortal.CreateChild<FixedFeeEntity>(new FixedFeeEntity.CriteriaCreateFixedFeeEntity(budgetId, revisionId, fpBillingOfficeId, newBudgetFixedFeeId));
            Add(newFixTimeEntity);
            RaiseListChangedEvents = true;
            return newFixTimeEntity;
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Returns an empty list without touching the database; being internal, only code in this
        /// assembly can create one this way.
        /// </summary>
        internal static FixedFeeEntityList NewList()
        {
            return new FixedFeeEntityList();
        }

        /// <summary>
        /// Factory method. Loads a <see cref="FixedFeeEntityList"/> collection.
        /// </summary>
        /// <returns>A reference to the fetched <see cref="FixedFeeEntityList"/> collection.</returns>
        public static FixedFeeEntityList GetList(Guid budgetId, Guid engagementId, Guid projectId, Guid revisionId, Guid fpBillingOfficeId, Guid budgetFixedFeeId, bool bProjectTotal)
        {
            // DataPortal.Fetch picks the DataPortal_Fetch overload whose parameter type matches
            // CriteriaLoadFixedFeesWorksheet, so all seven values reach the stored procedure
            // unchanged.
            return DataPortal.Fetch<FixedFeeEntityList>(new CriteriaLoadFixedFeesWorksheet(budgetId, engagementId, projectId, revisionId, fpBillingOfficeId, budgetFixedFeeId, bProjectTotal));
        }

        /// <summary>
        /// Finds a fee
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public FixedFeeEntity FindFixedFee(Guid id)
        {
            // Linear scan over the list; returns the first line whose BudgetFixedFeeId matches, or
            // null when none does, so the loader below must handle a null result.
            return this.Where(s => s.BudgetFixedFeeId == id).FirstOrDefault();
        }


        /// <summary>
        /// Carries the fetch arguments through the data portal, which is why it is serializable and
        /// stores its values in registered properties.
        /// </summary>
        [Serializable]
        protected internal class CriteriaLoadFixedFeesWorksheet : CPCriteriaBase<CriteriaLoadFixedFeesWorksheet>
        {
            /// <summary>
            /// Each static PropertyInfo is the key under which ReadProperty and LoadProperty keep
            /// one value, so every property below needs exactly one registration.
            /// </summary>
            internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(p => p.RevisionId);
            internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal static PropertyInfo<Guid> BudgetFixedFeeIdProperty = RegisterProperty<Guid>(c => c.BudgetFixedFeeId);
            internal static PropertyInfo<bool> bProjectTotalProperty = RegisterProperty<bool>(c => c.bProjectTotal);

            /// <summary>
            /// ReadProperty and LoadProperty skip CSLA authorization and rule checks, so setting a
            /// criteria value never runs validation.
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

            internal Guid BudgetFixedFeeId
            {
                get { return ReadProperty(BudgetFixedFeeIdProperty); }
                set { LoadProperty(BudgetFixedFeeIdProperty, value); }
            }

            internal bool bProjectTotal
            {
                get { return ReadProperty(bProjectTotalProperty); }
                set { LoadProperty(bProjectTotalProperty, value); }
            }

            /// <summary>
            /// Leaves every Guid as Guid.Empty and the flag false until the properties are set.
            /// </summary>
            internal CriteriaLoadFixedFeesWorksheet() { }

            internal CriteriaLoadFixedFeesWorksheet(Guid budgetId, Guid engagementId, Guid projectId, Guid revisionId, Guid fpBillingOfficeId, Guid budgetFixedFeeId, bool bProjectTotal)
            {
                this.BudgetId = budgetId;
                this.EngagementId = engagementId;
                this.ProjectId = projectId;
                this.RevisionId = revisionId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.BudgetFixedFeeId = budgetFixedFeeId;
                this.bProjectTotal = bProjectTotal;
            }
        }
        #endregion

        #region Data Access

        /// <summary>
        /// Factory method. Loads a <see cref="FixedFeeEntityList"/> collection, based on given parameters.
        /// </summary>
        /// <param name="criteria">The fetch criteria.</param>
        protected void DataPortal_Fetch(CriteriaLoadFixedFeesWorksheet criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            // The procedure name is rewritten by ParseQueryForTempDb using the logged-in user and
            // budget id; the call throws if GlobalContext has no "LoggedInUser" entry or its text
            // is not a Guid.
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "[~BGT_LoadBAWFixedFees]".ParseQueryForTempDb(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.BudgetId, true)))
            {
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.BudgetId);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                db.AddInParameter(cmd, "@RevisionId", DbType.Guid, criteria.RevisionId);
                // The criteria's FPBillingOfficeId is sent under the procedure's @BillingOfficeId
                // parameter name.
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                db.AddInParameter(cmd, "@BudgetFixedFeeId", DbType.Guid, criteria.BudgetFixedFeeId);
                db.AddInParameter(cmd, "@bProjectTotal", DbType.Boolean, criteria.bProjectTotal);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Events stay off for the whole load and are turned back on only after the
                    // third result set.
                    RaiseListChangedEvents = false;
                    FixedFeeEntity entity = null;
                    Guid itemGuid = Guid.Empty;

                    // The first result set mixes two row kinds: Type -1 or 1 is a fee line, any
                    // other value is a fiscal-period row of a line already read, so each fee row
                    // must come before its period rows or FindFixedFee returns null.
                    while (dr.Read())
                    {
                        //entities
                        if (dr.GetInt32("Type") == -1 || dr.GetInt32("Type") == 1)
                        {
                            // The budget, revision and billing-office ids on each line are set
                            // from the criteria rather than taken from the row.
                            entity = FixedFeeEntity.GetItem(dr);
                            entity.BudgetId = criteria.BudgetId;
                            entity.RevisionId = criteria.RevisionId;
                            entity.FPBillingOfficeId = criteria.FPBillingOfficeId;                            
                            this.Add(entity);
                        }
                        //fixedfeefiscalperiodentities
                        else
                        {
                            itemGuid = dr.GetGuid("BudgetFixedFeeId");
                            entity = FindFixedFee(itemGuid);
                            // The period list is created on the first period row for a line and
                            // reused for the rest.
                            if (entity.FixedFeeFiscalPeriods == null)
                                entity.FixedFeeFiscalPeriods = FixedFeeFiscalPeriodEntityList.NewList();
                            entity.FixedFeeFiscalPeriods.RaiseListChangedEvents = false;
                            entity.FixedFeeFiscalPeriods.Add(FixedFeeFiscalPeriodEntity.GetItem(dr));
                            entity.FixedFeeFiscalPeriods.RaiseListChangedEvents = true;
                        }
                    }
                    // Moves to the second result set, the payment schedules.
                    dr.NextResult();

                    entity = null;
                    itemGuid = Guid.Empty;
                    // Lookups happen only when BudgetFixedFeeId changes from the previous row; for
                    // ids A, A, B that is two lookups. Rows out of order still attach correctly,
                    // they just cost an extra lookup.
                    while (dr.Read())
                    {
                        // itemGuid starts as Guid.Empty, so the first row always triggers a lookup
                        // unless its id is itself empty.
                        if (!itemGuid.Equals(dr.GetGuid("BudgetFixedFeeId")))
                        {
                            itemGuid = dr.GetGuid("BudgetFixedFeeId");
                            entity = FindFixedFee(itemGuid);
                            if (entity != null && entity.Schedules == null)
                                entity.Schedules = FixedFeeScheduleEntityList.NewList();
                        }
                        // When no fee line matches the id, entity is null here and the row is
                        // skipped.
                        if (entity == null)
                            continue;
                        entity.Schedules.RaiseListChangedEvents = false;
                        entity.Schedules.Add(FixedFeeScheduleEntity.GetItem(dr));
                        entity.Schedules.RaiseListChangedEvents = true;
                    }
                    // Moves to the third result set, the milestones.
                    dr.NextResult();

                    entity = null;
                    itemGuid = Guid.Empty;
                    while (dr.Read())
                    {
                        // Milestone rows are grouped by the BudgetEntityId column, whose value is
                        // matched against each line's BudgetFixedFeeId through FindFixedFee.
                        if (!itemGuid.Equals(dr.GetGuid("BudgetEntityId")))
                        {
                            itemGuid = dr.GetGuid("BudgetEntityId");
                            entity = FindFixedFee(itemGuid);
                            if (entity != null && entity.Milestones == null)
                                entity.Milestones = FixedFeeMilestoneEntityList.NewList();
                        }
                        // Milestone rows with no matching fee line are dropped, as with schedules.
                        if (entity == null)
                            continue;
                        entity.Milestones.RaiseListChangedEvents = false;
                        // Items are MilestoneEntity objects read from the row and held in a
                        // FixedFeeMilestoneEntityList.
                        entity.Milestones.Add(MilestoneEntity.GetItem(dr));
                        entity.Milestones.RaiseListChangedEvents = true;
                    }

                    RaiseListChangedEvents = true;



                }
            }
        }


        /// <summary>
        /// Updates in the database all changes made to the <see cref="FixedFeeEntity"/> object.
        /// </summary>
        protected override void DataPortal_Update() => Child_Update();
        #endregion
    }

    /// <summary>
    /// Holds an extension method that turns the list's rule failures into one message string.
    /// </summary>
    public static class FixedFeeEntityListUtility
    {
        /// <summary>
        /// Determines if any child entity has some broken rule, and if so, will populate local variable BrokenRulesMessage
        /// with all of the broken rules messages.
        /// </summary>
        /// <returns>Broken rules messages. Will return string.Empty if there are no broken rules</returns>
        public static string RenderBrokenRulesMessages(this FixedFeeEntityList entityRef)
        {
            // A null list reports no broken rules and yields string.Empty.
            if (entityRef != null)
            {
                foreach (FixedFeeEntity entityChild in entityRef)
                {
                    // The loop stops at the first line with any broken rule, so only that line's
                    // messages are returned; later invalid lines go unreported until it is fixed.
                    BrokenRulesCollection brokenRules = entityChild.GetAllBrokenRules();
                    if (brokenRules.Count > 0)
                    {
                        return CPBusinessRule.GetBrokenRulesMessage(brokenRules, false);
                    }
                }
            }
            return string.Empty;
        }
    }

}

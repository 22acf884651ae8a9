/*
 * Loads an opportunity's budget worksheet rows as a read-only list of WrkBudgetInfo items.
 * GetBudgetInfoList packs its seven arguments into a CriteriaGetBudgetWorksheet and sends it
 * through the data portal to DataPortal_Fetch. DataPortal_Fetch runs the Opp_GetSummaryWorkSheet
 * stored procedure and turns each result row into an item. GetList does the same through
 * Child_Fetch, using a reader the caller already has open. Both fetch paths unlock the list and
 * mute change events while adding, then restore both.
 */
using System;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Read-only collection of worksheet rows; items are added in the fetch methods below while the
    /// list is briefly writable.
    /// </summary>
    [Serializable]
    public class WrkBudgetInfoList : CPReadOnlyListBase<WrkBudgetInfoList, WrkBudgetInfo>
    {
        #region Factory Methods

        /// <summary>
        /// Returns an empty list without going through the data portal or the database.
        /// </summary>
        internal static WrkBudgetInfoList NewList()
        {
            return new WrkBudgetInfoList();
        }

        /// <summary>
        /// The caller supplies an open reader; Child_Fetch reads it until Read returns false, so no
        /// rows are left afterwards.
        /// </summary>
        internal static WrkBudgetInfoList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkBudgetInfoList>(reader);
        }

        public static WrkBudgetInfoList GetBudgetInfoList(Guid oppId, Guid fpBillingOfficeId, Guid resourceId, bool bAllFPs, string billingType, string unitUsed, Guid billingOfficeId)
        {
            return DataPortal.Fetch<WrkBudgetInfoList>(new CriteriaGetBudgetWorksheet(oppId, fpBillingOfficeId, resourceId, bAllFPs, billingType, unitUsed, billingOfficeId));
        }

        #endregion

        #region Criteria

        /// <summary>
        /// Carries the seven query arguments through the data portal to DataPortal_Fetch as
        /// registered properties.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBudgetWorksheet : CPCriteriaBase<CriteriaGetBudgetWorksheet>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty
                = RegisterProperty<Guid>(c => c.OpportunityId);

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty
                = RegisterProperty<Guid>(c => c.FPBillingOfficeId);

            public static readonly PropertyInfo<Guid> ResourceIdProperty
                = RegisterProperty<Guid>(c => c.ResourceId);

            public static readonly PropertyInfo<bool> AllFiscalPeriodsProperty
                = RegisterProperty<bool>(c => c.AllFiscalPeriods);
                
            public static readonly PropertyInfo<string> BillingTypeProperty
                = RegisterProperty<string>(c => c.BillingType);

            public static readonly PropertyInfo<string> UnitUsedProperty
                = RegisterProperty<string>(c => c.UnitUsed);

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty
                = RegisterProperty<Guid>(c => c.BillingOfficeId);

            /// <summary>
            /// Setters use LoadProperty, which writes without running rules or authorization
            /// checks. In this file they are called only by the constructor below.
            /// </summary>
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal bool AllFiscalPeriods
            {
                get { return ReadProperty(AllFiscalPeriodsProperty); }
                set { LoadProperty(AllFiscalPeriodsProperty, value); }
            }

            internal string BillingType
            {
                get { return ReadProperty(BillingTypeProperty); }
                set { LoadProperty(BillingTypeProperty, value); }
            }

            internal string UnitUsed
            {
                get { return ReadProperty(UnitUsedProperty); }
                set { LoadProperty(UnitUsedProperty, value); }
            }

            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            internal CriteriaGetBudgetWorksheet()
            { }

            internal CriteriaGetBudgetWorksheet(Guid oppId, Guid fpBillingOfficeId, Guid resourceId, bool bAllFPs, string billingType, string unitUsed, Guid billingOfficeId)
            {
                this.OpportunityId = oppId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.AllFiscalPeriods = bAllFPs;
                this.BillingType = billingType;
                this.UnitUsed = unitUsed;
                this.BillingOfficeId = billingOfficeId;
            }
        }
        #endregion

        #region Data access

        /// <summary>
        /// Runs the stored procedure with the criteria values and appends one WrkBudgetInfo per
        /// returned row; an empty result gives an empty list.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBudgetWorksheet criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_GetSummaryWorkSheet"))
            {
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@AllFiscalPeriods", DbType.Boolean, criteria.AllFiscalPeriods);
                db.AddInParameter(cmd, "@BillingType", DbType.String, criteria.BillingType);
                db.AddInParameter(cmd, "@UnitUsed", DbType.String, criteria.UnitUsed);
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);

                // The raw reader is wrapped because WrkBudgetInfo.GetItem reads through
                // CPSafeDataReader. The nested using blocks dispose the reader and then the
                // command after the rows are read.
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Change events are muted so the adds raise no per-item ListChanged
                    // notifications. IsReadOnly is lifted because a read-only list refuses Add.
                    // Both settings are restored after the loop.
                    this.RaiseListChangedEvents = false;
                    IsReadOnly = false;
                    while (dr.Read())
                    {
                        WrkBudgetInfo wrkBudgetInfo = WrkBudgetInfo.GetItem(dr);

                        Add(wrkBudgetInfo);
                    }
                    IsReadOnly = true;
                    this.RaiseListChangedEvents = true;
                }
            }

        }

        /// <summary>
        /// Same loading loop as DataPortal_Fetch, but over a reader handed in through GetList;
        /// every remaining row becomes an item.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            while (reader.Read())
            {
                Add(WrkBudgetInfo.GetItem(reader));
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
    }
}

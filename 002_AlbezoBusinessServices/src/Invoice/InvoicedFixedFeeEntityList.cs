/*
 * Loads and holds the fixed-fee lines for an invoice as a CSLA child list. Each static factory
 * wraps its arguments in a criteria object and calls DataPortal.FetchChild, which runs the
 * Child_Fetch overload whose parameter type matches that criteria. Each overload runs a stored
 * procedure and turns each row into an item through InvoicedFixedFeeEntity.GetItem, with
 * list-change events turned off while rows are added. NewItem creates a child bound to the parent
 * invoice, FindItem looks an item up by fixed-fee id, and MakeAllChildrenDirty marks every loaded
 * item as changed.
 */
using Csla;
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Collection of all InvoicedFixedFeeEntity objects belonging to the given Engagement.
    /// </summary>
    [Serializable]
    public class InvoicedFixedFeeEntityList : CPBusinessListBase<InvoicedFixedFeeEntityList, InvoicedFixedFeeEntity>
    {
        /// <summary>
        /// Creates a new item whose parent is set to this list's parent
        /// and adds it to the list
        /// </summary>
        /// <returns></returns>
        public InvoicedFixedFeeEntity NewItem()
        {
            // The list's Parent is cast to InvoiceEntity and passed as the creation criteria, so
            // the new child is built against the owning invoice. A parent of any other type throws
            // an InvalidCastException here. A null parent is passed through as null. The item is
            // added only after creation succeeds.
            InvoicedFixedFeeEntity retVal = DataPortal.CreateChild<InvoicedFixedFeeEntity>(new SingleCriteria<InvoicedFixedFeeEntity, InvoiceEntity>(((InvoiceEntity)this.Parent)));
            this.Add(retVal);
            return retVal;
        }

        #region Factory Methods

        /// <summary>
        /// Builds an empty list with a plain constructor call, so no Child_Fetch runs and no
        /// database call is made.
        /// </summary>
        static internal InvoicedFixedFeeEntityList NewList()
        {
            return new InvoicedFixedFeeEntityList();
        }

        /// <summary>
        /// Hands the caller's open reader to Child_Fetch(CPSafeDataReader), which reads every
        /// remaining row into items. Any rows the caller has already read are skipped.
        /// </summary>
        static internal InvoicedFixedFeeEntityList GetList(CPSafeDataReader reader)
        {   
            return DataPortal.FetchChild<InvoicedFixedFeeEntityList>(reader);
        }

        /// <summary>
        /// This is used when we want to return all available fixed fee for that engagement, based on the invoice.
        /// When this is used, we don't know the InvoiceId or InvoiceStatus yet, because we wanna return all the
        /// fixed fee items, ever including not invoiced yet.
        /// </summary>
        /// <param name="invoice"></param>
        /// <returns></returns>
        public static InvoicedFixedFeeEntityList GetList(InvoiceEntity invoice)
        {
            // Passes the whole invoice as criteria. Child_Fetch then reads the id, engagement,
            // status, date, split and tax settings from it and calls the same procedure as the
            // explicit-criteria overload below.
            return DataPortal.FetchChild<InvoicedFixedFeeEntityList>(new SingleCriteria<InvoicedFixedFeeEntityList, InvoiceEntity>(invoice));
        }

        /// <summary>
        /// This is used only when we want to retrieve the invoiced fixed and history.
        /// We use this when we do GetInvoiceData.
        /// </summary>
        /// <param name="bSplit"></param>
        /// <returns></returns>
        public static InvoicedFixedFeeEntityList GetList(Guid gInvoiceId, Guid gEngagementId, string sInvoiceStatus, 
            SmartDate dtInvoiceDate, bool bSplit, bool bTaxOnItemDate, bool bTaxExempt)
        {
            // Copies the seven loose values into a CriteriaGetInvoicedFixedFeeList, which sends
            // FetchChild to the Child_Fetch overload of that type.
            return DataPortal.FetchChild<InvoicedFixedFeeEntityList>(new CriteriaGetInvoicedFixedFeeList(
                gInvoiceId, gEngagementId, sInvoiceStatus, dtInvoiceDate, bSplit, bTaxOnItemDate, bTaxExempt));
        }

        /// <summary>
        /// Unlike the other loaders, this one sends no invoice id or status. Instead it sends a
        /// billing percent and an optional start and end date.
        /// </summary>
        public static InvoicedFixedFeeEntityList GetAvailableForInvoice(Guid gEngagementId, SmartDate dtInvoiceDate, bool bSplit, decimal dBillingPercent, bool bTaxOnItemDate, DateTime? dStartDate, DateTime? dEndDate)
        {
            // The nullable dates are converted to SmartDate so that Child_Fetch can send their
            // DBValue. An empty SmartDate then reaches the procedure as a database null.
            return DataPortal.FetchChild<InvoicedFixedFeeEntityList>(new CriteriaGetAvailableForInvoice(
                gEngagementId, dtInvoiceDate, bSplit, dBillingPercent, bTaxOnItemDate, (SmartDate)dStartDate, (SmartDate)dEndDate));
        }

        /// <summary>
        /// A linear scan that returns the first item whose FixedFeeID matches. If the list is empty
        /// or nothing matches, it returns null, so callers must check for null. If two items share
        /// an id, the later one is never returned.
        /// </summary>
        public InvoicedFixedFeeEntity FindItem(Guid fixedFeeID)
        {
            foreach(InvoicedFixedFeeEntity item in this)
            {
                if(item.FixedFeeID.Equals(fixedFeeID))
                {
                    return item;                    
                }

            }
            return null;
        }

        #endregion


        #region Data Access
        /// <summary>
        /// Used when the caller already has a reader positioned on fixed-fee rows, for example as
        /// part of a larger multi-result fetch.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Turning off RaiseListChangedEvents stops each Add from firing its own ListChanged
            // notification during the bulk load. It is switched back on once the loop ends.
            RaiseListChangedEvents = false;
            // Read returns false at the end of the rows, so an empty result leaves the list empty.
            while (reader.Read())
            {
                Add(InvoicedFixedFeeEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<InvoicedFixedFeeEntityList, InvoiceEntity> criteria)
        {
            // The database comes from CPUtilities. The using blocks below dispose the command and
            // close the reader even if an item fails to load.
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedFixedFeesEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value.InvoiceID);
                // EngagementID and Status are objects on the invoice, so only their Id values are
                // sent to the procedure.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.Value.EngagementID.Id);
                // The status Id is sent as a string parameter, matching the string InvoiceStatus
                // carried by the explicit criteria.
                db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.Value.Status.Id);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.Value.InvoiceDate);
                db.AddInParameter(cmd, "@bSplit", DbType.Boolean, criteria.Value.SplitBilling);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.Value.TaxOnRecordDate);
                db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.Value.TaxExempt);
                using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(InvoicedFixedFeeEntity.GetItem(reader));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Calls the same procedure with the same seven parameters as the invoice-based overload,
        /// but takes the values from flat criteria fields. If the procedure's parameters change,
        /// both overloads must change together.
        /// </summary>
        protected void Child_Fetch(CriteriaGetInvoicedFixedFeeList criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            //Retrieve Fixed Fee Details that were used in the previous invoice and still being used in current invoice
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedFixedFeesEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.InvoiceId);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.InvoiceStatus);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(cmd, "@bSplit", DbType.Boolean, criteria.Split);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.TaxExempt);
                using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(InvoicedFixedFeeEntity.GetItem(reader));
                    }

                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Lists fixed fees that could go on a new invoice for the engagement, filtered by invoice
        /// date and the optional date range.
        /// </summary>
        protected void Child_Fetch(CriteriaGetAvailableForInvoice criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedFixedFees_GetAvailableForInvoice"))
            {
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(cmd, "@bSplit", DbType.Boolean, criteria.Split);
                // The billing percent is sent as a decimal and is passed to the procedure
                // unchanged. This list does not scale any amounts itself.
                db.AddInParameter(cmd, "@BillingPercent", DbType.Decimal, criteria.BillingPercent);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                // DBValue rather than the SmartDate itself is passed, so an empty start or end
                // date is sent as a database null rather than a minimum date.
                db.AddInParameter(cmd, "@StartDate", DbType.DateTime, criteria.StartDate.DBValue);
                db.AddInParameter(cmd, "@EndDate", DbType.DateTime, criteria.EndDate.DBValue);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        Add(InvoicedFixedFeeEntity.GetItem(reader));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Calls ForceDirty on every item in Items so that each one reports itself as changed. On
        /// an empty list nothing happens.
        /// </summary>
        internal void MakeAllChildrenDirty()
        {
            foreach (InvoicedFixedFeeEntity item in this.Items)
            {
                item.ForceDirty();
            }
        }
        #endregion

        #region Criteria
        /// <summary>
        /// Carries the arguments of GetAvailableForInvoice through the data portal. It is
        /// serializable so it can cross the portal boundary. Its values are stored as registered
        /// CSLA managed properties and set with LoadProperty, which does not run business rules or
        /// authorization checks.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetAvailableForInvoice : CPCriteriaBase<CriteriaGetAvailableForInvoice>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty =
                          RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty =
                RegisterProperty<SmartDate>(c => c.InvoiceDate);
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> SplitProperty =
                RegisterProperty<bool>(c => c.Split);
            internal bool Split
            {
                get { return ReadProperty<bool>(SplitProperty); }
                set { LoadProperty<bool>(SplitProperty, value); }
            }

            public static readonly PropertyInfo<decimal> BillingPercentProperty =
                RegisterProperty<decimal>(c => c.BillingPercent);
            internal decimal BillingPercent
            {
                get { return ReadProperty<decimal>(BillingPercentProperty); }
                set { LoadProperty<decimal>(BillingPercentProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnItemDateProperty =
                RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> StartDateProperty =
                RegisterProperty<SmartDate>(c => c.StartDate);
            /// <summary>
            /// StartDate and EndDate are the only criteria values that Child_Fetch sends through
            /// DBValue, which lets either bound be left open.
            /// </summary>
            internal SmartDate StartDate
            {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty<SmartDate>(StartDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> EndDateProperty =
                           RegisterProperty<SmartDate>(c => c.EndDate);
            internal SmartDate EndDate
            {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty<SmartDate>(EndDateProperty, value); }
            }

            /// <summary>
            /// Copies each argument into its managed property. The two dates arrive already
            /// converted from nullable DateTime by the factory.
            /// </summary>
            public CriteriaGetAvailableForInvoice(Guid gEngagementId, SmartDate dtInvoiceDate, bool bSplit, decimal dBillingPercent, bool bTaxOnItemDate, SmartDate dStartDate, SmartDate dEndDate)
            {
                this.EngagementId = gEngagementId;
                this.InvoiceDate = dtInvoiceDate;
                this.Split = bSplit;
                this.BillingPercent = dBillingPercent;
                this.TaxOnItemDate = bTaxOnItemDate;
                this.StartDate = dStartDate;
                this.EndDate = dEndDate;
            }

        }

        /// <summary>
        /// Carries the seven values that GetList(Guid, Guid, string, ...) passes to the
        /// daInvoicedFixedFeesEdit_GetPK procedure. It identifies an existing invoice by id and
        /// status instead of by a billing percent and date range.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetInvoicedFixedFeeList : CPCriteriaBase<CriteriaGetInvoicedFixedFeeList>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty =
                           RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty =
                RegisterProperty<SmartDate>(c => c.InvoiceDate);
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> SplitProperty =
                RegisterProperty<bool>(c => c.Split);
            internal bool Split
            {
                get { return ReadProperty<bool>(SplitProperty); }
                set { LoadProperty<bool>(SplitProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnItemDateProperty =
                RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<Guid> InvoiceIdProperty =
                RegisterProperty<Guid>(c => c.InvoiceId);
            internal Guid InvoiceId
            {
                get { return ReadProperty<Guid>(InvoiceIdProperty); }
                set { LoadProperty<Guid>(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> InvoiceStatusProperty =
                               RegisterProperty<string>(c => c.InvoiceStatus);
            internal string InvoiceStatus
            {
                get { return ReadProperty<string>(InvoiceStatusProperty); }
                set { LoadProperty<string>(InvoiceStatusProperty, value); }
            }

            internal static PropertyInfo<bool> TaxExemptProperty =
                   RegisterProperty<bool>(c => c.TaxExempt);
            internal bool TaxExempt
            {
                get { return ReadProperty<bool>(TaxExemptProperty); }
                set { LoadProperty<bool>(TaxExemptProperty, value); }
            }

            /// <summary>
            /// Assigns each argument to its managed property. The argument order differs from the
            /// property declaration order, so callers must follow this signature.
            /// </summary>
            public CriteriaGetInvoicedFixedFeeList(Guid gInvoiceId, Guid gEngagementId, string sInvoiceStatus,
                SmartDate dtInvoiceDate, bool bSplit, bool bTaxOnItemDate, bool bTaxExempt)
            {
                this.InvoiceId = gInvoiceId;
                this.EngagementId = gEngagementId;
                this.InvoiceStatus = sInvoiceStatus;
                this.InvoiceDate = dtInvoiceDate;
                this.Split = bSplit;
                this.TaxOnItemDate = bTaxOnItemDate;
                this.TaxExempt = bTaxExempt;
            }

        }

        #endregion
    }
}

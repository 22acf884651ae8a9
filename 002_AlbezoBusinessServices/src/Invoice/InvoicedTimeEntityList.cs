/*
 * Holds the time entries of one invoice as a CSLA child list and loads them from SQL Server
 * through stored procedures. Each factory goes through DataPortal.FetchChild, which routes by
 * argument type to the matching Child_Fetch overload: an open reader, an invoice wrapped in
 * SingleCriteria, or one of the two nested criteria objects. Three of those overloads build a
 * stored-procedure command, bind parameters and add one InvoicedTimeEntity per returned row via
 * InvoicedTimeEntity.GetItem. The reader overload reads rows from a reader the caller already
 * opened. Each overload turns list-change events off while it adds rows. New rows come from
 * NewItem, which needs the list's Parent to be an InvoiceEntity.
 */
using System;
using System.Data.Common;
using Csla;
using Csla.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Serializable so the list can travel through the CSLA data portal; item type is fixed to
    /// InvoicedTimeEntity by the base class arguments.
    /// </summary>
    [Serializable]
    public class InvoicedTimeEntityList : CPBusinessListBase<InvoicedTimeEntityList, InvoicedTimeEntity>
    {
        public InvoicedTimeEntity NewItem()
        {
            // The explicit cast throws InvalidCastException if the list is attached to a parent of
            // another type; a null Parent casts to null and is passed on as the criteria value.
            // Zeros are given for all three numeric key parts.
            return NewChildItemPK<InvoicedTimeEntity, InvoiceEntity>(((InvoiceEntity)this.Parent), 0, 0, 0);
        }

        /// <summary>
        /// A new child of the parent, added to the list. The key parts are the numeric parts of the child's key, zero
        /// for a new item (its Guid key is set as it is created).
        /// </summary>
        private TChild NewChildItemPK<TChild, TParent>(TParent parent, int keyPart1, int keyPart2, int keyPart3)
            where TChild : InvoicedTimeEntity
        {
            // The data portal runs the child's create logic with the parent as criteria; adding to
            // the list right after means the returned item is already a member when the caller
            // receives it.
            var item = DataPortal.CreateChild<TChild>(new SingleCriteria<TChild, TParent>(parent));
            Add(item);
            return item;
        }

        /// <summary>
        /// Builds an empty list without touching the database, for an invoice that has no stored
        /// time rows yet.
        /// </summary>
        internal static InvoicedTimeEntityList NewList()
        {
            return new InvoicedTimeEntityList();
        }

        /// <summary>
        /// The reader stays owned by the caller: rows are consumed from its current position to the
        /// end and it is not disposed here.
        /// </summary>
        internal static InvoicedTimeEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoicedTimeEntityList>(reader);
        }

        /// <summary>
        /// Pulls every filter value from the invoice object itself, including the logged-in user
        /// from the global context, and runs the same procedure as the explicit-argument overload.
        /// </summary>
        public static InvoicedTimeEntityList GetList(InvoiceEntity invoice)
        {
            return DataPortal.FetchChild<InvoicedTimeEntityList>(new SingleCriteria<InvoicedTimeEntityList, InvoiceEntity>(invoice));
        }

        /// <summary>
        /// Each argument is copied into a CriteriaGetInvoicedTimeList; sInvoiceCurrency ends up in
        /// its BillingCurrency property and dOvertimePercentage is carried unchanged to the
        /// procedure.
        /// </summary>
        public static InvoicedTimeEntityList GetList(Guid gInvoiceId, Guid gEngagementId, Guid gBillingOfficeId, SmartDate dtInvoiceDate,
            string sInvoiceStatus, bool bTaxOnItemDate, bool bTaxExempt, string sInvoiceCurrency, string sBilingType,
            decimal dOvertimePercentage, bool bUseBODailyConversion, bool bGroupByProjectResourceAndRate, Guid gLoggedInUserId)
        {
            return DataPortal.FetchChild<InvoicedTimeEntityList>(new CriteriaGetInvoicedTimeList(gInvoiceId, gEngagementId, gBillingOfficeId, dtInvoiceDate,
            sInvoiceStatus, bTaxOnItemDate, bTaxExempt, sInvoiceCurrency, sBilingType,
            dOvertimePercentage, bUseBODailyConversion, bGroupByProjectResourceAndRate, gLoggedInUserId));
        }

        /// <summary>
        /// The method takes the billing office before the engagement, while the criteria
        /// constructor takes the engagement first; the call below passes them by position in the
        /// constructor's order.
        /// </summary>
        public static InvoicedTimeEntityList GetAvailableForInvoice(string sProjectIds, Guid gBillingOfficeId, Guid gEngagementId, string sInvoiceCurrency, SmartDate dInvoiceDate, bool bTaxOnItemDate,
            DateTime? dStartDate, DateTime? dEndDate, Guid gLoggedInUserId)
        {
            // The nullable start and end dates are converted to SmartDate by explicit cast before
            // being stored in the criteria.
            return DataPortal.FetchChild<InvoicedTimeEntityList>(new CriteriaGetAvailableTimeForInvoice(sProjectIds, gEngagementId, gBillingOfficeId, dInvoiceDate, bTaxOnItemDate, sInvoiceCurrency, (SmartDate)dStartDate, (SmartDate)dEndDate, gLoggedInUserId));
        }

        /// <summary>
        /// Linear scan in list order; with duplicate IDs the first match wins, and an ID not
        /// present returns null rather than throwing.
        /// </summary>
        public InvoicedTimeEntity FindItem(Guid invoicedTimeID)
        {
            foreach (InvoicedTimeEntity oInvoicedTime in this)
            {
                if (oInvoicedTime.InvoicedTimeID.Equals(invoicedTimeID))
                    return oInvoicedTime;
            }

            return null;
        }

        /// <summary>
        /// Used by GetList(CPSafeDataReader) for rows another query already produced; an empty
        /// reader leaves the list empty.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Events are off so binding clients are not notified once per added row during the
            // bulk load; they are switched back on after the last row.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(InvoicedTimeEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }

        protected void Child_Fetch(SingleCriteria<InvoicedTimeEntityList, InvoiceEntity> criteria)
        {
            // A new database object is created for each fetch, so no connection state is shared
            // between calls.
            SqlDatabase Db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "daInvoicedTimeEdit_GetPK"))
            {
                // InvoiceID is bound directly while most of the following values go through
                // DBValue, which lets an empty value reach the procedure in database form.
                Db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value.InvoiceID);
                Db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.Value.EngagementID.DBValue);
                Db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.Value.BillingOfficeID.DBValue);
                Db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.Value.InvoiceDate);
                Db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.Value.Status.DBValue);
                Db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.Value.TaxOnRecordDate);
                Db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.Value.TaxExempt);
                Db.AddInParameter(cmd, "@InvoiceCurrency", DbType.String, criteria.Value.InvoiceCurrency.DBValue);
                Db.AddInParameter(cmd, "@BillingType", DbType.String, criteria.Value.BillingType.DBValue);
                // The invoice holds the overtime rate as a percentage and it is scaled here, e.g.
                // 15 is sent as 0.15.
                Db.AddInParameter(cmd, "@OvertimePercentage", DbType.Decimal, criteria.Value.OvertimePercentage / 100);
                Db.AddInParameter(cmd, "@UseBODailyConversion", DbType.Boolean, criteria.Value.UseBODailyConversion);
                Db.AddInParameter(cmd, "@GroupByProjectResourceAndRate", DbType.Boolean, criteria.Value.GroupByProjectResourceAndRate);
                // The user id is parsed from the string form of the global context entry, so a
                // missing entry throws NullReferenceException and a non-GUID string throws
                // FormatException.
                Db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                // The reader is wrapped and disposed before the command, so the connection is
                // released once all rows have been added.
                using (CPSafeDataReader reader = new CPSafeDataReader(Db.ExecuteReader(cmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoicedTimeEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Same procedure and parameter names as the invoice overload, but every value comes from
        /// the criteria object as given.
        /// </summary>
        protected void Child_Fetch(CriteriaGetInvoicedTimeList criteria)
        {
            SqlDatabase Db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "daInvoicedTimeEdit_GetPK"))
            {
                Db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.InvoiceId);
                Db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                Db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                Db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                Db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.InvoiceStatus);
                Db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                Db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.TaxExempt);
                Db.AddInParameter(cmd, "@InvoiceCurrency", DbType.String, criteria.BillingCurrency);
                Db.AddInParameter(cmd, "@BillingType", DbType.String, criteria.BillingType);
                // Sent without dividing by 100, unlike the invoice overload.
                Db.AddInParameter(cmd, "@OvertimePercentage", DbType.Decimal, criteria.OvertimePercentage);
                Db.AddInParameter(cmd, "@UseBODailyConversion", DbType.Boolean, criteria.UseBODailyConversion);
                Db.AddInParameter(cmd, "@GroupByProjectResourceAndRate", DbType.Boolean, criteria.GroupByProjectResourceAndRate);
                // The user id is the one the caller supplied, not the global context value.
                Db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);
                using (CPSafeDataReader reader = new CPSafeDataReader(Db.ExecuteReader(cmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoicedTimeEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Loads time rows that can still be added to an invoice, filtered by projects, office,
        /// engagement, currency and an optional date range.
        /// </summary>
        protected void Child_Fetch(CriteriaGetAvailableTimeForInvoice criteria)
        {
            SqlDatabase Db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "daInvoicedTime_GetAvailableForInvoice"))
            {
                // The project id string is passed through unchanged as a single string parameter.
                Db.AddInParameter(cmd, "@ProjectIdsXML", DbType.String, criteria.ProjectIds);
                Db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                Db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                Db.AddInParameter(cmd, "@InvoiceCurrency", DbType.String, criteria.InvoiceCurrency);
                Db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                Db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                Db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);
                // SmartDate.DBValue sends an empty date as DBNull, so an unset start or end bound
                // reaches the procedure as NULL.
                Db.AddInParameter(cmd, "@StartDate", DbType.DateTime, criteria.StartDate.DBValue);
                Db.AddInParameter(cmd, "@EndDate", DbType.DateTime, criteria.EndDate.DBValue);
                using (CPSafeDataReader reader = new CPSafeDataReader(Db.ExecuteReader(cmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoicedTimeEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }            
        }
        #region Criteria

        /// <summary>
        /// Carries the explicit filter values for daInvoicedTimeEdit_GetPK through the data portal;
        /// each value lives in a registered CSLA property and is set with LoadProperty, which skips
        /// rule checks.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetInvoicedTimeList : CPCriteriaBase<CriteriaGetInvoicedTimeList>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> SplitProperty = RegisterProperty<bool>(c => c.Split);
            internal bool Split
            {
                get { return ReadProperty<bool>(SplitProperty); }
                set { LoadProperty(SplitProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxExemptProperty = RegisterProperty<bool>(c => c.TaxExempt);
            internal bool TaxExempt
            {
                get { return ReadProperty<bool>(TaxExemptProperty); }
                set { LoadProperty(TaxExemptProperty, value); }
            }

            public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
            internal Guid InvoiceId
            {
                get { return ReadProperty<Guid>(InvoiceIdProperty); }
                set { LoadProperty(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> InvoiceStatusProperty = RegisterProperty<string>(c => c.InvoiceStatus);
            internal string InvoiceStatus
            {
                get { return ReadProperty<string>(InvoiceStatusProperty); }
                set { LoadProperty(InvoiceStatusProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingCurrencyProperty = RegisterProperty<string>(c => c.BillingCurrency);
            internal string BillingCurrency
            {
                get { return ReadProperty<string>(BillingCurrencyProperty); }
                set { LoadProperty(BillingCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            internal string BillingType
            {
                get { return ReadProperty<string>(BillingTypeProperty); }
                set { LoadProperty(BillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<decimal> OvertimePercentageProperty = RegisterProperty<decimal>(c => c.OvertimePercentage);
            internal decimal OvertimePercentage
            {
                get { return ReadProperty<decimal>(OvertimePercentageProperty); }
                set { LoadProperty(OvertimePercentageProperty, value); }
            }

            public static readonly PropertyInfo<bool> UseBODailyConversionProperty = RegisterProperty<bool>(c => c.UseBODailyConversion);
            internal bool UseBODailyConversion
            {
                get { return ReadProperty<bool>(UseBODailyConversionProperty); }
                set { LoadProperty(UseBODailyConversionProperty, value); }
            }

            public static readonly PropertyInfo<bool> GroupByProjectResourceAndRateProperty = RegisterProperty<bool>(c => c.GroupByProjectResourceAndRate);
            internal bool GroupByProjectResourceAndRate
            {
                get { return ReadProperty<bool>(GroupByProjectResourceAndRateProperty); }
                set { LoadProperty(GroupByProjectResourceAndRateProperty, value); }
            }

            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty(LoggedInUserIdProperty, value); }
            }
            public CriteriaGetInvoicedTimeList() { }

            /// <summary>
            /// Copies each argument into its property in the order listed; values are stored as
            /// given, without validation.
            /// </summary>
            public CriteriaGetInvoicedTimeList(Guid gInvoiceId, Guid gEngagementId, Guid gBillingOfficeId, SmartDate dtInvoiceDate,
            string sInvoiceStatus, bool bTaxOnItemDate, bool bTaxExempt, string sInvoiceCurrency, string sBillingType,
            decimal dOvertimePercentage, bool bUseBODailyConversion, bool bGroupByProjectResourceAndRate, Guid gLoggedInUserId)
            {
                InvoiceId = gInvoiceId;
                EngagementId = gEngagementId;
                BillingOfficeId = gBillingOfficeId;
                InvoiceDate = dtInvoiceDate;
                InvoiceStatus = sInvoiceStatus;
                TaxOnItemDate = bTaxOnItemDate;
                TaxExempt = bTaxExempt;
                BillingCurrency = sInvoiceCurrency;
                BillingType = sBillingType;
                OvertimePercentage = dOvertimePercentage;
                UseBODailyConversion = bUseBODailyConversion;
                GroupByProjectResourceAndRate = bGroupByProjectResourceAndRate;
                LoggedInUserId = gLoggedInUserId;
            }
        }

        /// <summary>
        /// Carries the filters for daInvoicedTime_GetAvailableForInvoice through the data portal,
        /// using the same registered-property pattern as the other criteria class.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetAvailableTimeForInvoice : CPCriteriaBase<CriteriaGetAvailableTimeForInvoice>
        {
            /// <summary>
            /// Keeps the project ids as one string rather than a list; the fetch passes it to the
            /// procedure exactly as stored.
            /// </summary>
            public static readonly PropertyInfo<string> ProjectIdsProperty = RegisterProperty<string>(c => c.ProjectIds);
            internal string ProjectIds
            {
                get { return ReadProperty<string>(ProjectIdsProperty); }
                set { LoadProperty(ProjectIdsProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<string> InvoiceCurrencyProperty = RegisterProperty<string>(c => c.InvoiceCurrency);
            internal string InvoiceCurrency
            {
                get { return ReadProperty<string>(InvoiceCurrencyProperty); }
                set { LoadProperty(InvoiceCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty(LoggedInUserIdProperty, value); }
            }

            /// <summary>
            /// StartDate and EndDate bound the search range; an empty SmartDate in either is sent
            /// as DBNull.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            internal SmartDate StartDate
            {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty(StartDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
            internal SmartDate EndDate
            {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty(EndDateProperty, value); }
            }

            internal CriteriaGetAvailableTimeForInvoice() { }

            /// <summary>
            /// Parameter order here is engagement then billing office, which the factory call above
            /// follows.
            /// </summary>
            public CriteriaGetAvailableTimeForInvoice(string sProjectIds, Guid gEngagementId, Guid gBillingOfficeId, SmartDate dInvoiceDate, bool bTaxOnItemDate, string sInvoiceCurrency, SmartDate dStartDate, SmartDate dEndDate, Guid gLoggedInUserId)
            {
                ProjectIds = sProjectIds;
                EngagementId = gEngagementId;
                BillingOfficeId = gBillingOfficeId;
                InvoiceDate = dInvoiceDate;
                TaxOnItemDate = bTaxOnItemDate;
                InvoiceCurrency = sInvoiceCurrency;
                LoggedInUserId = gLoggedInUserId;
                StartDate = dStartDate;
                EndDate = dEndDate;
            }
        }
        #endregion
    }
}

/*
 * Loads and holds the expense lines of one invoice as a CSLA child list, either lines already on
 * an invoice or expenses still available to be invoiced. The static factory methods wrap their
 * arguments in a criteria object and call DataPortal.FetchChild, which routes to the Child_Fetch
 * overload whose parameter type matches that criteria. Three of those overloads run a stored
 * procedure with invoice, tax, currency and split-billing settings, then turn each result row into
 * an item through InvoicedExpensesEntity.GetItem. The nested criteria classes carry those settings
 * as registered CSLA properties, so they can travel through the data portal.
 */
using System;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.Extensions;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Csla.Rules;
using System.Xml.Serialization;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Enumerations;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Web.UI.WebControls;
using System.Reflection;
using Csla;
using Csla.Serialization;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Child collection of InvoicedExpensesEntity items whose Parent is expected to be an
    /// InvoiceEntity, as NewItem relies on when it casts Parent. Items are appended in the order
    /// the reader returns rows, and no fetch path sorts or removes them.
    /// </summary>
    [Serializable]
    public class InvoicedExpensesEntityList : CPBusinessListBase<InvoicedExpensesEntityList, InvoicedExpensesEntity>
    {
        #region Base Method Overrides

        /// <summary>
        /// Called when a new child item needs to be created
        /// </summary>
        public InvoicedExpensesEntity NewItem()
        {
            // The child is created through the data portal with a criteria that wraps the parent
            // invoice, so it can start from invoice values. The cast throws InvalidCastException
            // if Parent is some other type, and a null Parent is passed on as a null invoice.
            InvoicedExpensesEntity item = DataPortal.CreateChild<InvoicedExpensesEntity>(
                    new SingleCriteria<InvoicedExpensesEntity, InvoiceEntity>((InvoiceEntity)Parent));
            // The new item is added before it is returned, so the caller gets an item that already
            // sits in this list and does not need to add it again.
            this.Add(item);
            return item;
        }

        #endregion Base Method Overrides

        #region Factory Methods
        /// <summary>
        /// Returns an empty list with no database call; items are added later through NewItem or
        /// Add.
        /// </summary>
        internal static InvoicedExpensesEntityList NewList()
        {
            return new InvoicedExpensesEntityList();
        }

        /// <summary>
        /// Builds the list from a reader the caller has already opened and positioned, for example
        /// when the parent's fetch returns several result sets. The Child_Fetch(CPSafeDataReader)
        /// overload reads until the reader is exhausted and does not close it.
        /// </summary>
        internal static InvoicedExpensesEntityList GetList( CPSafeDataReader reader )
        {
            return DataPortal.FetchChild<InvoicedExpensesEntityList>( reader );
        }

        /// <summary>
        /// Passes the whole invoice as criteria; Child_Fetch then reads the stored-procedure
        /// parameters from that invoice's own properties rather than from separate arguments.
        /// </summary>
        public static InvoicedExpensesEntityList GetList(InvoiceEntity invoice)
        {
            return DataPortal.FetchChild<InvoicedExpensesEntityList>(new SingleCriteria<InvoicedExpensesEntityList, InvoiceEntity>(invoice));
        }

        /// <summary>
        /// Runs the same stored procedure as GetList(InvoiceEntity) but takes every parameter
        /// explicitly, including the logged-in user id, which suits a caller that has these values
        /// without a loaded InvoiceEntity.
        /// </summary>
        public static InvoicedExpensesEntityList GetList(
            Guid gInvoiceId, string sInvoiceStatus,
            Guid gEngagementId, Guid gBillingOfficeId,
            decimal dSplitBillingPercent, SmartDate dtInvoiceDate,
            bool bTaxOnItemDate, bool bTaxExempt,
            string sInvoiceCurrency, bool bUseExpenseReportCurrency,
            bool bExchangeRateOnInvoiceDate, decimal dExpensePercentage,
            Guid gLoggedInUserId)
        {
            return DataPortal.FetchChild<InvoicedExpensesEntityList>(
                new CriteriaGetInvoicedExpenseList(
                    gInvoiceId, sInvoiceStatus,
                    gEngagementId, gBillingOfficeId,
                    dSplitBillingPercent, dtInvoiceDate,
                    bTaxOnItemDate, bTaxExempt,
                    sInvoiceCurrency, bUseExpenseReportCurrency,
                    bExchangeRateOnInvoiceDate, dExpensePercentage,
                    gLoggedInUserId));
        }

        /// <summary>
        /// Fetches expenses that can be added to an invoice, limited to the projects in sProjectIds
        /// and, through the two nullable dates, to an optional date range. The gLoggedInUserId
        /// argument is stored in the criteria, but the matching Child_Fetch sends the user id it
        /// reads from the global context.
        /// </summary>
        public static InvoicedExpensesEntityList GetAvailableForInvoice(
            string sProjectIds,
            Guid gEngagementId, Guid gBillingOfficeId,
            decimal dSplitBillingPercent, SmartDate dInvoiceDate,
            bool bTaxOnItemDate, bool bTaxExempt,
            string sInvoiceCurrency, bool bUseExpenseReportCurrency,
            bool bExchangeRateOnInvoiceDate, decimal dExpensePercentage, DateTime? dStartDate, DateTime? dEndDate,
            Guid gLoggedInUserId)
        {
            // The nullable start and end dates are converted to SmartDate here so the criteria
            // holds SmartDate values, whose DBValue Child_Fetch later sends to the procedure.
            return DataPortal.FetchChild<InvoicedExpensesEntityList>(
                new CriteriaGetAvailableForInvoice(
                    sProjectIds,
                    gEngagementId, gBillingOfficeId,
                    dSplitBillingPercent, dInvoiceDate,
                    bTaxOnItemDate, bTaxExempt,
                    sInvoiceCurrency, bUseExpenseReportCurrency,
                    bExchangeRateOnInvoiceDate, dExpensePercentage,(SmartDate)dStartDate,(SmartDate)dEndDate,
                    gLoggedInUserId)
                );
        }
        #endregion Factory Methods

        #region Data Access

        /// <summary>
        /// Linear scan that returns the first item whose InvoicedExpensesID equals the given id, so
        /// the cost grows with the list size. With duplicate ids only the earliest item in list
        /// order is found.
        /// </summary>
        public InvoicedExpensesEntity FindItem(Guid invoicedExpensesID)
        {
            foreach (InvoicedExpensesEntity item in this)
            {
                if (item.InvoicedExpensesID.Equals(invoicedExpensesID))
                    return item;
            }
            // Not found, including on an empty list, returns null rather than throwing, so callers
            // must check the result.
            return null;
        }

        /// <summary>
        /// Reads every remaining row of the supplied reader into items; with zero rows the list
        /// stays unchanged. The reader's lifetime belongs to the caller, because this method
        /// neither opens nor disposes it.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Suppressing ListChanged while rows load prevents one change notification per added
            // row; bound controls see the list only after events are turned back on.
            RaiseListChangedEvents = false;

            while (reader.Read())
                Add(InvoicedExpensesEntity.GetItem(reader));

            // Events are re-enabled only after the loop finishes, so all loaded rows become
            // visible together.
            RaiseListChangedEvents = true;
        }


        //getting an invoice entity to use its values as criteria
        protected void Child_Fetch(SingleCriteria<InvoicedExpensesEntityList, InvoiceEntity> criteria)
        {
            // Opens a database and stored-procedure command through the shared CPUtilities
            // helpers; the using block disposes the command when the fetch ends.
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedExpenseEdit_GetPK"))
            {
                // Every parameter here is read from the parent invoice. Status, engagement,
                // billing office and currency are sent as their DBValue, while the remaining
                // invoice values are passed as they are.
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value.InvoiceID);
                db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.Value.Status.DBValue);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.Value.EngagementID.DBValue);
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.Value.BillingOfficeID.DBValue);
                db.AddInParameter(cmd, "@SplitBillingPercent", DbType.Decimal, criteria.Value.SplitBillingPercent);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.Value.InvoiceDate);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.Value.TaxOnRecordDate);
                db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.Value.TaxExempt);
                db.AddInParameter(cmd, "@InvoiceCurrency", DbType.String, criteria.Value.InvoiceCurrency.DBValue);
                db.AddInParameter(cmd, "@UseExpenseReportCurrency", DbType.Boolean, criteria.Value.UseExpenseReportCurrency);
                // The stored procedure expects a boolean, so the invoice's ExchangeApplied text is
                // turned into one: true only when it equals "DI" exactly, and false for any other
                // value, including null or different casing.
                db.AddInParameter(cmd, "@ExchangeRateOnInvoiceDate", DbType.Boolean,
                    criteria.Value.ExchangeApplied == "DI");
                db.AddInParameter(cmd, "@ExpensePercentage", DbType.Decimal, criteria.Value.ExpensePercentage);
                // The user id is read from ApplicationContext.GlobalContext and parsed as a Guid.
                // A missing entry throws NullReferenceException at ToString, and text that is not
                // a Guid throws FormatException before the procedure runs.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                // The reader is wrapped in CPSafeDataReader and disposed by the using block, so
                // the connection's reader is closed even when GetItem throws partway through the
                // rows.
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                        Add(InvoicedExpensesEntity.GetItem(reader));
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Same procedure and parameter names as the invoice-based overload, but every value comes
        /// directly from the criteria without DBValue conversion. A change to the procedure's
        /// parameters has to be made in both overloads.
        /// </summary>
        protected void Child_Fetch(CriteriaGetInvoicedExpenseList criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedExpenseEdit_GetPK"))
            {
                db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.InvoiceId);
                db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.InvoiceStatus);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(cmd, "@SplitBillingPercent", DbType.Decimal, criteria.SplitBillingPercent);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.TaxExempt);
                db.AddInParameter(cmd, "@InvoiceCurrency", DbType.String, criteria.InvoiceCurrency);
                db.AddInParameter(cmd, "@UseExpenseReportCurrency", DbType.Boolean, criteria.UseExpenseReportCurrency);
                db.AddInParameter(cmd, "@ExchangeRateOnInvoiceDate", DbType.Boolean, criteria.ExchangeRateOnInvoiceDate);
                db.AddInParameter(cmd, "@ExpensePercentage", DbType.Decimal, criteria.ExpensePercentage);
                // Here the user id comes from the criteria, as the caller passed it to GetList,
                // rather than from the global context.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                        Add(InvoicedExpensesEntity.GetItem(reader));
                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Calls the procedure that lists invoiceable expenses. It has no invoice id or status
        /// parameter; instead it takes the project list and the date range.
        /// </summary>
        protected void Child_Fetch(CriteriaGetAvailableForInvoice criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedExpense_GetAvailableForInvoice"))
            {
                // The project ids are sent as one string parameter named ProjectIdsXML, so
                // sProjectIds must already be in the format the procedure parses; this method does
                // not build or check it.
                db.AddInParameter(cmd, "@ProjectIdsXML", DbType.String, criteria.ProjectIds);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(cmd, "@SplitBillingPercent", DbType.Decimal, criteria.SplitBillingPercent);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.TaxExempt);
                db.AddInParameter(cmd, "@InvoiceCurrency", DbType.String, criteria.InvoiceCurrency);
                db.AddInParameter(cmd, "@UseExpenseReportCurrency", DbType.Boolean, criteria.UseExpenseReportCurrency);
                db.AddInParameter(cmd, "@ExchangeRateOnInvoiceDate", DbType.Boolean, criteria.ExchangeRateOnInvoiceDate);
                db.AddInParameter(cmd, "@ExpensePercentage", DbType.Decimal, criteria.ExpensePercentage);
                // This user id is taken from the global context, not from criteria.LoggedInUserId,
                // so the value passed to GetAvailableForInvoice has no effect on the query. The
                // same exceptions as in the invoice-based fetch apply when the context entry is
                // missing or malformed.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                // StartDate and EndDate are SmartDate values passed through DBValue, so an empty
                // date reaches the procedure as a database null. This is how an
                // open-ended range is expressed.
                db.AddInParameter(cmd, "@StartDate", DbType.DateTime, criteria.StartDate.DBValue);
                db.AddInParameter(cmd, "@EndDate", DbType.DateTime, criteria.EndDate.DBValue);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                        Add(InvoicedExpensesEntity.GetItem(reader));
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion Data Access
        /// <summary>
        /// Carries the explicit parameters for the daInvoicedExpenseEdit_GetPK fetch. Each value is
        /// kept as a registered CSLA property so the criteria can be serialized through the data
        /// portal along with all its values.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetInvoicedExpenseList : CPCriteriaBase<CriteriaGetInvoicedExpenseList>
        {
            /// <summary>
            /// Every property uses ReadProperty and LoadProperty, which read and write the managed
            /// field directly without authorization checks or business rules; the criteria is only
            /// a carrier of values.
            /// </summary>
            internal Guid InvoiceId
            {
                get { return ReadProperty<Guid>(InvoiceIdProperty); }
                set { LoadProperty<Guid>(InvoiceIdProperty, value); }
            }
            internal string InvoiceStatus
            {
                get { return ReadProperty<string>(InvoiceStatusProperty); }
                set { LoadProperty<string>(InvoiceStatusProperty, value); }
            }
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }
            internal decimal SplitBillingPercent
            {
                get { return ReadProperty<decimal>(SplitBillingPercentProperty); }
                set { LoadProperty<decimal>(SplitBillingPercentProperty, value); }
            }
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }
            internal bool TaxExempt
            {
                get { return ReadProperty<bool>(TaxExemptProperty); }
                set { LoadProperty<bool>(TaxExemptProperty, value); }
            }
            internal string InvoiceCurrency
            {
                get { return ReadProperty<string>(InvoiceCurrencyProperty); }
                set { LoadProperty<string>(InvoiceCurrencyProperty, value); }
            }
            internal bool UseExpenseReportCurrency
            {
                get { return ReadProperty<bool>(UseExpenseReportCurrencyProperty); }
                set { LoadProperty<bool>(UseExpenseReportCurrencyProperty, value); }
            }
            internal bool ExchangeRateOnInvoiceDate
            {
                get { return ReadProperty<bool>(ExchangeRateOnInvoiceDateProperty); }
                set { LoadProperty<bool>(ExchangeRateOnInvoiceDateProperty, value); }
            }
            internal decimal ExpensePercentage
            {
                get { return ReadProperty<decimal>(ExpensePercentageProperty); }
                set { LoadProperty<decimal>(ExpensePercentageProperty, value); }
            }
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty<Guid>(LoggedInUserIdProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its registered default, such as Guid.Empty, false, zero and
            /// null strings, which is what the fetch would send if this constructor were used
            /// alone.
            /// </summary>
            internal CriteriaGetInvoicedExpenseList()
            { }

            /// <summary>
            /// Copies each argument into its matching property, with no validation or defaulting;
            /// nulls and empty Guids are stored and later sent to the procedure unchanged.
            /// </summary>
            public CriteriaGetInvoicedExpenseList(
            Guid gInvoiceId, string sInvoiceStatus,
            Guid gEngagementId, Guid gBillingOfficeId,
            decimal dSplitBillingPercent, SmartDate dtInvoiceDate,
            bool bTaxOnItemDate, bool bTaxExempt,
            string sInvoiceCurrency, bool bUseExpenseReportCurrency,
            bool bExchangeRateOnInvoiceDate, decimal dExpensePercentage,
            Guid gLoggedInUserId)
            {
                InvoiceId = gInvoiceId;
                InvoiceStatus = sInvoiceStatus;
                EngagementId = gEngagementId;
                BillingOfficeId = gBillingOfficeId;
                SplitBillingPercent = dSplitBillingPercent;
                InvoiceDate = dtInvoiceDate;
                TaxOnItemDate = bTaxOnItemDate;
                TaxExempt = bTaxExempt;
                InvoiceCurrency = sInvoiceCurrency;
                UseExpenseReportCurrency = bUseExpenseReportCurrency;
                ExchangeRateOnInvoiceDate = bExchangeRateOnInvoiceDate;
                ExpensePercentage = dExpensePercentage;
                LoggedInUserId = gLoggedInUserId;
            }

            /// <summary>
            /// Each PropertyInfo registers one property by lambda, binding the property name and
            /// type to the managed field that ReadProperty and LoadProperty use. Each accessor must
            /// reference its own matching PropertyInfo, or it would read and write a different
            /// field.
            /// </summary>
            public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
            public static readonly PropertyInfo<string> InvoiceStatusProperty = RegisterProperty<string>(c => c.InvoiceStatus);
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public static readonly PropertyInfo<decimal> SplitBillingPercentProperty = RegisterProperty<decimal>(c => c.SplitBillingPercent);
            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal static PropertyInfo<bool> TaxExemptProperty = RegisterProperty<bool>(c => c.TaxExempt);
            public static readonly PropertyInfo<string> InvoiceCurrencyProperty = RegisterProperty<string>(c => c.InvoiceCurrency);
            internal static PropertyInfo<bool> UseExpenseReportCurrencyProperty = RegisterProperty<bool>(c => c.UseExpenseReportCurrency);
            public static readonly PropertyInfo<bool> ExchangeRateOnInvoiceDateProperty = RegisterProperty<bool>(c => c.ExchangeRateOnInvoiceDate);
            public static readonly PropertyInfo<decimal> ExpensePercentageProperty = RegisterProperty<decimal>(c => c.ExpensePercentage);
            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
        }
        /// <summary>
        /// Carries the parameters for the available-for-invoice fetch. It has no invoice id or
        /// status, but adds the project id string and an optional start and end date.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetAvailableForInvoice : CPCriteriaBase<CriteriaGetAvailableForInvoice>
        {
            internal string ProjectIds
            {
                get { return ReadProperty<string>(ProjectIdsProperty); }
                set { LoadProperty<string>(ProjectIdsProperty, value); }
            }
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }
            internal decimal SplitBillingPercent
            {
                get { return ReadProperty<decimal>(SplitBillingPercentProperty); }
                set { LoadProperty<decimal>(SplitBillingPercentProperty, value); }
            }
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }
            internal bool TaxExempt
            {
                get { return ReadProperty<bool>(TaxExemptProperty); }
                set { LoadProperty<bool>(TaxExemptProperty, value); }
            }
            internal string InvoiceCurrency
            {
                get { return ReadProperty<string>(InvoiceCurrencyProperty); }
                set { LoadProperty<string>(InvoiceCurrencyProperty, value); }
            }
            internal bool UseExpenseReportCurrency
            {
                get { return ReadProperty<bool>(UseExpenseReportCurrencyProperty); }
                set { LoadProperty<bool>(UseExpenseReportCurrencyProperty, value); }
            }
            internal bool ExchangeRateOnInvoiceDate
            {
                get { return ReadProperty<bool>(ExchangeRateOnInvoiceDateProperty); }
                set { LoadProperty<bool>(ExchangeRateOnInvoiceDateProperty, value); }
            }
            internal decimal ExpensePercentage
            {
                get { return ReadProperty<decimal>(ExpensePercentageProperty); }
                set { LoadProperty<decimal>(ExpensePercentageProperty, value); }
            }
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty<Guid>(LoggedInUserIdProperty, value); }
            }
            /// <summary>
            /// As with the other criteria, this leaves every property at its registered default,
            /// including empty SmartDate values for StartDate and EndDate.
            /// </summary>
            internal CriteriaGetAvailableForInvoice()
            { }
            /// <summary>
            /// StartDate and EndDate are SmartDate values so that an empty date can be sent through
            /// DBValue as a database null for an open-ended range.
            /// </summary>
            internal SmartDate StartDate
            {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty<SmartDate>(StartDateProperty, value); }
            }
            internal SmartDate EndDate
            {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty<SmartDate>(EndDateProperty, value); }
            }

            /// <summary>
            /// Stores the arguments as given. StartDate and EndDate are assigned last, but the
            /// order does not matter because LoadProperty runs no rules that depend on other
            /// properties.
            /// </summary>
            public CriteriaGetAvailableForInvoice(
                string sProjectIds,
                Guid gEngagementId, Guid gBillingOfficeId,
                decimal dSplitBillingPercent, SmartDate dInvoiceDate,
                bool bTaxOnItemDate, bool bTaxExempt,
                string sInvoiceCurrency, bool bUseExpenseReportCurrency,
                bool bExchangeRateOnInvoiceDate, decimal dExpensePercentage,SmartDate dStartDate,SmartDate dEndDate,
                Guid gLoggedInUserId)
            {
                ProjectIds = sProjectIds;
                EngagementId = gEngagementId;
                BillingOfficeId = gBillingOfficeId;
                SplitBillingPercent = dSplitBillingPercent;
                InvoiceDate = dInvoiceDate;
                TaxOnItemDate = bTaxOnItemDate;
                TaxExempt = bTaxExempt;
                InvoiceCurrency = sInvoiceCurrency;
                UseExpenseReportCurrency = bUseExpenseReportCurrency;
                ExchangeRateOnInvoiceDate = bExchangeRateOnInvoiceDate;
                ExpensePercentage = dExpensePercentage;
                LoggedInUserId = gLoggedInUserId;
                StartDate = dStartDate;
                EndDate = dEndDate;
            }

            /// <summary>
            /// Registrations for the available-for-invoice criteria follow the same pattern as the
            /// list criteria, with StartDateProperty and EndDateProperty added for the date range.
            /// </summary>
            public static readonly PropertyInfo<string> ProjectIdsProperty = RegisterProperty<string>(c => c.ProjectIds);
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public static readonly PropertyInfo<decimal> SplitBillingPercentProperty = RegisterProperty<decimal>(c => c.SplitBillingPercent);
            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal static PropertyInfo<bool> TaxExemptProperty = RegisterProperty<bool>(c => c.TaxExempt);
            public static readonly PropertyInfo<string> InvoiceCurrencyProperty = RegisterProperty<string>(c => c.InvoiceCurrency);
            internal static PropertyInfo<bool> UseExpenseReportCurrencyProperty = RegisterProperty<bool>(c => c.UseExpenseReportCurrency);
            public static readonly PropertyInfo<bool> ExchangeRateOnInvoiceDateProperty = RegisterProperty<bool>(c => c.ExchangeRateOnInvoiceDate);
            public static readonly PropertyInfo<decimal> ExpensePercentageProperty = RegisterProperty<decimal>(c => c.ExpensePercentage);
            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
        }
    }
}

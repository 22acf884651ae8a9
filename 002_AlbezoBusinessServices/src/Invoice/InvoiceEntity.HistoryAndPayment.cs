/*
 * Provides an invoice delete rule, the criteria for fetching an invoice, a read-only invoice
 * status history and an exchange-rate lookup. The delete rule runs only on an invoice marked
 * deleted and raises an error when either its invoice date or its posting date falls in a period
 * that can never be altered. The check is skipped when the logged-in user has the "PPP" feature.
 * InvoiceHistoryInfoList.GetItems runs one SQL query and turns each row into an InvoiceHistoryInfo
 * through GetItem and Fetch. InvoicePaymentCommand.Execute fills the currencies and payment date,
 * then calls DataPortal_Execute directly, so the rate query runs in the calling process.
 */
using System;
using System.Text;
using Csla;
using Csla.Rules;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using System.Data;
using System.Data.Common;
using System.Linq;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.BusinessServices.Invoice;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Shared.CommandObjects;

namespace Albezo.BusinessServices.Invoice
{
    public partial class InvoiceEntity : CPBusinessBase<InvoiceEntity>, IMetadata
    {
        #region Validation Rules
        //Delete
        private partial class ValidateDeleteRule : CPBusinessRule
        {
            /// <summary>
            /// Does nothing unless the target is marked Deleted, so the rule only affects delete
            /// attempts.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                InvoiceEntity target = (InvoiceEntity)context.Target;
                if (target.Deleted)
                {
                    // GlobalContext must hold "LoggedInUser" as a string that parses as a Guid;
                    // otherwise ToString or the Guid constructor throws before any check runs.
                    Guid loggedInUserId = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
                    bool isProjectPerformancePlus = CPFeatures.CheckFeature(loggedInUserId.ToString(), "PPP", false, true);
                    // Starts as true so that no error is added unless a check below sets it to
                    // false. When the feature is enabled, neither closed-period check runs and the
                    // delete passes this rule.
                    bool isInClosedPeriod = true;
                    if (!isProjectPerformancePlus)
                    {
                        Guid billingOfficeGuid = new Guid(target.BillingOfficeID.ToString());
                        // The invoice date is checked first, and the posting date is checked only
                        // if the first result is not CanAlterNever. IsInClosedPeriod is therefore
                        // called at most twice. One match with CanAlterNever is enough to block
                        // the delete.
                        if (InvoiceCommand.IsInClosedPeriod(billingOfficeGuid, target.InvoiceDate, "I").InClosedPeriodResult.EditRecord == (int)InvoiceBillBOClosedPeriodResult.CanAlterNever) {
                            isInClosedPeriod = false;
                        } else if (InvoiceCommand.IsInClosedPeriod(billingOfficeGuid, target.InvoicePostingDate, "I").InClosedPeriodResult.EditRecord == (int)InvoiceBillBOClosedPeriodResult.CanAlterNever) {
                            isInClosedPeriod = false;
                        }
                    }
                    if (!isInClosedPeriod)
                    {
                        // Loads message 71002 and fills its placeholder with the singular caption
                        // for "Invoice". The error is attached to the rule's primary property.
                        PageContentNameValueList pcnvl = PageContentNameValueList.GetStrings(new string[] { "71002" });
                        string error = pcnvl.GetPageContentValue("71002", new String[] { GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Invoice").Description });
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
            }
        }
        #endregion
        #region InvoiceEntity Criteria Classes
        /// <summary>
        /// Carries the invoice id and whether child collections should be loaded. It is
        /// serializable so it can travel through the data portal.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetInvoice : CPCriteriaBase<CriteriaGetInvoice>
        {
            #region Constructors
            /// <summary>
            /// The parameterless constructor lets the framework create the criteria before setting
            /// its properties.
            /// </summary>
            internal CriteriaGetInvoice() { }
            public CriteriaGetInvoice(Guid invoiceId, bool getCollections)
            {
                InvoiceId = invoiceId;
                GetCollections = getCollections;
            }
            #endregion
            #region Business Properties
            /// <summary>
            /// ReadProperty and LoadProperty bypass authorization and rule checks, so these values
            /// are plain data holders.
            /// </summary>
            public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
            internal Guid InvoiceId
            {
                get { return ReadProperty(InvoiceIdProperty); }
                set { LoadProperty(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> GetCollectionsProperty = RegisterProperty<bool>(c => c.GetCollections);
            internal bool GetCollections
            {
                get { return ReadProperty(GetCollectionsProperty); }
                set { LoadProperty(GetCollectionsProperty, value); }
            }
            #endregion
        }
        #endregion
    }

    /// <summary>
    /// One read-only row of an invoice's status history. Properties have getters only, and values
    /// are set only by Fetch from the current reader row.
    /// </summary>
    [Serializable]
    public class InvoiceHistoryInfo : CPReadOnlyBase<InvoiceHistoryInfo>
    {
        #region Business Properties
        public static readonly PropertyInfo<Guid> CustomerIDProperty = RegisterProperty<Guid>(p => p.CustomerID);
        public Guid CustomerID
        {
            get { return GetProperty(CustomerIDProperty); }
        }

        public static readonly PropertyInfo<Guid> EngagementIDProperty = RegisterProperty<Guid>(p => p.EngagementID);
        public Guid EngagementID
        {
            get { return GetProperty(EngagementIDProperty); }
        }

        public static readonly PropertyInfo<Guid> BillingOfficeIDProperty = RegisterProperty<Guid>(p => p.BillingOfficeID);
        public Guid BillingOfficeID
        {
            get { return GetProperty(BillingOfficeIDProperty); }
        }

        public static readonly PropertyInfo<Guid> InvoiceIDProperty = RegisterProperty<Guid>(p => p.InvoiceID);
        public Guid InvoiceID
        {
            get { return GetProperty(InvoiceIDProperty); }
        }

        public static readonly PropertyInfo<Guid> InvoiceHistoryIDProperty = RegisterProperty<Guid>(p => p.InvoiceHistoryID);
        public Guid InvoiceHistoryID
        {
            get { return GetProperty(InvoiceHistoryIDProperty); }
        }

        public static readonly PropertyInfo<IdentityField<String>> StatusProperty = RegisterProperty<IdentityField<String>>(p => p.Status);
        public IdentityField<String> Status
        {
            get { return GetProperty(StatusProperty); }
        }

        public static readonly PropertyInfo<SmartDate> StatusChangedDateProperty = RegisterProperty<SmartDate>(p => p.StatusChangedDate);
        public SmartDate StatusChangedDate
        {
            get { return GetProperty(StatusChangedDateProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> StatusChangedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.StatusChangedBy);
        public IdentityField<Guid?> StatusChangedBy
        {
            get { return GetProperty(StatusChangedByProperty); }
        }

        public static readonly PropertyInfo<string> StatusChangeReasonProperty = RegisterProperty<string>(p => p.StatusChangeReason);
        public string StatusChangeReason
        {
            get { return GetProperty(StatusChangeReasonProperty); }
        }
        #endregion

        #region Constructors
        public InvoiceHistoryInfo()
        {
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// The reader must already be positioned on a row. FetchChild creates the object and routes
        /// the reader to Child_Fetch.
        /// </summary>
        internal static InvoiceHistoryInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoiceHistoryInfo>(new object[] { reader });
        }
        #endregion

        #region Data Access

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CustomerIDProperty, reader.GetGuid("CustomerID"));
            LoadProperty(EngagementIDProperty, reader.GetGuid("EngagementID"));
            LoadProperty(BillingOfficeIDProperty, reader.GetGuid("BillingOfficeID"));
            LoadProperty(InvoiceIDProperty, reader.GetGuid("InvoiceID"));
            LoadProperty(InvoiceHistoryIDProperty, reader.GetGuid("InvoiceHistoryID"));
            // Pairs the status code with its description from the InvoiceStatus join.
            LoadProperty(StatusProperty, reader.GetCodeField("Status", "StatusDescription"));
            LoadProperty(StatusChangedDateProperty, reader.GetSmartDate("StatusChangedDate"));
            // Uses the nullable form because the Resources join is a left outer join, so the name
            // columns are null when no resource matches StatusChangedBy.
            LoadProperty(StatusChangedByProperty, reader.GetNullableIdentityField("StatusChangedBy", "StatusChangedByName", "StatusChangedByAlternateName"));
            LoadProperty(StatusChangeReasonProperty, reader.GetString("StatusChangeReason"));
        }
        #endregion
    }

    [Serializable]
    public class InvoiceHistoryInfoList : CPReadOnlyListBase<InvoiceHistoryInfoList, InvoiceHistoryInfo>
    {
        #region Factory Methods
        /// <summary>
        /// Fetches as a child, so the list loads inside the caller's data access rather than
        /// through its own portal call.
        /// </summary>
        internal static InvoiceHistoryInfoList GetItems(Guid id)
        {
            return DataPortal.FetchChild<InvoiceHistoryInfoList>(new SingleCriteria<InvoiceHistoryInfoList, Guid>(id));
        }
        #endregion
        #region Methods
        /// <summary>
        /// Linear scan that returns the first item with a matching id, or null when none matches or
        /// the list is empty.
        /// </summary>
        public InvoiceHistoryInfo FindItem(Guid invoiceHistoryID)
        {
            foreach (InvoiceHistoryInfo item in this)
            {
                if (item.InvoiceHistoryID.Equals(invoiceHistoryID))
                    return item;
            }
            return null;
        }
        #endregion
        #region Data Access

        protected void Child_Fetch(SingleCriteria<InvoiceHistoryInfoList, Guid> criteria)
        {
            // All tables are read WITH (NOLOCK), so rows from uncommitted transactions can appear.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();
            sqlCommand.Append("SELECT H.CustomerID, ");
            sqlCommand.Append("       H.EngagementID, ");
            sqlCommand.Append("       H.BillingOfficeID, ");
            sqlCommand.Append("       H.InvoiceID, ");
            sqlCommand.Append("       H.InvoiceHistoryID, ");
            sqlCommand.Append("       H.[Status], ");
            sqlCommand.Append("       H.StatusChangedDate, ");
            sqlCommand.Append("       H.StatusChangedBy, ");
            sqlCommand.Append("       H.StatusChangeReason, ");
            sqlCommand.Append("       S.[Description]      StatusDescription, ");
            sqlCommand.Append("       SCB.Name             StatusChangedByName, ");
            sqlCommand.Append("       SCB.AlternateName    StatusChangedByAlternateName ");
            sqlCommand.Append("FROM   InvoiceHistory H WITH (NOLOCK) ");
            // The inner join drops any history row whose status code has no entry in
            // InvoiceStatus. The left join keeps rows with no matching resource.
            sqlCommand.Append("       INNER JOIN InvoiceStatus S WITH (NOLOCK) ");
            sqlCommand.Append("          ON H.[Status] = S.Code ");
            sqlCommand.Append("       LEFT OUTER JOIN Resources SCB WITH (NOLOCK) ");
            sqlCommand.Append("          ON H.StatusChangedBy = SCB.ResourceId ");
            sqlCommand.Append("WHERE  H.InvoiceID = @InvoiceID ");
            // Oldest change first, so the last item is the most recent status change.
            sqlCommand.Append("ORDER BY H.StatusChangedDate  ");


            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
            {
                database.AddInParameter(command, "@InvoiceId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // Change events are suppressed and the read-only flag is lifted so Add can
                    // fill the list. Both are restored after the last row.
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;
                    while (reader.Read())
                    {
                        Add(InvoiceHistoryInfo.GetItem(reader));
                    }
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Looks up the exchange rate and its id for a currency pair on a given payment date.
    /// </summary>
    [Serializable]
    public class InvoicePaymentCommand : CPCommandBase<InvoicePaymentCommand>
    {
        #region Authorization Methods

        /// <summary>
        /// Always returns true, so the security exception in Execute is never thrown.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        #endregion

        #region Business Properties

        public static readonly PropertyInfo<string> FromCurrencyProperty = RegisterProperty<string>(p => p.FromCurrency);
        public string FromCurrency
        {
            get { return ReadProperty(FromCurrencyProperty); }
            set { LoadProperty(FromCurrencyProperty, value); }
        }

        public static readonly PropertyInfo<string> ToCurrencyProperty = RegisterProperty<string>(p => p.ToCurrency);
        public string ToCurrency
        {
            get { return ReadProperty(ToCurrencyProperty); }
            set { LoadProperty(ToCurrencyProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> PaymentDateProperty = RegisterProperty<SmartDate>(p => p.PaymentDate);
        /// <summary>
        /// Has no access modifier and is therefore private. It is set only through the object
        /// initializer in Execute.
        /// </summary>
        SmartDate PaymentDate
        {
            get { return ReadProperty(PaymentDateProperty); }
            set { LoadProperty(PaymentDateProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ExchageRateIdProperty = RegisterProperty<Guid>(c => c.ExchageRateId);
        public Guid ExchageRateId
        {
            get { return ReadProperty(ExchageRateIdProperty); }
            set { LoadProperty(ExchageRateIdProperty, value); }
        }

        public static readonly PropertyInfo<decimal> ExchageRateProperty = RegisterProperty<decimal>(c => c.ExchageRate);
        public decimal ExchageRate
        {
            get { return ReadProperty(ExchageRateProperty); }
            set { LoadProperty(ExchageRateProperty, value); }
        }

        #endregion
        #region Factory Methods

        /// <summary>
        /// baseCurrency becomes FromCurrency. Because DataPortal_Execute is called directly, the
        /// result already holds ExchageRate and ExchageRateId when it is returned.
        /// </summary>
        public static InvoicePaymentCommand Execute(string baseCurrency, string toCurrency, SmartDate paymentDate)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            InvoicePaymentCommand result = new InvoicePaymentCommand()
            {
                FromCurrency = baseCurrency,
                ToCurrency = toCurrency,
                PaymentDate = paymentDate,
            };
            result.DataPortal_Execute();
            return result;
        }
        #endregion
        #region Data Portal
        protected override void DataPortal_Execute()
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();

            // Declared outside the command's using block. The reader is created inside it and read
            // and disposed by the later using block.
            CPSafeDataReader reader = null;

            sqlCommand.Append("SELECT ExchangeRateId, ");
            sqlCommand.Append("       Rate AS ExchangeRate ");
            sqlCommand.Append("FROM   ExchangeRates WITH (NOLOCK) ");
            sqlCommand.Append("WHERE  BaseCurr = @BaseCurr ");
            sqlCommand.Append("       AND ToCurr = @ToCurr ");
            // The same payment date fills both parameters, so a row matches when the date lies
            // within its StartDate and EndDate. A null bound is treated as open. For example, a
            // row with an earlier StartDate and a null EndDate matches any later payment date.
            sqlCommand.Append("       AND (StartDate <= @StartDate ");
            sqlCommand.Append("             OR StartDate IS NULL) ");
            sqlCommand.Append("       AND (EndDate >= @EndDate ");
            sqlCommand.Append("             OR EndDate IS NULL) ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
            {
                database.AddInParameter(command, "@BaseCurr", DbType.String, FromCurrency);
                database.AddInParameter(command, "@ToCurr", DbType.String, ToCurrency);
                database.AddInParameter(command, "@StartDate", DbType.DateTime, PaymentDate);
                database.AddInParameter(command, "@EndDate", DbType.DateTime, PaymentDate);
                reader = new CPSafeDataReader(database.ExecuteReader(command));
            }

            using (reader)
            {
                // Only the first row is used. The query has no ORDER BY, so if several ranges
                // overlap the payment date, the database decides which row comes first.
                if (reader.Read())
                {
                    ExchageRate = reader.GetDecimal("ExchangeRate");
                    ExchageRateId = reader.GetGuid("ExchangeRateId");
                }
                else
                {
                    // A missing rate is reported as 0 with Guid.Empty rather than as an exception,
                    // so callers must test for these values.
                    ExchageRate = 0.0M;
                    ExchageRateId = Guid.Empty;
                }
            }
        }
        #endregion
    }
}

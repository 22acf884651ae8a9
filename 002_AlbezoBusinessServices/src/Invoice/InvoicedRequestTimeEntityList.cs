/*
 * Loads and holds the request-time lines of an invoice as a CSLA child list. It is filled either
 * from a reader that is already open or by running one of two stored procedures. The static
 * factories wrap their arguments in a criteria object and pass it to DataPortal.FetchChild, which
 * calls the Child_Fetch overload whose parameter type matches that criteria. Every fetch path
 * turns each row into an item through InvoicedRequestTimeEntity.GetItem and appends it, with
 * list-changed notifications switched off while rows load. Two nested serializable criteria
 * classes carry the query values through the data portal. NewItem and FindItem work on the list
 * once it exists.
 */
namespace Albezo.BusinessServices.Invoice
{
    using System;
    using System.Data.SqlClient;
    using System.Data;
    using System.Data.Common;

    using Csla;
    using Csla.Data;

    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;

    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

    /// <summary>
    /// Child collection whose Parent is cast to InvoiceEntity by NewItem. It is serializable so the
    /// list can pass through the data portal together with its owner.
    /// </summary>
    [Serializable()]
    public class InvoicedRequestTimeEntityList
        : CPBusinessListBase<InvoicedRequestTimeEntityList, InvoicedRequestTimeEntity>
    {
        /// <summary>
        /// Creates a child through the data portal, passing the owning invoice wrapped in a
        /// SingleCriteria. The child is added to this list before it is returned, so the caller
        /// edits the instance that is already in the list. The cast throws InvalidCastException if
        /// Parent is some other type. A null Parent is passed on as a null invoice.
        /// </summary>
        public InvoicedRequestTimeEntity NewItem()
        {
            var child = DataPortal.CreateChild<InvoicedRequestTimeEntity>(new SingleCriteria<InvoicedRequestTimeEntity, InvoiceEntity>((InvoiceEntity)this.Parent));
            base.Add(child);

            return child;
        }

        /// <summary>
        /// Returns an empty list without touching the database, for callers in this assembly that
        /// start with no rows.
        /// </summary>
        internal static InvoicedRequestTimeEntityList NewList()
        {
            return new InvoicedRequestTimeEntityList();
        }

        /// <summary>
        /// Fills the list from a reader the caller has already executed. Every remaining row is
        /// consumed, so the reader must be positioned just before this list's rows. The reader is
        /// not disposed here; the caller still owns it.
        /// </summary>
        internal static InvoicedRequestTimeEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoicedRequestTimeEntityList>(reader);
        }

        /// <summary>
        /// Loads the lines of an existing invoice, taking every query value from the invoice object
        /// itself. See the SingleCriteria overload of Child_Fetch for how its properties map to
        /// procedure parameters.
        /// </summary>
        public static InvoicedRequestTimeEntityList GetList(InvoiceEntity invoice)
        {
            return DataPortal.FetchChild<InvoicedRequestTimeEntityList>(new SingleCriteria<InvoicedRequestTimeEntityList, InvoiceEntity>(invoice));
        }

        public static InvoicedRequestTimeEntityList GetList(Guid gInvoiceId, Guid gEngagementId, Guid gBillingOfficeId,
                                                            SmartDate dtInvoiceDate, string sInvoiceStatus, bool bTaxOnItemDate, bool bTaxExempt,
                                                            string sInvoiceCurrency, string sBilingType, decimal dOvertimePercentage,
                                                            bool bUseBODailyConversion, Guid gLoggedInUserId)
        {
            return DataPortal.FetchChild<InvoicedRequestTimeEntityList>(new CriteriaGetInvoicedRequestTimeList(
                    gInvoiceId, gEngagementId, gBillingOfficeId, dtInvoiceDate, sInvoiceStatus, bTaxOnItemDate,
                    bTaxExempt, sInvoiceCurrency, sBilingType, dOvertimePercentage, bUseBODailyConversion,
                    gLoggedInUserId));
        }

        /// <summary>
        /// Finds request time that can be added to an invoice, optionally bounded by start and end
        /// dates. This method takes the billing office before the engagement, while the criteria
        /// constructor takes the engagement first, so the call swaps them back. A null dStartDate
        /// or dEndDate becomes an empty SmartDate, which the fetch sends as a database null.
        /// </summary>
        public static InvoicedRequestTimeEntityList GetAvailableForInvoice(string sRequestIds, Guid gBillingOfficeId, Guid gEngagementId,
                                                                            string sInvoiceCurrency, SmartDate dInvoiceDate, bool bTaxOnItemDate,
                                                                            DateTime? dStartDate, DateTime? dEndDate, Guid gLoggedInUserId)
        {
            return DataPortal.FetchChild<InvoicedRequestTimeEntityList>(new CriteriaGetAvailableRequestTimeForInvoice(
                    sRequestIds, gEngagementId, gBillingOfficeId,
                    dInvoiceDate, bTaxOnItemDate, sInvoiceCurrency, (SmartDate)dStartDate,
                    (SmartDate)dEndDate, gLoggedInUserId));
        }

        /// <summary>
        /// Linear search on InvoicedRequestTimeId that returns the first match, or null when
        /// nothing matches, so callers must check for null. Example: in a list of three items where
        /// the second holds the id, two items are compared before the method returns.
        /// </summary>
        public InvoicedRequestTimeEntity FindItem(Guid invoicedRequestTimeId)
        {
            foreach (InvoicedRequestTimeEntity data in this)
            {
                if (data.InvoicedRequestTimeId.Equals(invoicedRequestTimeId))
                {
                    return data;
                }
            }

            return null;
        }

        /// <summary>
        /// Used by GetList(CPSafeDataReader): it opens no connection and adds one item per row
        /// until Read returns false.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Stops the list from raising a ListChanged event for each added row during the bulk
            // load. The flag is set back to true once the reader runs out of rows.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(InvoicedRequestTimeEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Maps the invoice's own properties onto the parameters of
        /// daInvoicedRequestTimeEdit_GetPK. Lookup-style properties (EngagementID, BillingOfficeID,
        /// Status, InvoiceCurrency, BillingType) contribute their Id. The parameter list must stay
        /// in step with the CriteriaGetInvoicedRequestTimeList overload, which calls the same
        /// procedure.
        /// </summary>
        protected void Child_Fetch(SingleCriteria<InvoicedRequestTimeEntityList, InvoiceEntity> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoicedRequestTimeEdit_GetPK"))
            {
                db.AddInParameter(command, "@InvoiceId",	        DbType.Guid, criteria.Value.InvoiceID);    
                db.AddInParameter(command, "@EngagementId",	        DbType.Guid, criteria.Value.EngagementID.Id);
                db.AddInParameter(command, "@BillingOfficeId",	    DbType.Guid, criteria.Value.BillingOfficeID.Id);
                db.AddInParameter(command, "@InvoiceDate",	        DbType.DateTime, criteria.Value.InvoiceDate);
                db.AddInParameter(command, "@InvoiceStatus",	    DbType.String, criteria.Value.Status.Id);
                // The invoice's TaxOnRecordDate property supplies the procedure's @TaxOnItemDate
                // parameter.
                db.AddInParameter(command, "@TaxOnItemDate",        DbType.Boolean, criteria.Value.TaxOnRecordDate);  
                db.AddInParameter(command, "@TaxExempt",	        DbType.Boolean, criteria.Value.TaxExempt);
                db.AddInParameter(command, "@InvoiceCurrency",      DbType.String, criteria.Value.InvoiceCurrency.Id);	  
                db.AddInParameter(command, "@BillingType",	        DbType.String, criteria.Value.BillingType.Id);
                db.AddInParameter(command, "@OvertimePercentage",   DbType.Decimal, criteria.Value.OvertimePercentage);
                db.AddInParameter(command, "@UseBODailyConversion", DbType.Boolean, criteria.Value.UseBODailyConversion);
                // On this path the user id comes from the CSLA GlobalContext rather than from the
                // criteria. The LoggedInUser entry must exist, and its string form must parse as a
                // Guid. If the entry is missing, ToString throws NullReferenceException; if the
                // text is malformed, the Guid constructor throws FormatException.
                db.AddInParameter(command, "@LoggedInUserId", DbType.Guid,
                    new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                // The raw reader is wrapped in CPSafeDataReader and disposed when the using block
                // ends. Rows become items through InvoicedRequestTimeEntity.GetItem, so the
                // columns that method reads must match what this procedure returns.
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoicedRequestTimeEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Same procedure and parameters as the invoice-based fetch, but every value comes directly
        /// from the criteria, including the user id the caller supplied.
        /// </summary>
        protected void Child_Fetch(CriteriaGetInvoicedRequestTimeList criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoicedRequestTimeEdit_GetPK"))
            {
                db.AddInParameter(command, "@InvoiceId",	        DbType.Guid, criteria.InvoiceId);    
                db.AddInParameter(command, "@EngagementId",	        DbType.Guid, criteria.EngagementId);
                db.AddInParameter(command, "@BillingOfficeId",	    DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(command, "@InvoiceDate",	        DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(command, "@InvoiceStatus",	    DbType.String, criteria.InvoiceStatus);
                db.AddInParameter(command, "@TaxOnItemDate", 	    DbType.Boolean, criteria.TaxOnItemDate);  
                db.AddInParameter(command, "@TaxExempt",	        DbType.Boolean, criteria.TaxExempt);
                // The criteria calls this value BillingCurrency, but it holds the invoice currency
                // string passed to GetList and is sent as @InvoiceCurrency.
                db.AddInParameter(command, "@InvoiceCurrency", 	    DbType.String, criteria.BillingCurrency);	  
                db.AddInParameter(command, "@BillingType",	        DbType.String, criteria.BillingType);
                db.AddInParameter(command, "@OvertimePercentage",   DbType.Decimal, criteria.OvertimePercentage);
                db.AddInParameter(command, "@UseBODailyConversion", DbType.Boolean, criteria.UseBODailyConversion);
                db.AddInParameter(command, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoicedRequestTimeEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Queries daInvoicedRequestTime_GetAvailableForInvoice and adds one item per returned row,
        /// using the same reader and notification handling as the other fetches.
        /// </summary>
        protected void Child_Fetch(CriteriaGetAvailableRequestTimeForInvoice criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daInvoicedRequestTime_GetAvailableForInvoice"))
            {
                // RequestIds is passed on unchanged as a string. Its format is whatever the
                // procedure parses from @RequestIdsXML; nothing here checks it.
                db.AddInParameter(command, "@RequestIdsXML",        DbType.String, criteria.RequestIds);
                db.AddInParameter(command, "@BillingOfficeId",      DbType.Guid, criteria.BillingOfficeId);    
                db.AddInParameter(command, "@EngagementId",	        DbType.Guid, criteria.EngagementId);
                db.AddInParameter(command, "@InvoiceCurrency",      DbType.String, criteria.InvoiceCurrency);	  
                db.AddInParameter(command, "@InvoiceDate",	        DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(command, "@TaxOnItemDate", 	    DbType.Boolean, criteria.TaxOnItemDate);  
                db.AddInParameter(command, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);
                // DBValue turns an empty SmartDate into a database null, so a date range the
                // caller left out is sent as NULL rather than as a placeholder date.
                db.AddInParameter(command, "@StartDate", DbType.DateTime, criteria.StartDate.DBValue);
                db.AddInParameter(command, "@EndDate", DbType.DateTime, criteria.EndDate.DBValue);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(InvoicedRequestTimeEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }
        /// <summary>
        /// Used to send query parameters to the DataPortal server-side.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetInvoicedRequestTimeList : CPCriteriaBase<CriteriaGetInvoicedRequestTimeList>
        {
            #region Criteria Properties               

            /// <summary>
            /// Each criteria value is registered as a CSLA managed property so it serializes with
            /// the criteria when FetchChild passes it to Child_Fetch. ReadProperty and LoadProperty
            /// access the stored value directly, without running authorization or business rules.
            /// </summary>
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

            public static readonly PropertyInfo<Boolean> SplitProperty =
                RegisterProperty<Boolean>(c => c.Split);
            internal Boolean Split
            {
                get { return ReadProperty<Boolean>(SplitProperty); }
                set { LoadProperty<Boolean>(SplitProperty, value); }
            }
            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = 
               RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
               get { return ReadProperty<bool>(TaxOnItemDateProperty); }
               set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxExemptProperty =
               RegisterProperty<bool>(c => c.TaxExempt);
            internal bool TaxExempt
            {
               get { return ReadProperty<bool>(TaxExemptProperty); }
               set { LoadProperty<bool>(TaxExemptProperty, value); }
            }
            public static readonly PropertyInfo<Guid> InvoiceIdProperty =
               RegisterProperty<Guid>(c => c.InvoiceId);
            internal Guid InvoiceId
            {
               get { return ReadProperty<Guid>(InvoiceIdProperty); }
               set { LoadProperty<Guid>(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<String> InvoiceStatusProperty =
               RegisterProperty<String>(c => c.InvoiceStatus);
            internal String InvoiceStatus
            {
               get { return ReadProperty<String>(InvoiceStatusProperty); }
               set { LoadProperty<String>(InvoiceStatusProperty, value); }
            }

            public static readonly PropertyInfo<String> BillingCurrencyProperty =
               RegisterProperty<String>(c => c.BillingCurrency);
            internal String BillingCurrency
            {
               get { return ReadProperty<String>(BillingCurrencyProperty); }
               set { LoadProperty<String>(BillingCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty =
                RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<String> BillingTypeProperty =
               RegisterProperty<String>(c => c.BillingType);
            internal String BillingType
            {
               get { return ReadProperty<String>(BillingTypeProperty); }
               set { LoadProperty<String>(BillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<decimal> OvertimePercentageProperty =
               RegisterProperty<decimal>(c => c.OvertimePercentage);
            internal decimal OvertimePercentage
            {
               get { return ReadProperty<decimal>(OvertimePercentageProperty); }
               set { LoadProperty<decimal>(OvertimePercentageProperty, value); }
            }

            public static readonly PropertyInfo<bool> UseBODailyConversionProperty =
               RegisterProperty<bool>(c => c.UseBODailyConversion);
            internal bool UseBODailyConversion
            {
               get { return ReadProperty<bool>(UseBODailyConversionProperty); }
               set { LoadProperty<bool>(UseBODailyConversionProperty, value); }
            }

            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty =
               RegisterProperty<Guid>(c => c.LoggedInUserId);
            /// <summary>
            /// Holds the user id supplied by the caller. This is the value the procedure receives
            /// on this path, unlike the invoice-based fetch, which reads it from GlobalContext.
            /// </summary>
            internal Guid LoggedInUserId
            {
               get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
               set { LoadProperty<Guid>(LoggedInUserIdProperty, value); }
            }
            #endregion

            #region Constructors

            public CriteriaGetInvoicedRequestTimeList() { }

            /// <summary>
            /// Copies each argument into its managed property. Arguments are matched by position,
            /// so callers must follow this order: invoice, engagement, billing office, date,
            /// status, the two tax flags, currency, billing type, overtime percentage, conversion
            /// flag, user.
            /// </summary>
            public CriteriaGetInvoicedRequestTimeList(Guid gInvoiceId, Guid gEngagementId, Guid gBillingOfficeId,
                                                       SmartDate dtInvoiceDate, String sInvoiceStatus, 
                                                       bool bTaxOnItemDate, bool bTaxExempt, String sInvoiceCurrency,
                                                       String sBillingType, Decimal dOvertimePercentage, 
                                                       bool bUseBODailyConversion, Guid gLoggedInUserId)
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
                LoggedInUserId = gLoggedInUserId;
            }

            #endregion
        }

        /// <summary>
        /// Used to send query parameters to the DataPortal server-side when querying for request assignment time that can be invoiced.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAvailableRequestTimeForInvoice : CPCriteriaBase<CriteriaGetAvailableRequestTimeForInvoice>
        {
            #region Criteria Properties   
            public static readonly PropertyInfo<String> RequestIdsProperty = RegisterProperty<String>(c => c.RequestIds);
            internal String RequestIds
            {
                get { return ReadProperty<String>(RequestIdsProperty); }
                set { LoadProperty<String>(RequestIdsProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            /// <summary>
            /// The invoice date is sent as the SmartDate itself, unlike StartDate and EndDate,
            /// which go through DBValue.
            /// </summary>
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }
            public static readonly PropertyInfo<String> InvoiceCurrencyProperty = RegisterProperty<String>(c => c.InvoiceCurrency);
            internal String InvoiceCurrency
            {
                get { return ReadProperty<String>(InvoiceCurrencyProperty); }
                set { LoadProperty<String>(InvoiceCurrencyProperty, value); }
            }
            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty<Guid>(LoggedInUserIdProperty, value); }
            }
            #endregion
            /// <summary>
            /// Optional lower bound of the range. An empty value reaches the procedure as a
            /// database null through DBValue.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            internal SmartDate StartDate
            {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty<SmartDate>(StartDateProperty, value); }
            }

            /// <summary>
            /// Optional upper bound of the range. It is handled the same way as StartDate.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
            internal SmartDate EndDate
            {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty<SmartDate>(EndDateProperty, value); }
            }

            #region Constructors

            internal CriteriaGetAvailableRequestTimeForInvoice() { }

            /// <summary>
            /// Takes the engagement id before the billing office id, and takes both range dates
            /// before the user id. Any new call site must pass arguments in this order, not in the
            /// order of GetAvailableForInvoice.
            /// </summary>
            public CriteriaGetAvailableRequestTimeForInvoice(String sRequestIds, Guid gEngagementId, Guid gBillingOfficeId,
                                    SmartDate dInvoiceDate, bool bTaxOnItemDate, String sInvoiceCurrency, SmartDate dStartDate,
                                        SmartDate dEndDate, Guid gLoggedInUserId)
            {
                RequestIds = sRequestIds;
                EngagementId = gEngagementId;
                BillingOfficeId = gBillingOfficeId;
                InvoiceDate = dInvoiceDate;
                TaxOnItemDate = bTaxOnItemDate;
                InvoiceCurrency = sInvoiceCurrency;
                LoggedInUserId = gLoggedInUserId;
                StartDate = dStartDate;
                EndDate = dEndDate;
            }            

            #endregion
        }
    }
}

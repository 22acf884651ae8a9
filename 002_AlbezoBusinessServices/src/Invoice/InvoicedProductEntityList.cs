/*
 * Loads and holds InvoicedProductEntity children, filling them from SQL Server stored procedures
 * through the CSLA child data portal. Each public or internal factory passes DataPortal.FetchChild
 * an argument whose type picks one of four Child_Fetch overloads: an open reader, a SingleCriteria
 * wrapping an InvoiceEntity, a CriteriaGetInvoicedProductList, or a
 * CriteriaGetAvailableProductForInvoice. The last three build a stored procedure command, run it,
 * and turn every returned row into a child through InvoicedProductEntity.GetItem, with
 * list-changed events switched off during the loop. The two nested criteria classes carry the
 * procedure parameters across the portal as registered CSLA properties.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
namespace Albezo.BusinessServices.Invoice
{
	/// <summary>
	/// InvoicedProductEntityList list class.
	/// </summary>
	/// 
	[Serializable()]
	public class  InvoicedProductEntityList : Albezo.CommonServices.BO.CPBusinessListBase<InvoicedProductEntityList, InvoicedProductEntity>
	{
		/// <summary>
		/// Creates a new item in the list.
		/// </summary>
		/// <returns></returns>
		public InvoicedProductEntity NewItem()
		{
			// NewChild builds the item and Add attaches it to this list at once, so the caller
			// gets back an entry that is already counted and only needs its fields filled in.
			InvoicedProductEntity item = InvoicedProductEntity.NewChild();
			this.Add(item);
			return item;
		}

        /// <summary>
        /// The data portal builds the list through this parameterless constructor and then calls
        /// the matching Child_Fetch, so it has to stay public and free of work.
        /// </summary>
        public InvoicedProductEntityList()
        {
        }
    #region Factory Methods
        /// <summary>
        /// Gives an empty list without touching the database, for example when a new invoice has no
        /// products yet.
        /// </summary>
        internal static InvoicedProductEntityList NewList()
        {
            return new InvoicedProductEntityList();
        }

        /// <summary>
        /// The reader must already sit on the result set for this list; Child_Fetch(reader) keeps
        /// calling Read until it returns false, and leaves disposal to the caller who opened it.
        /// </summary>
        internal static InvoicedProductEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoicedProductEntityList>(reader);
        }

        /// <summary>
        /// Wrapping the invoice in a SingleCriteria makes the portal choose the SingleCriteria
        /// overload of Child_Fetch, which takes every procedure parameter from the invoice's own
        /// properties and the user id from the global context.
        /// </summary>
        public static InvoicedProductEntityList GetList(Albezo.BusinessServices.Invoice.InvoiceEntity invoice)
        {
            return DataPortal.FetchChild<InvoicedProductEntityList>(new Csla.SingleCriteria<InvoicedProductEntityList, Albezo.BusinessServices.Invoice.InvoiceEntity>(invoice));
        }

        /// <summary>
        /// Runs the same procedure as the invoice overload, but takes each value from the
        /// arguments, including the logged-in user, so no InvoiceEntity or global context entry is
        /// needed.
        /// </summary>
        public static InvoicedProductEntityList GetList(Guid gInvoiceId, SmartDate dtInvoiceDate, String sBillingCurrency, Guid gEngagementId, Guid gBillingOfficeId, String sInvoiceStatus, bool bSplit, decimal dBillingPercent, bool bTaxOnItemDate, bool bTaxExempt,
            Guid gLoggedInUserId)
        {
            return DataPortal.FetchChild<InvoicedProductEntityList>(new CriteriaGetInvoicedProductList(gInvoiceId, dtInvoiceDate, sBillingCurrency, gEngagementId, gBillingOfficeId, sInvoiceStatus, bSplit, dBillingPercent, bTaxOnItemDate, bTaxExempt, gLoggedInUserId));
        }

        /// <summary>
        /// The nullable start and end dates are cast to SmartDate here, because the fetch passes
        /// them on through DBValue, which lets an empty SmartDate reach the procedure as a database
        /// null.
        /// </summary>
        public static InvoicedProductEntityList GetProductAvailableForInvoice(String sRequestIdsXML, SmartDate dInvoiceDate, String sBillingCurrency, Guid gEngagementId, Guid gBillingOfficeId, bool bSplit, decimal dBillingPercent, bool bTaxOnItemDate, bool bLoadEngagementProduct,
             DateTime? dStartDate, DateTime? dEndDate, Guid gLoggedInUserId)
        {
            return DataPortal.FetchChild<InvoicedProductEntityList>(new CriteriaGetAvailableProductForInvoice(sRequestIdsXML, dInvoiceDate, sBillingCurrency, gEngagementId, gBillingOfficeId, bSplit, dBillingPercent, bTaxOnItemDate, bLoadEngagementProduct,
                (SmartDate)dStartDate, (SmartDate)dEndDate, gLoggedInUserId));
        }

        /// <summary>
        /// Linear scan in list order that returns the first child whose InvoicedProductId equals
        /// the argument, or null when none does; with three children and a match on the second, the
        /// third is never checked.
        /// </summary>
        public InvoicedProductEntity FindItem(Guid invoicedProductId)
        {
            foreach (InvoicedProductEntity invoicedProductEntity in this)
            {
                if (invoicedProductEntity.InvoicedProductId.Equals(invoicedProductId))
                    return invoicedProductEntity;
            }
            return null;
        }
        /// <summary>
        /// Same scan, keyed on EngagementProductId; if several children share that id, only the
        /// first in list order is returned, and an empty list gives null.
        /// </summary>
        public InvoicedProductEntity FindItemByEngagementProductId(Guid engagementProductId)
        {
            foreach (InvoicedProductEntity invoicedProductEntity in this)
            {
                if (invoicedProductEntity.EngagementProductId.Equals(engagementProductId))
                    return invoicedProductEntity;
            }
            return null;
        }
        #endregion 
        #region Criteria Methods
  
        /// <summary>
        /// Parameter bag for daInvoicedProduct_GetAvailableForInvoice; it is Serializable so it can
        /// cross the data portal, and its accessors are internal so only this assembly reads or
        /// sets the values.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAvailableProductForInvoice : CPCriteriaBase<CriteriaGetAvailableProductForInvoice>
        {
            /// <summary>
            /// RegisterProperty ties the PropertyInfo to the property through the lambda once per
            /// type; the getter and setter below go through ReadProperty and LoadProperty, so
            /// values live in the CSLA field manager rather than in plain fields.
            /// </summary>
            public static readonly PropertyInfo<String> RequestIdsXMLProperty = RegisterProperty<String>(c => c.RequestIdsXML);
            internal String RequestIdsXML
            {
                get { return ReadProperty<String>(RequestIdsXMLProperty); }
                set { LoadProperty<String>(RequestIdsXMLProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<String> BillingCurrencyProperty = RegisterProperty<String>(c => c.BillingCurrency);
            internal String BillingCurrency
            {
                get { return ReadProperty<String>(BillingCurrencyProperty); }
                set { LoadProperty<String>(BillingCurrencyProperty, value); }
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

            public static readonly PropertyInfo<bool> SplitProperty = RegisterProperty<bool>(c => c.Split);
            internal bool Split
            {
                get { return ReadProperty<bool>(SplitProperty); }
                set { LoadProperty<bool>(SplitProperty, value); }
            }

            public static readonly PropertyInfo<decimal> BillingPercentProperty = RegisterProperty<decimal>(c => c.BillingPercent);
            internal decimal BillingPercent
            {
                get { return ReadProperty<decimal>(BillingPercentProperty); }
                set { LoadProperty<decimal>(BillingPercentProperty, value); }
            }
            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> LoadEngagementProductProperty = RegisterProperty<bool>(c => c.LoadEngagementProduct);
            internal bool LoadEngagementProduct
            {
                get { return ReadProperty<bool>(LoadEngagementProductProperty); }
                set { LoadProperty<bool>(LoadEngagementProductProperty, value); }
            }

            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty<Guid>(LoggedInUserIdProperty, value); }
            }

            /// <summary>
            /// StartDate and EndDate are SmartDate so an empty date can stand for no bound and be
            /// sent as DBValue.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            internal SmartDate StartDate
            {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty<SmartDate>(StartDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
            internal SmartDate EndDate
            {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty<SmartDate>(EndDateProperty, value); }
            }
            /// <summary>
            /// Internal parameterless constructor that leaves every property at its default, for
            /// creation through the portal or serialization.
            /// </summary>
            internal CriteriaGetAvailableProductForInvoice()
            { }

            /// <summary>
            /// Copies each argument into its registered property as given, with no checks; a null
            /// string or an empty Guid is passed on to the procedure as it is.
            /// </summary>
            public CriteriaGetAvailableProductForInvoice(String sRequestIdsXML, SmartDate dInvoiceDate, String sBillingCurrency, Guid gEngagementId, Guid gBillingOfficeId,
                bool bSplit, decimal dBillingPercent, bool bTaxOnItemDate, bool bLoadEngagementProduct, SmartDate dStartDate, SmartDate dEndDate, Guid gLoggedInUserId)
            {
                this.RequestIdsXML = sRequestIdsXML;
                this.InvoiceDate = dInvoiceDate;
                this.BillingCurrency = sBillingCurrency;
                this.EngagementId = gEngagementId;
                this.BillingOfficeId = gBillingOfficeId;
                this.Split = bSplit;
                this.BillingPercent = dBillingPercent;
                this.TaxOnItemDate = bTaxOnItemDate;
                this.LoadEngagementProduct = bLoadEngagementProduct;
                this.LoggedInUserId = gLoggedInUserId;
                this.StartDate = dStartDate;
                this.EndDate = dEndDate;
            }
        }
              

        /// <summary>
        /// Parameter bag for daInvoicedProductEdit_GetPK when the values come from separate
        /// arguments instead of an InvoiceEntity; it has the same fields as the invoice overload
        /// uses.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetInvoicedProductList : CPCriteriaBase<CriteriaGetInvoicedProductList>
        {

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> InvoiceDateProperty = RegisterProperty<SmartDate>(c => c.InvoiceDate);
            internal SmartDate InvoiceDate
            {
                get { return ReadProperty<SmartDate>(InvoiceDateProperty); }
                set { LoadProperty<SmartDate>(InvoiceDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> SplitProperty = RegisterProperty<bool>(c => c.Split);
            internal bool Split
            {
                get { return ReadProperty<bool>(SplitProperty); }
                set { LoadProperty<bool>(SplitProperty, value); }
            }
            public static readonly PropertyInfo<bool> TaxOnItemDateProperty = RegisterProperty<bool>(c => c.TaxOnItemDate);
            internal bool TaxOnItemDate
            {
                get { return ReadProperty<bool>(TaxOnItemDateProperty); }
                set { LoadProperty<bool>(TaxOnItemDateProperty, value); }
            }

            public static readonly PropertyInfo<Guid> InvoiceIdProperty = RegisterProperty<Guid>(c => c.InvoiceId);
            internal Guid InvoiceId
            {
                get { return ReadProperty<Guid>(InvoiceIdProperty); }
                set { LoadProperty<Guid>(InvoiceIdProperty, value); }
            }

            public static readonly PropertyInfo<String> InvoiceStatusProperty = RegisterProperty<String>(c => c.InvoiceStatus);
            internal String InvoiceStatus
            {
                get { return ReadProperty<String>(InvoiceStatusProperty); }
                set { LoadProperty<String>(InvoiceStatusProperty, value); }
            }

            public static readonly PropertyInfo<String> BillingCurrencyProperty = RegisterProperty<String>(c => c.BillingCurrency);
            internal String BillingCurrency
            {
                get { return ReadProperty<String>(BillingCurrencyProperty); }
                set { LoadProperty<String>(BillingCurrencyProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<decimal> BillingPercentProperty = RegisterProperty<decimal>(c => c.BillingPercent);
            internal decimal BillingPercent
            {
                get { return ReadProperty<decimal>(BillingPercentProperty); }
                set { LoadProperty<decimal>(BillingPercentProperty, value); }
            }

            internal static PropertyInfo<bool> TaxExemptProperty = RegisterProperty<bool>(c => c.TaxExempt);
            internal bool TaxExempt
            {
                get { return ReadProperty(TaxExemptProperty); }
                set { LoadProperty(TaxExemptProperty, value); }
            }
            public static readonly PropertyInfo<Guid> LoggedInUserIdProperty = RegisterProperty<Guid>(c => c.LoggedInUserId);
            internal Guid LoggedInUserId
            {
                get { return ReadProperty<Guid>(LoggedInUserIdProperty); }
                set { LoadProperty<Guid>(LoggedInUserIdProperty, value); }
            }


            public CriteriaGetInvoicedProductList()
            {/* Required by MOBJ. */}

            /// <summary>
            /// Stores each argument in its matching property;
            /// SetProductsParameters(CriteriaGetInvoicedProductList, ...) later reads them back by
            /// name, so the field names here and the parameter order there are what reach the
            /// procedure.
            /// </summary>
            public CriteriaGetInvoicedProductList(Guid gInvoiceId, SmartDate dtInvoiceDate, String sBillingCurrency, Guid gEngagementId, Guid gBillingOfficeId, String sInvoiceStatus,
                bool bSplit, decimal dBillingPercent, bool bTaxOnItemDate, bool bTaxExempt, Guid gLoggedInUserId)
            {
                this.InvoiceId = gInvoiceId;
                this.InvoiceDate = dtInvoiceDate;
                this.BillingCurrency = sBillingCurrency;
                this.EngagementId = gEngagementId;
                this.BillingOfficeId = gBillingOfficeId;
                this.InvoiceStatus = sInvoiceStatus;
                this.Split = bSplit;
                this.BillingPercent = dBillingPercent;
                this.TaxOnItemDate = bTaxOnItemDate;
                this.TaxExempt = bTaxExempt;
                this.LoggedInUserId = gLoggedInUserId;
            }
        }
        #endregion
        #region Data Access

        /// <summary>
        /// Builds the daInvoicedProductEdit_GetPK command from the invoice: lookup-style fields
        /// such as currency, engagement, billing office and status are sent by their Id, while the
        /// split, percent and tax flags are sent directly.
        /// </summary>
        private static DbCommand SetProductsParameters(Csla.SingleCriteria<InvoicedProductEntityList, Albezo.BusinessServices.Invoice.InvoiceEntity> criteria, SqlDatabase db)
        {
            DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedProductEdit_GetPK");
            db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.Value.InvoiceID);
            db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.Value.InvoiceDate);
            db.AddInParameter(cmd, "@BillingCurrency", DbType.String, criteria.Value.InvoiceCurrency.Id);
            db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.Value.EngagementID.Id);
            db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.Value.BillingOfficeID.Id);
            db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.Value.Status.Id);
            db.AddInParameter(cmd, "@bSplit", DbType.Boolean, criteria.Value.SplitBilling);
            db.AddInParameter(cmd, "@BillingPercent", DbType.Decimal, criteria.Value.SplitBillingPercent);
            db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.Value.TaxOnRecordDate);
            db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.Value.TaxExempt);
            // The user id comes from Csla.ApplicationContext.GlobalContext["LoggedInUser"], read
            // as a string and parsed as a Guid; if that entry is absent or not in Guid form, the
            // call throws before the procedure runs.
            db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            return cmd;
        }

        /// <summary>
        /// Fills the same procedure with the same parameter names as the invoice overload, but from
        /// the criteria object; when the procedure's parameters change, both builders have to
        /// change together.
        /// </summary>
        private static DbCommand SetProductsParameters(CriteriaGetInvoicedProductList criteria, SqlDatabase db)
        {
            DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedProductEdit_GetPK");
            db.AddInParameter(cmd, "@InvoiceId", DbType.Guid, criteria.InvoiceId);
            db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
            db.AddInParameter(cmd, "@BillingCurrency", DbType.String, criteria.BillingCurrency);
            db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
            db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
            db.AddInParameter(cmd, "@InvoiceStatus", DbType.String, criteria.InvoiceStatus);
            db.AddInParameter(cmd, "@bSplit", DbType.Boolean, criteria.Split);
            db.AddInParameter(cmd, "@BillingPercent", DbType.Decimal, criteria.BillingPercent);
            db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
            db.AddInParameter(cmd, "@TaxExempt", DbType.Boolean, criteria.TaxExempt);
            db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);
            return cmd;
        }

        #region Criteria Methods

        /// <summary>
        /// Used when a parent already has a reader open: every remaining row becomes one child, and
        /// the reader is neither opened nor disposed here.
        /// </summary>
        protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
        {
            // With events off, adding n rows raises no ListChanged per row; turning them back on
            // afterwards restores normal notification for later edits.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                this.Add(InvoicedProductEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Creates the database, builds the command from the invoice, and reads every row into a
        /// child; the using block disposes the reader wrapper when the loop ends or an exception
        /// leaves it.
        /// </summary>
        protected void Child_Fetch(Csla.SingleCriteria<InvoicedProductEntityList, Albezo.BusinessServices.Invoice.InvoiceEntity> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            DbCommand cmd = SetProductsParameters(criteria, db);
            using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                this.RaiseListChangedEvents = false;
                while (dataReader.Read())
                {
                    this.Add(InvoicedProductEntity.GetItem(dataReader));
                }
                this.RaiseListChangedEvents = true;
            }
        }
        /// <summary>
        /// Same load pattern as the invoice overload, but the parameters come from
        /// CriteriaGetInvoicedProductList, so it serves callers that only hold the separate values.
        /// </summary>
        protected void Child_Fetch(CriteriaGetInvoicedProductList criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            DbCommand cmd = SetProductsParameters(criteria, db);
            using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                this.RaiseListChangedEvents = false;
                while (dataReader.Read())
                {
                    this.Add(InvoicedProductEntity.GetItem(dataReader));
                }
                this.RaiseListChangedEvents = true;
            }
        }

        /// <summary>
        /// Lists products that can still be put on an invoice through
        /// daInvoicedProduct_GetAvailableForInvoice; here the command itself sits in a using block
        /// as well as the reader.
        /// </summary>
        protected void Child_Fetch(CriteriaGetAvailableProductForInvoice criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daInvoicedProduct_GetAvailableForInvoice"))
            {
                // RequestIdsXML is passed through as a single string parameter, and the procedure
                // receives it unchanged.
                db.AddInParameter(cmd, "@RequestIdsXML", DbType.String, criteria.RequestIdsXML);
                db.AddInParameter(cmd, "@InvoiceDate", DbType.DateTime, criteria.InvoiceDate);
                db.AddInParameter(cmd, "@BillingCurrency", DbType.String, criteria.BillingCurrency);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(cmd, "@bSplit", DbType.Boolean, criteria.Split);
                db.AddInParameter(cmd, "@BillingPercent", DbType.Decimal, criteria.BillingPercent);
                db.AddInParameter(cmd, "@TaxOnItemDate", DbType.Boolean, criteria.TaxOnItemDate);
                // LoadEngagementProduct and the start and end dates exist only in this procedure's
                // parameter set; the GetPK procedure takes InvoiceStatus and TaxExempt instead.
                db.AddInParameter(cmd, "@LoadEngagementProduct", DbType.Boolean, criteria.LoadEngagementProduct);
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, criteria.LoggedInUserId);
                // DBValue, not the SmartDate itself, is passed for both bounds, so an empty date
                // goes to the procedure as a database null rather than a minimum or maximum date.
                db.AddInParameter(cmd, "@StartDate", DbType.DateTime, criteria.StartDate.DBValue);
                db.AddInParameter(cmd, "@EndDate", DbType.DateTime, criteria.EndDate.DBValue);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    this.RaiseListChangedEvents = false;
                    while (dataReader.Read())
                    {
                        this.Add(InvoicedProductEntity.GetItem(dataReader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// Calls ForceDirty on every child in list order; on an empty list the loop does nothing.
        /// </summary>
        internal void MakeAllChildrenDirty()
        {
            foreach (InvoicedProductEntity child in this)
            {
                child.ForceDirty();
            }
        }
        #endregion
        #endregion
    }
}

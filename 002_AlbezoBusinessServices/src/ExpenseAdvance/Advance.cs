using System;
using Csla;
using Albezo.CommonServices.BO;
using System.Collections.Generic;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.CPCache;
using System.Data;
using System.Text;
using System.Data.Common;
using Csla.Core;
using Csla.Rules;
using System.ComponentModel.DataAnnotations;
using Globalization = Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.ExpenseAdvance
{

    #region Expense Advance Entity

    /// <summary>
    /// Represents a Expense Advance, used for the UI and consuming the WebAPI in landscape.
    /// </summary>
    [Serializable()]
    public class ExpenseAdvanceEntity : CPBusinessBase<ExpenseAdvanceEntity>
    {
        #region Properties and Fields

        /// <summary>
        /// The PropertyInfo for AdvanceId property
        /// </summary>
        public static readonly PropertyInfo<System.Guid> AdvanceIdProperty
            = RegisterProperty<System.Guid>(p => p.AdvanceId);

        /// <summary>
        /// Property information for ResourceId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> ResourceIdProperty
            = RegisterProperty<IdentityField<System.Guid>>(p => p.ResourceId);

        /// <summary>
        /// Property information for AdvanceDate
        /// </summary>
        public static readonly PropertyInfo<SmartDate> AdvanceDateProperty
            = RegisterProperty<SmartDate>(p => p.AdvanceDate);

        /// <summary>
        /// Property information for AdvanceEnteredBy
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> AdvanceEnteredByProperty
            = RegisterProperty<IdentityField<System.Guid>>(p => p.AdvanceEnteredBy);

        /// <summary>
        /// Property information for Currency
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.String>> CurrencyProperty
            = RegisterProperty<IdentityField<System.String>>(p => p.Currency);

        /// <summary>
        /// Property information for Comments
        /// </summary>
        public static readonly PropertyInfo<System.String> CommentsProperty
            = RegisterProperty<System.String>(c => c.Comments);

        /// <summary>
        /// Property information for Amount
        /// </summary>
        public static readonly PropertyInfo<System.Decimal> AmountProperty
            = RegisterProperty<System.Decimal>(p => p.Amount);

        /// <summary>
        /// Property information for Deleted
        /// </summary>
        public static readonly PropertyInfo<System.Boolean> DeletedProperty
            = RegisterProperty<System.Boolean>(p => p.Deleted);

        /// <summary>
        /// The PropertyInfo for the DeletedBy property
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> DeletedByProperty
            = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(p => p.DeletedBy);

        /// <summary>
        /// Property information for AdvanceBalance
        /// </summary>
        public static readonly PropertyInfo<System.Decimal> AdvanceBalanceProperty
            = RegisterProperty<System.Decimal>(p => p.AdvanceBalance);

        /// <summary>
        /// Property information for ExchangeRate
        /// </summary>
        public static readonly PropertyInfo<System.Decimal> ExchangeRateProperty
            = RegisterProperty<System.Decimal>(p => p.ExchangeRate);

        /// <summary>
        /// ExpenseAdvanceEntity ID
        /// </summary>
        public Guid AdvanceId
        {
            get { return GetProperty(AdvanceIdProperty); }
            set { SetProperty(AdvanceIdProperty, value); }
        }

        /// <summary>
        /// This property is used to tell the Web API the ID of the resource
        /// </summary>
        public IdentityField<System.Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        /// <summary>
        /// This property is used to identify the Advance Date
        /// </summary>
        public SmartDate AdvanceDate
        {
            get { return GetProperty(AdvanceDateProperty); }
            set { SetProperty(AdvanceDateProperty, value); }
        }

        /// <summary>
        /// This property is used to tell the Web API the ID of the user who performed the Advance
        /// </summary>
        public IdentityField<System.Guid> AdvanceEnteredBy
        {
            get { return GetProperty(AdvanceEnteredByProperty); }
            set { SetProperty(AdvanceEnteredByProperty, value); }
        }

        /// <summary>
        /// This property is used to identfy the currency code in ExpenseAdvanceEntity.
        /// </summary>
        public IdentityField<System.String> Currency
        {
            get { return GetProperty(CurrencyProperty); }
            set { SetProperty(CurrencyProperty, value); }
        }

        /// <summary>
        /// This property is used to identfy the comments in ExpenseAdvanceEntity.
        /// </summary>
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }
        
        /// <summary>
        /// This property is used to identfy the amount in ExpenseAdvanceEntity.
        /// </summary>
        public decimal Amount
        {
            get { return GetProperty(AmountProperty); }
            set { SetProperty(AmountProperty, value); }
        }

        /// <summary>
        /// This property is used to show if the record is deleted or not
        /// </summary>
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        /// <summary>
        /// This property is used to tell the Web API the ID of the user who deleted the Advance
        /// </summary>
        public IdentityField<Guid?> DeletedBy
        {
            get { return GetProperty(DeletedByProperty); }
            set { SetProperty(DeletedByProperty, value); }
        }

        /// <summary>
        /// This property is used to Advance Balance
        /// </summary>
        public decimal AdvanceBalance
        {
            get { return GetProperty(AdvanceBalanceProperty); }
            set { SetProperty(AdvanceBalanceProperty, value); }
        }

        /// <summary>
        /// This property is used to identfy the exchange rate in ExpenseAdvanceEntity.
        /// </summary>
        public decimal ExchangeRate
        {
            get { return GetProperty(ExchangeRateProperty); }
            set { SetProperty(ExchangeRateProperty, value); }
        }

        #endregion

        #region Constructors and Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="ExpenseAdvanceEntity" /> class.
        /// </summary>
        public ExpenseAdvanceEntity()
        {
            // IEditableObject is switched off, so grid bindings do not start or cancel edits on
            // this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Loads an Expense Advance from the given reader.
        /// </summary>
        /// <param name="reader">The reader positioned on the record.</param>
        /// <returns>The Expense Advance</returns>
        internal static ExpenseAdvanceEntity GetItem(CPSafeDataReader reader)
        {
            // The reader must already be positioned on a row. This call does not advance it.
            return DataPortal.FetchChild<ExpenseAdvanceEntity>(reader);
        }

        #endregion

        #region Business Rules
        
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            /* 
             * Get the server scope page content for the following field
             * 64544 = Resource
             * 64545 = Amount
             * 79678 = Comments
             * 62621 = Date
             * 98681 = Advance Balance
             * 71576 = AdvanceDateCannotBeBlank
             * Please find:  62311 = Cannot convert currency
             */
            var ids = new MobileList<string>();
            ids.Add("64544");
            ids.Add("64545");
            ids.Add("79678");
            ids.Add("62621");
            ids.Add("98681");
            ids.Add("71576");

            // All the captions needed for the rules are fetched in one call. The ids added above
            // are the keys that AddRules later reads from the result.
            var result = BusinessRulesLoaderCommand.Execute(ids, "");

            AddRules(result.PageContent);
        }

        private void AddRules(Globalization.PageContentNameValueList pc)
        {
            // If no page content comes back, no rules are added and every advance validates as
            // correct.
            if (pc != null)
            {
                //Required
                BusinessRules.AddRule(new GuidRequiredRule(ResourceIdProperty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description, "64544"));

                //Required
                BusinessRules.AddRule(new StringRequiredRule(CurrencyProperty, pc.GetPageContentValue("64545")));

                //AmountValidation
                BusinessRules.AddRule(new ValidateDecimalValueRule(AmountProperty, "64545", decimal.Zero, 9999999999999.99m, -9));

                //Comments cannot exceed 1000 characters
                BusinessRules.AddRule(new StringMaxLengthRule(CommentsProperty, pc.GetPageContentValue("79678"),1000));

                //Date validation
                BusinessRules.AddRule(new ValidateDateRule(AdvanceDateProperty, pc.GetPageContentValue("71576")));

                //Exchange Rate validation for specifc currency code
                BusinessRules.AddRule(new ValidateExchangeRateRule(CurrencyProperty, ""));
            }
        }

        /// <summary>
        /// This class is used to validate the Date
        /// </summary>
        private class ValidateDateRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "62621";

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateDateRule" /> class.
            /// This is using the default page content (62621), which is {0} or {1} is not a valid Date.
            /// </summary>
            /// <param name="primaryProperty">The primary property, or the property targeted by this rule.</param>
            /// <param name="fieldCaption">The field caption, which is substituted into the placeholders in the message.</param>
            public ValidateDateRule(IPropertyInfo primaryProperty, string fieldCaption)
                 : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateDateRule" /> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property, or the property targeted by this rule. The benefit over SpecifyNumericRangeRule is that the error messages will target this property.</param>
            /// <param name="pageContentId">The pageContentId, which can be used to get the page content from the message that you wish to see with with the properties.</param>
            /// <param name="fieldCaption">The field caption, which is substituted into the placeholders in the message.</param>
            /// <param name="apiErrorCode">The API error code that will come back to the UI after API validation.</param>
            public ValidateDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }


            protected override void Execute(IRuleContext context)
            {
                // The stored value is turned into text and parsed again, so a SmartDate that reads
                // as empty counts as invalid. Parsing follows the current culture.
                var dateString = context.InputPropertyValues[PrimaryProperty].ToString();
                var validDate = false;
                if (!String.IsNullOrEmpty(dateString))
                    validDate = DateTime.TryParse(dateString, out DateTime resultDate);

                if (!validDate)
                {
                    // The message is loaded by id each time the rule fails, not taken from the
                    // page content fetched when the rules were added.
                    string message = Globalization.PageContentNameValueList.GetStrings(new[] { this.PageContentId }).GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(this.PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// This class is used to validaite against Advance Balance
        /// </summary>
        private class ValidateAdvanceBalanceMaxValueRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "98681";

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateAdvanceBalanceMaxValueRule" /> class.
            /// This is using the default page content (98681).
            /// </summary>
            /// <param name="primaryProperty">The primary property, or the property targeted by this rule.</param>
            /// <param name="fieldCaption">The field caption, which is substituted into the placeholders in the message.</param>
            public ValidateAdvanceBalanceMaxValueRule(IPropertyInfo primaryProperty, string fieldCaption)
                 : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateAdvanceBalanceMaxValueRule" /> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property, or the property targeted by this rule. The benefit over SpecifyNumericRangeRule is that the error messages will target this property.</param>
            /// <param name="pageContentId">The pageContentId, which can be used to get the page content from the message that you wish to see with with the properties.</param>
            /// <param name="fieldCaption">The field caption, which is substituted into the placeholders in the message.</param>
            /// <param name="apiErrorCode">The API error code that will come back to the UI after API validation.</param>
            public ValidateAdvanceBalanceMaxValueRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }


            protected override void Execute(IRuleContext context)
            {
                // This reads AdvanceBalance from the target object, not from the rule's input
                // values.
                decimal advancebalance = ((ExpenseAdvanceEntity)context.Target).AdvanceBalance;
                bool advancebalanceamtvalid = true;

                if (advancebalance > MAXADVANCEBALANCE)
                    advancebalanceamtvalid = false;

                if (!advancebalanceamtvalid)
                {
                    string message = Globalization.PageContentNameValueList.GetStrings(new[] { this.PageContentId }).GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(this.PrimaryProperty, message);
                }
            }

            /// <summary>
            /// This is the upper limit for AdvanceBalance. Values equal to it pass, and only larger
            /// ones fail.
            /// </summary>
            private const decimal MAXADVANCEBALANCE = 922000000000000.9999m;
        }

        /// <summary>
        /// This class is used to validate if Exchange Rate Code is existing or not.
        /// </summary>
        private class ValidateExchangeRateRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "62311";

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateExchangeRateRule" /> class.
            /// This is using the default page content (62311), which is Cannot convert {0} to US Dollars.
            /// </summary>
            /// <param name="primaryProperty">The primary property, or the property targeted by this rule.</param>
            /// <param name="fieldCaption">The field caption, which is substituted into the placeholders in the message.</param>
            public ValidateExchangeRateRule(IPropertyInfo primaryProperty, string fieldCaption)
                 : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateExchangeRateRule" /> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property, or the property targeted by this rule. The benefit over SpecifyNumericRangeRule is that the error messages will target this property.</param>
            /// <param name="pageContentId">The pageContentId, which can be used to get the page content from the message that you wish to see with with the properties.</param>
            /// <param name="fieldCaption">The field caption, which is substituted into the placeholders in the message.</param>
            /// <param name="apiErrorCode">The API error code that will come back to the UI after API validation.</param>
            public ValidateExchangeRateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }


            protected override void Execute(IRuleContext context)
            {
                var target = (ExpenseAdvanceEntity)context.Target;
                string baseCurrency;
                var thisCurrency = context.InputPropertyValues[this.PrimaryProperty].ToString();
                // Any AdvanceDate or ResourceId change can alter the outcome, but the rule lists
                // only Currency as its input. The casts need ResourceId.DBValue to hold a Guid and
                // AdvanceDate to convert to DateTime before this runs.
                baseCurrency = ResourceInformation.GetResourceInformation((Guid)target.ResourceId.DBValue, null).BaseCurrency;

                // The rate is looked up per resource and per advance date, so the same currency
                // can pass on one date and fail on another.
                var exchangeRateAmount = (CheckCommand.GetExchangeRate((Guid)target.ResourceId.DBValue, thisCurrency, baseCurrency, (DateTime)target.AdvanceDate)).ReturnAmount;

                bool validExchangeRate = true;

                // A returned rate of exactly zero means no conversion was found from the advance
                // currency to the resource's base currency for that date. Every nonzero value,
                // including a negative one, passes.
                if (exchangeRateAmount == decimal.Zero)
                {
                    validExchangeRate = false;
                }
                if (!validExchangeRate)
                {
                    string message = Globalization.PageContentNameValueList.GetStrings(new[] { this.PageContentId }).GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(this.PrimaryProperty, message);
                }
            }
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Initializes the child lists.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Creates a new Expense Advance.
        /// </summary>
        /// <param name="criteria">The parent criteria.</param>
        protected void Child_Create(SingleCriteria<ExpenseAdvanceEntity, object> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // New advances are validated straight away, so required-field errors show before the
            // user types anything.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the Expense Advance from the given reader.
        /// </summary>
        /// <param name="reader">The reader positioned on the record.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
        }

        /// <summary>
        /// Loads the properties from the given reader.
        /// </summary>
        /// <param name="reader">The reader positioned on the record.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(AdvanceIdProperty, reader.GetGuid("AdvanceId"));
            // The column names used here must match the aliases in the list query. The reader
            // reads these names, not the table columns.
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName", "ResourceAlternateName"));
            LoadProperty(AdvanceDateProperty, reader.GetSmartDate("AdvanceDate"));
            LoadProperty(AdvanceEnteredByProperty, reader.GetIdentityField("AdvanceEnteredBy", "AdvanceEnteredByName", "AdvanceEnteredByAltName"));
            // The currency loads as a code paired with its description. Its DBValue is the code
            // sent as @Currency on insert.
            LoadProperty(CurrencyProperty, reader.GetCodeField("currencycode", "currencydescription"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(AmountProperty, reader.GetDecimal("Amount"));
            LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
        }

        /// <summary>
        /// Inserts the Expense Advance into the database.
        /// </summary>
        protected void Child_Insert()
        {
            // The entering user always comes from the logged-in user in the global context, not
            // from the entity. That value must be a Guid string, or the Guid constructor throws
            // before any database work starts.
            LoadProperty(AdvanceEnteredByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            var db = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                // Insert and cache invalidation share one flow. If the command throws, the
                // transaction is rolled back and the exception rethrown, so callers see the
                // original failure.
                DbTransaction tr = cn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daExpenseAdvance_Insert"))
                    {
                        cmd.Connection = tr.Connection;
                        cmd.Transaction = tr;
                        IdentityField<Guid> resourceId = ReadProperty(ResourceIdProperty);
                        db.AddInParameter(cmd, "@AdvanceId", DbType.Guid, ReadProperty(AdvanceIdProperty));
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId.DBValue);
                        db.AddInParameter(cmd, "@AdvanceDate", DbType.DateTime, ReadProperty(AdvanceDateProperty).DBValue);
                        db.AddInParameter(cmd, "@AdvanceEnteredBy", DbType.Guid, ReadProperty(AdvanceEnteredByProperty).DBValue);
                        db.AddInParameter(cmd, "@Currency", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                        // Only these seven values go to the stored procedure. The amount is stored
                        // as entered, in the advance's own currency.
                        db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        db.AddInParameter(cmd, "@Amount", DbType.Decimal, ReadProperty(AmountProperty));
                        cmd.ExecuteNonQuery();
                    }
                    tr.Commit();
                    // The cached resource information for this resource is dropped only after the
                    // commit succeeds. On failure it stays, because nothing was written.
                    MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, ResourceId.Id), CacheRegion.ResInfo, true);
                }
                catch (Exception)
                {
                    tr.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// Updates the comments of the Expense Advance in the database.
        /// </summary>
        protected void Child_Update()
        {
            // After an advance is created, its comments are the only thing written back. Changes
            // to any other property on an existing advance never reach the database from here.
            var db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(512);
            query.Append("UPDATE  dbo.Advance ");
            query.Append("SET     Comments = @Comments ");
            query.Append("WHERE   AdvanceId = @AdvanceId ");
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                DbTransaction tr = cn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
                    {
                        cmd.Connection = tr.Connection;
                        cmd.Transaction = tr;
                        // The row is matched by AdvanceId alone. If no row matches, the update
                        // affects nothing and raises no error.
                        db.AddInParameter(cmd, "@AdvanceId", DbType.Guid, ReadProperty(AdvanceIdProperty));
                        db.AddInParameter(cmd, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        cmd.ExecuteNonQuery();
                    }
                    tr.Commit();
                }
                catch (Exception)
                {
                    tr.Rollback();
                    throw;
                }
                cn.Close();
            }
        }

        /// <summary>
        /// Deleting an Expense Advance does nothing.
        /// </summary>
        protected void Child_DeleteSelf()
        {
        }

        #endregion
    }

    #endregion

    #region Expense Advance Collection

    /// <summary>
    /// This class is a BusinessList object that corresponds to the ExpenseAdvanceEntity 
    /// </summary>
    [Serializable()]
    public class ExpenseAdvanceEntityList : CPBusinessListBase<ExpenseAdvanceEntityList, ExpenseAdvanceEntity>
    {
        #region List Methods
        public new ExpenseAdvanceEntity NewItem()
        {
            // Parent is passed as the criteria, but Child_Create does not use it.
            var item = DataPortal.CreateChild<ExpenseAdvanceEntity>(new SingleCriteria<ExpenseAdvanceEntity, object>(Parent));
            // The new item is added to the list right away, so a later list save inserts it.
            Add(item);
            return item;
        }

        internal static ExpenseAdvanceEntityList NewList()
        {
            return new ExpenseAdvanceEntityList();
        }

        /// <summary>
        /// Retrieves the list of Expense Advance
        /// </summary>
        /// <returns>The Expense Advance</returns>
        public static ExpenseAdvanceEntityList GetList()
        {
            return DataPortal.Fetch<ExpenseAdvanceEntityList>();
        }

        /// <summary>
        /// Searches the Expense Advance in the list by ExpenseAdvanceEntity id.
        /// </summary>
        /// <param name="expenseAdvanceId"></param>
        /// <returns></returns>
        public ExpenseAdvanceEntity FindItem(Guid expenseAdvanceId)
        {
            // This is a linear search. The first advance with a matching id is returned, and null
            // means there is no match.
            foreach (var item in this)
            {
                if (item.AdvanceId.Equals(expenseAdvanceId))
                { 
                    return item;
                }
            }
            return null;
        }

        #endregion
        #region Data Access

        /// <summary>
        /// Loads the data from the database.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            Database db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder(800);
            query.Append("SELECT   ad.advanceid advanceid ");
            query.Append("         ,r.resourceid resourceid ");
            query.Append("         ,r.name resourcename ");
            query.Append("         ,r.alternatename resourcealternatename ");
            query.Append("         ,ad.advancedate advancedate ");
            query.Append("         ,ad.currency currencycode ");
            query.Append("         ,cd.DESCRIPTION currencydescription ");
            query.Append("         ,ad.amount amount ");
            query.Append("         ,ad.comments comments ");
            query.Append("         ,ad.advanceenteredby advanceenteredby ");
            query.Append("         ,Isnull(r1.name,'') advanceenteredbyname ");
            query.Append("         ,Isnull(r1.alternatename,'') advanceenteredbyaltname ");
            // The exchange rate is worked out in SQL for every row, from the workgroup's default
            // billing office, the workgroup, the advance currency, the resource's base currency
            // and the advance date.
            query.Append("         ,dbo.F_findinvoiceexchangerate(w.defaultbillingofficeid,wm.globalworkgroupid, ");
            query.Append("                                        wm.workgroupid,ad.currency,r.basecurrency, ");
            query.Append("                                        ad.advancedate) AS exchangerate ");
            // NOLOCK reads can return uncommitted or inconsistent rows. The list is meant for
            // display and must not drive balance arithmetic.
            query.Append("FROM     advance ad WITH (NOLOCK) ");
            // Inner joins also drop advances whose resource is deleted or whose currency code has
            // no description row.
            query.Append("         INNER JOIN resources r WITH (NOLOCK) ");
            query.Append("           ON r.resourceid = ad.resourceid ");
            query.Append("              AND r.deleted = 0 ");
            query.Append("         INNER JOIN currencydescription cd WITH (NOLOCK) ");
            query.Append("           ON cd.code = ad.currency ");
            // Only workgroup memberships with historical = 0 are joined, and the join is inner. An
            // advance whose resource has no such membership is left out. A resource with several
            // current memberships produces one row per membership, so the same advance can appear
            // more than once.
            query.Append("         INNER JOIN workgroupmember wm WITH (NOLOCK) ");
            query.Append("           ON wm.resourceid = ad.resourceid ");
            query.Append("              AND wm.historical = 0 ");
            query.Append("         INNER JOIN workgroup w WITH (NOLOCK) ");
            query.Append("           ON w.workgroupid = wm.workgroupid ");
            // This is a left join, so advances whose entering user is missing or deleted are still
            // listed. The ISNULL calls below then give that user an empty name.
            query.Append("         LEFT JOIN resources r1 WITH (NOLOCK) ");
            query.Append("           ON r1.resourceid = ad.advanceenteredby ");
            query.Append("              AND r1.deleted = 0 ");
            query.Append("WHERE    ad.deleted = 0 ");
            query.Append("ORDER BY r.name");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // List-change notifications are switched off while rows are loaded, so binding
                    // sees no event for each row, and switched on again once the reader is
                    // exhausted.
                    RaiseListChangedEvents = false;
                    while (dr.Read())
                    {
                        // Each row becomes a child through the data portal, so items load as
                        // existing, unchanged children rather than new ones.
                        base.Add(ExpenseAdvanceEntity.GetItem(dr));
                    }

                    RaiseListChangedEvents = true;
                }
            }
        }

        /// <summary>
        /// The list's own save forwards to the child update path, which persists items through
        /// their Child_Insert and Child_Update methods.
        /// </summary>
        protected override void DataPortal_Update()
        {
            Child_Update();
        }

        #endregion
    }

    #endregion

}

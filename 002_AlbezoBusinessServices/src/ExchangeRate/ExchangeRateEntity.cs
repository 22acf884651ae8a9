/*
 * Holds the dated exchange rates for one base and target currency pair, and checks that the rates'
 * date ranges neither overlap nor leave gaps. Fetch runs a SQL query for the pair and hands the
 * reader to ExchangeRateItemEntityList. Create starts with an empty list instead. Update saves the
 * child list inside one database transaction. The nested rule is attached to ExchangeRatesProperty
 * and runs three checks in order; once one check adds an error, the later checks are skipped.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;
using System.Xml.Serialization;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla.Serialization.Mobile;
using System.Collections.Generic;
using Albezo.CommonServices;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.BusinessServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO.Rules;
using System.Reflection;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Rules;
using System.Runtime.CompilerServices;


namespace Albezo.BusinessServices.ExchangeRate
{
    /// <summary>
    /// ExchangeRateEntity (editable root object).
    /// </summary>
    [Serializable]
    public class ExchangeRateEntity : CPBusinessBase<ExchangeRateEntity>
    {
        #region Business Methods

        public static readonly PropertyInfo<string> BaseCurrencyProperty = RegisterProperty<string>(p => p.BaseCurrency);
        public string BaseCurrency
        {
            get
            {
                return GetProperty(BaseCurrencyProperty);
            }

            set
            {
                SetProperty(BaseCurrencyProperty, value);
            }
        }
        public static readonly PropertyInfo<string> ToCurrencyProperty = RegisterProperty<string>(p => p.ToCurrency);
        public string ToCurrency
        {
            get
            {
                    return GetProperty(ToCurrencyProperty);
            }

            set
            {
                SetProperty(ToCurrencyProperty, value);
            }
        }
        public static readonly PropertyInfo<int> TotalRecordsAffectedProperty = RegisterProperty<int>(p => p.TotalRecordsAffected);
        public int TotalRecordsAffected
        {
            get
            {
                return GetProperty(TotalRecordsAffectedProperty);
            }

            set
            {
                SetProperty(TotalRecordsAffectedProperty, value);
            }
        }


        /// <summary>
        /// The property is registered under the name ExchangeRatesList, and the collection rule is
        /// bound to it.
        /// </summary>
        public static readonly PropertyInfo<ExchangeRateItemEntityList> ExchangeRatesProperty = RegisterProperty<ExchangeRateItemEntityList>(p => p.ExchangeRatesList);
        public ExchangeRateItemEntityList ExchangeRatesList
        {
            get
            {
                return GetProperty(ExchangeRatesProperty);
            }
            set
            {
                SetProperty(ExchangeRatesProperty, value);
            }
        }

        /// <summary>
        /// Editing items inside the list does not go through SetProperty, so the rule would not
        /// re-run on its own; this lets code in the assembly trigger it explicitly.
        /// </summary>
        internal void CheckCollectionRules()
        {
            BusinessRules.CheckRules(ExchangeRatesProperty);
        }

        #endregion

        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            MobileList<string> plist = new MobileList<string>() { "99999" , "99998" };
            // Loads page content and metadata for the keys "99999" and "99998", with an empty
            // second argument, and passes them to AddRules.
            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(plist, "");
            AddRules(command.PageContent, command.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
    {
            // Binding the rule to ExchangeRatesProperty is what makes
            // CheckRules(ExchangeRatesProperty) in CheckCollectionRules run it.
            BusinessRules.AddRule(new CheckRulesforCollection(ExchangeRatesProperty));
        }

        #region Factory Methods
        public ExchangeRateEntity()
        {
            // This turns off CSLA's IEditableObject support, so data binding's
            // BeginEdit/CancelEdit calls do not snapshot or undo the object.
            DisableIEditableObject = true;
        }
        public static ExchangeRateEntity NewExchangeRateEntity(string sBaseCurrency, string stoCurrency)
        {
            // The new object carries the currency pair and an empty rate list.
            return DataPortal.Create<ExchangeRateEntity>(new CriteriaCurrency(sBaseCurrency, stoCurrency));
        }

        public static ExchangeRateEntity GetExhangeRates(string BaseCurrency, string toCurrency)
        {
            return DataPortal.Fetch<ExchangeRateEntity>(new CriteriaCurrency(BaseCurrency, toCurrency));
        }
        #endregion

        #region Data Access

        protected void InitializeLists()
        {

        }

        /// <summary>
        /// Loads a new object.
        /// </summary>
        protected void DataPortal_Create(CriteriaCurrency criteria)
        {
            // The list is created first, so the collection rule has a list to enumerate even
            // before any rates are added.
            InitializeReferenceTypeProperties();
            LoadProperty(BaseCurrencyProperty, criteria.bCurrency);
            LoadProperty(ToCurrencyProperty, criteria.tCurrency);
        }

        protected void InitializeReferenceTypeProperties()
        {
            LoadProperty(ExchangeRatesProperty, ExchangeRateItemEntityList.NewExchangeRateItemEntityList());
        }


        /// <summary>
        /// Loads an object from the data store.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaCurrency criteria)
        {
            Database db = CPUtilities.CreateDatabase();
            // OUTER APPLY takes at most one live PaymentInfo row that uses this rate. When none
            // exists, t.Deleted is NULL and AllowDelete is 1. For a rate used by one undeleted
            // payment, Deleted is 0, so AllowDelete is 0. NOLOCK reads without shared locks and
            // may see uncommitted rows. Rows come back sorted by StartDate, then EndDate.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, "SELECT er.Rate,er.StartDate,er.EndDate, er.ExchangeRateID, CAST(CASE WHEN  t.Deleted IS NULL THEN 1 ELSE 0 END AS BIT) AllowDelete FROM ExchangeRates  er WITH (NOLOCK) OUTER  APPLY  (SELECT TOP 1 pa.Deleted FROM  PaymentInfo pa WITH (NOLOCK) WHERE pa.PaymentExchangeRate= er.ExchangeRateID AND  pa.Deleted=0) t  WHERE er.Basecurr =@Basecurr and er.ToCurr=@ToCurr  ORDER BY er.StartDate, er.EndDate"))
            {
                db.AddInParameter(cmd, "@Basecurr", DbType.String, criteria.bCurrency);
                db.AddInParameter(cmd, "@ToCurr", DbType.String, criteria.tCurrency);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (dr != null)
                    {
                        // The item list builds one item per row from the reader.
                        LoadProperty(ExchangeRatesProperty, ExchangeRateItemEntityList.GetExchangeRateItemEntityList(dr));
                    }
                }
            }
           
        }

        protected override void DataPortal_Insert()
        {

        }

        /// <summary>
        /// Updates in the database all changes made to the object.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // The cast assumes a SQL Server database; any other provider's connection would throw
            // InvalidCastException here.
            using (var connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                System.Data.Common.DbTransaction transaction = connection.BeginTransaction();

                try
                {
                    // The transaction is passed as the parameter to each child's update, so every
                    // row change commits or rolls back together.
                    FieldManager.UpdateChildren(new object[] { transaction });
                    transaction.Commit();
                }
                catch (Exception)
                {
                    transaction.Rollback();
                    // A bare throw rethrows the original exception with its stack intact, after
                    // the rollback.
                    throw;
                }
                finally
                {
                    connection.Close();
                }
            }
        }

        protected override void DataPortal_DeleteSelf()
        {
        }

        protected void DataPortal_Delete(SingleCriteria<ExchangeRateEntity, Guid> criteria)
        {

        }

        #endregion

        #region Rules

        /// <summary>
        /// Validates the whole rate list as one value. Items marked with Status "D" are ignored,
        /// and each item is compared only with items that have a different ExchangeRateId.
        /// </summary>
        private class CheckRulesforCollection : CPBusinessRule
        {
            public CheckRulesforCollection(IPropertyInfo primaryProperty)
                : base(primaryProperty, string.Empty, string.Empty, -1)
            {
                // Declaring the list as an input property makes its value available to the rule
                // context.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {                
                string dateRangeOverlapErrorCode = "97464";
                var vRules = PageContentNameValueList.GetStrings(new string[] { dateRangeOverlapErrorCode });
                // The error text is looked up by code, so all three checks report the same
                // message.
                string dateRangeOverlapError = vRules.GetItemByKey(dateRangeOverlapErrorCode).Value;

                ExchangeRateEntity oli = (ExchangeRateEntity)(context.Target);
                var exchRateList = oli.ExchangeRatesList;
                var dateRangeOverlapTruthValue = true;
                
                // if it checks with its item in the list having the later start date or equal AND the earlier start date or equal
                if (exchRateList.Where(e1 => exchRateList.Any(e2 => (e2.ExchangeRateId.CompareTo(e1.ExchangeRateId) != 0) && e2.Status != "D" && !e2.StartDate.IsEmpty && !e2.EndDate.IsEmpty && e1.StartDate.Date >= e2.StartDate.Date && e1.StartDate.Date <= e2.EndDate.Date) && e1.Status != "D" && !e1.StartDate.IsEmpty).Count() > 0)
                {
                    // Reached when some live item with a start date starts inside another live
                    // item's full range. For example, A runs from day 1 to day 10 and B starts on
                    // day 5; since 5 lies between 1 and 10, this is an error. Both bounds are
                    // inclusive, so B starting on day 10 also fails.
                    context.AddErrorResult(PrimaryProperty, dateRangeOverlapError);
                    // Clearing the flag skips the remaining checks, so at most one error is added.
                    dateRangeOverlapTruthValue = false;
                }

                // check if the end date of each record must be earlier than the start date of the record following it.
                if (dateRangeOverlapTruthValue && exchRateList.Where(e1 => (exchRateList.Any(e2 => (e2.ExchangeRateId != e1.ExchangeRateId) && e2.Status != "D" && !e2.EndDate.IsEmpty && e2.EndDate.Date < e1.StartDate.Date) && e1.Status != "D" && !e1.StartDate.IsEmpty && exchRateList.Where(e3 => (e3.ExchangeRateId != e1.ExchangeRateId) && e3.Status != "D" && !e3.EndDate.IsEmpty && e3.EndDate.Date == e1.StartDate.Date.AddDays(-1)).Count() == 0)).Count() > 0)
                {
                    // Reached when the first check passed and some live item starts after another
                    // item's end, yet no other item ends exactly on the day before it starts. For
                    // example, A ends on day 10 and B starts on day 15: 10 is before 15 and no
                    // item ends on day 14, so this is a gap. If B started on day 11 instead, A
                    // ending on day 10 equals 11 minus 1 and the check passes.
                    context.AddErrorResult(PrimaryProperty, dateRangeOverlapError);
                    dateRangeOverlapTruthValue = false;
                }


                // if it checks with its item in the list having the earlier start date or equal AND the later start date or equal

                if (dateRangeOverlapTruthValue && exchRateList.Where(e1 => exchRateList.Any(e2 => (e2.ExchangeRateId.CompareTo(e1.ExchangeRateId) != 0) && e2.Status != "D" && !e2.StartDate.IsEmpty && !e2.EndDate.IsEmpty && e1.EndDate.Date >= e2.StartDate.Date && e1.EndDate.Date <= e2.EndDate.Date) && e1.Status != "D" && !e1.EndDate.IsEmpty).Count() > 0)
                {
                    // Reached when some live item's end date lies inside another live item's full
                    // range. This also catches an item that has an end date but no start date,
                    // which the first check cannot test.
                    context.AddErrorResult(PrimaryProperty, dateRangeOverlapError);
                    dateRangeOverlapTruthValue = false;
                }
            }
        }
        #endregion

        #region Criteria

        /// <summary>
        /// The criteria carries both currency codes through the data portal, so it must be
        /// serializable.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCurrency : CPCriteriaBase<CriteriaCurrency>
        {
            public static readonly PropertyInfo<string> bCurrencyProperty =
                RegisterProperty<string>(c => c.bCurrency);

            /// <summary>
            /// LoadProperty stores the value without running rules or marking anything dirty.
            /// </summary>
            internal string bCurrency
            {
                get { return ReadProperty(bCurrencyProperty); }
                set { LoadProperty(bCurrencyProperty, value); }
            }
            public static readonly PropertyInfo<string> tCurrencyProperty =
                RegisterProperty<string>(c => c.tCurrency);

            internal string tCurrency
            {
                get { return ReadProperty(tCurrencyProperty); }
                set { LoadProperty(tCurrencyProperty, value); }
            }

            /// <summary>
            /// A parameterless constructor lets the data portal recreate the criteria when
            /// deserializing it.
            /// </summary>
            internal CriteriaCurrency()
            {

            }
            /// <summary>
            /// BaseCurrency and ToCurrency are stored as given, with no null or format check.
            /// </summary>
            internal CriteriaCurrency(string BaseCurrency, string ToCurrency)
            {
                this.tCurrency = ToCurrency;
                this.bCurrency = BaseCurrency;
            }

        }

        #endregion
    }


}

/*
 * Finds expense categories whose name contains a search string and returns them keyed by Guid,
 * each value holding name, burden rate and override flag. The factory wraps the search text and
 * row limit in a criteria object. The data portal hands that object to the matching
 * DataPortal_Fetch, which runs a parameterized query and adds one Result per row. Nothing is
 * cached, so every call reads the database.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data;
    using System.Linq;

    using Csla;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;

    [Serializable]
    public class BudgetExpenseCategoryNameValueList : CPNameValueListBase<Guid, BudgetExpenseCategoryNameValueList.Result>
    {
        #region Factory Methods

        /// <summary>
        /// The fetch puts searchString between % wildcards, so it matches anywhere in the name; a
        /// '|' before % or _ makes that character literal.
        /// </summary>
        public static BudgetExpenseCategoryNameValueList GetBudgetExpenseCategoryByInputLetter(string searchString, int maxRecords)
        {
            return DataPortal.Fetch<BudgetExpenseCategoryNameValueList>(new CriteriaGetBudgetExpenseCategoryByInputLetter(searchString, maxRecords));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Holds the search text and limit as registered CSLA properties, so they travel with the
        /// criteria through the data portal.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetBudgetExpenseCategoryByInputLetter : CPCriteriaBase<CriteriaGetBudgetExpenseCategoryByInputLetter>
        {
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            /// <summary>
            /// Lets the criteria be created without arguments, as data portal serialization
            /// requires.
            /// </summary>
            internal CriteriaGetBudgetExpenseCategoryByInputLetter()
            {
            }

            internal CriteriaGetBudgetExpenseCategoryByInputLetter(string strSearchString, int intMaxRecords)
            {
                SearchString = strSearchString;
                MaxRecords = intMaxRecords;
            }
        }

        /// <summary>
        /// Turns off list-change events and unlocks the list while loading, then locks it and turns
        /// events back on.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBudgetExpenseCategoryByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sbNamedQuery = new System.Text.StringBuilder();
            sbNamedQuery.Append("SELECT top (@MaxRecords) Id ExpenseCategoryId, ");
            sbNamedQuery.Append("       Name, BurdenRate, AllowBROverride  ");
            sbNamedQuery.Append("FROM   ExpenseCategory WITH (NOLOCK) ");
            sbNamedQuery.Append("WHERE Deleted = CAST(0 AS BIT) ");
            // The pattern is '%' + search + '%', so "fuel" matches "Jet Fuel Surcharge". Under SQL
            // Server's default null concatenation, a null search makes the whole pattern null and
            // no row matches.
            sbNamedQuery.Append("AND Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
            sbNamedQuery.Append("ORDER BY Name ");
            using (System.Data.Common.DbCommand newCommand = CPUtilities.GetSqlStringCommand(db, sbNamedQuery.ToString()))
            {
                db.AddInParameter(newCommand, "@SearchString", System.Data.DbType.String, criteria.SearchString);
                // The limit sent is one more than requested: MaxRecords 10 lets TOP return up to
                // 11 rows, and MaxRecords 0 still allows one.
                db.AddInParameter(newCommand, "@MaxRecords", System.Data.DbType.Int32, criteria.MaxRecords + 1);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(newCommand)))
                {
                    while (dr.Read())
                    {
                        // The category Id becomes the pair's key. The Result gets name, burden
                        // rate and override flag from the three-argument constructor, which does
                        // not fill its ExpenseCategoryId.
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseCategoryId"), new Result(dr.GetString("Name"), dr.GetDecimal("BurdenRate"), dr.GetBoolean("AllowBROverride"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// Value half of each pair. Name and ExpenseCategoryId are read through GetProperty, which
        /// applies CSLA read authorization. BurdenRate and AllowBROverride use ReadProperty, which
        /// does not.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties
            public static readonly PropertyInfo<Guid> ExpenseCategoryIdProperty = RegisterProperty<Guid>(c => c.ExpenseCategoryId);
            public Guid ExpenseCategoryId
            {
                get { return GetProperty(ExpenseCategoryIdProperty); }
                private set { LoadProperty(ExpenseCategoryIdProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public static readonly PropertyInfo<Decimal> BurdenRateProperty = RegisterProperty<Decimal>(c => c.BurdenRate);
            public Decimal BurdenRate
            {
                get { return ReadProperty(BurdenRateProperty); }
                set { LoadProperty(BurdenRateProperty, value); }
            }


            public static readonly PropertyInfo<Boolean> AllowBROverrideProperty = RegisterProperty<Boolean>(c => c.AllowBROverride);
            public Boolean AllowBROverride
            {
                get { return ReadProperty(AllowBROverrideProperty); }
                set { LoadProperty(AllowBROverrideProperty, value); }
            }

            #endregion
            #region "Constructors"
            public Result()
            { }

            /// <summary>
            /// Sets Name, BurdenRate and AllowBROverride only, so ExpenseCategoryId keeps its
            /// default value.
            /// </summary>
            public Result(string name, decimal burdenrate, Boolean allowBROverride)
            {
                this.Name = name;
                this.BurdenRate = burdenrate;
                this.AllowBROverride = allowBROverride;
            }
            #endregion
        }
    }
}

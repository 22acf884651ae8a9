/*
 * Loads one portfolio's staged items that have a non-empty action, as a read-only keyed list.
 * GetList hands the portfolio id to the CSLA data portal, which calls DataPortal_Fetch. That
 * method queries PortfolioItemsTemp in RowNo order and adds one pair per row. Each pair is keyed
 * by PortfolioItemId and holds a Result with the row's action, selection flag, codes, texts and
 * weighting. The list is writable only while the fetch runs and is locked again once every row is
 * added.
 */
using System;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;

namespace Albezo.BusinessServices.Portfolio
{
    [Serializable]
    public class PortfolioItemsNameValueList : CPNameValueListBase<Guid, PortfolioItemsNameValueList.Result>
    {
        #region Nested Classes

        /// <summary>
        /// Row snapshot whose setters are all private. Values arrive only through the full
        /// constructor, which DataPortal_Fetch calls by position, so the argument order there must
        /// match this signature.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Contructors
            public Result()
            {
            }

            public Result(Guid portfolioId, Guid portfolioItemId, string action, Boolean selected, Guid? code1, Guid? code2, Guid? code3, string text1, string text2, string text3, decimal weighting)
            {
                PortfolioId = portfolioId;
                PortfolioItemId = portfolioItemId;
                Action = action;
                Selected = selected;
                Code1 = code1;
                Code2 = code2;
                Code3 = code3;
                Text1 = text1;
                Text2 = text2;
                Text3 = text3;
                Weighting = weighting;
            }
            #endregion

            #region Properties


            /// <summary>
            /// The public getters use GetProperty, which applies CSLA read-authorization checks.
            /// The private setters use LoadProperty, which stores values without running rules.
            /// PortfolioId is never read from a column; it is copied from the fetch criteria.
            /// </summary>
            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
            public Guid PortfolioId
            {
                get { return GetProperty(PortfolioIdProperty); }
                private set { LoadProperty(PortfolioIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> PortfolioItemIdProperty = RegisterProperty<Guid>(c => c.PortfolioItemId);
            public Guid PortfolioItemId
            {
                get { return GetProperty(PortfolioItemIdProperty); }
                private set { LoadProperty(PortfolioItemIdProperty, value); }
            }
            public static readonly PropertyInfo<string> ActionProperty = RegisterProperty<string>(c => c.Action);
            public string Action
            {
                get { return GetProperty(ActionProperty); }
                private set { LoadProperty(ActionProperty, value); }
            }
            public static readonly PropertyInfo<bool> SelectedProperty = RegisterProperty<bool>(c => c.Selected);
            public bool Selected
            {
                get { return GetProperty(SelectedProperty); }
                private set { LoadProperty(SelectedProperty, value); }
            }
            public static readonly PropertyInfo<Guid?> Code1Property = RegisterProperty<Guid?>(c => c.Code1);
            public Guid? Code1
            {
                get { return GetProperty(Code1Property); }
                private set { LoadProperty(Code1Property, value); }
            }
            public static readonly PropertyInfo<Guid?> Code2Property = RegisterProperty<Guid?>(c => c.Code2);
            public Guid? Code2
            {
                get { return GetProperty(Code2Property); }
                private set { LoadProperty(Code2Property, value); }
            }
            public static readonly PropertyInfo<Guid?> Code3Property = RegisterProperty<Guid?>(c => c.Code3);
            public Guid? Code3
            {
                get { return GetProperty(Code3Property); }
                private set { LoadProperty(Code3Property, value); }
            }
            public static readonly PropertyInfo<string> Text1Property = RegisterProperty<string>(c => c.Text1);
            public string Text1
            {
                get { return GetProperty(Text1Property); }
                private set { LoadProperty(Text1Property, value); }
            }
            public static readonly PropertyInfo<string> Text2Property = RegisterProperty<string>(c => c.Text2);
            public string Text2
            {
                get { return GetProperty(Text2Property); }
                private set { LoadProperty(Text2Property, value); }
            }
            public static readonly PropertyInfo<string> Text3Property = RegisterProperty<string>(c => c.Text3);
            public string Text3
            {
                get { return GetProperty(Text3Property); }
                private set { LoadProperty(Text3Property, value); }
            }
            /// <summary>
            /// Read with GetDecimal from the Weighting column.
            /// </summary>
            public static readonly PropertyInfo<decimal> WeightingProperty = RegisterProperty<decimal>(c => c.Weighting);
            public decimal Weighting
            {
                get { return GetProperty(WeightingProperty); }
                private set { LoadProperty(WeightingProperty, value); }
            }
            #endregion
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Wraps the id in SingleCriteria so the data portal routes the call to the
        /// DataPortal_Fetch overload that takes SingleCriteria&lt;Guid&gt;. A portfolio with no
        /// qualifying rows yields an empty list rather than null.
        /// </summary>
        public static PortfolioItemsNameValueList GetList(Guid portfolioId)
        {
            return DataPortal.Fetch<PortfolioItemsNameValueList>(new SingleCriteria<Guid>(portfolioId));
        }
        #endregion


        #region Data Access

        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            // List-changed events are switched off and the read-only flag lifted so that Add can
            // run during loading. Both are restored at the end, once all rows are in.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase main = CPUtilities.CreateDatabase();

            StringBuilder sql = new StringBuilder(512);
            sql.AppendLine("SELECT  PortfolioItemId, ");
            sql.AppendLine("        Action, ");
            sql.AppendLine("        Selected, ");
            sql.AppendLine("        PfItemCode1, ");
            sql.AppendLine("        PfItemCode2, ");
            sql.AppendLine("        PfItemCode3, ");
            sql.AppendLine("        PfItemText1, ");
            sql.AppendLine("        PfItemText2, ");
            sql.AppendLine("        PfItemText3, ");
            sql.AppendLine("        Weighting ");
            sql.AppendLine("FROM    PortfolioItemsTemp pit WITH (NOLOCK) ");
            sql.AppendLine("WHERE   PortfolioId = @PortfolioId ");
            // Excludes rows whose Action is NULL or an empty string. ISNULL turns NULL into an
            // empty string, so one comparison covers both cases.
            sql.AppendLine("        AND ISNULL(Action, '') <> '' ");
            // List entries follow RowNo order because rows are added in the order the reader
            // returns them.
            sql.AppendLine("ORDER BY    RowNo");

            using (var command = CPUtilities.GetSqlStringCommand(main, sql.ToString()))
            {
                // The criteria value is the only parameter; it filters the rows and is copied into
                // each Result as PortfolioId.
                main.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, criteria.Value);
                using (var cpdr = new CPSafeDataReader(main.ExecuteReader(command)))
                {
                    while (cpdr.Read())
                    {
                        // The pair's key and the Result's PortfolioItemId are read from the same
                        // column, so lookups by key and by the Result property agree.
                        Add(new NameValuePair(
                            cpdr.GetGuid("PortfolioItemId"),
                            new Result(
                                criteria.Value,
                                cpdr.GetGuid("PortfolioItemId"),
                                cpdr.GetString("Action"),
                                cpdr.GetBoolean("Selected"),
                                cpdr.GetNullableGuid("PfItemCode1"),
                                cpdr.GetNullableGuid("PfItemCode2"),
                                cpdr.GetNullableGuid("PfItemCode3"),
                                cpdr.GetString("PfItemText1"),
                                cpdr.GetString("PfItemText2"),
                                cpdr.GetString("PfItemText3"),
                                cpdr.GetDecimal("Weighting")
                                )));
                    }
                }
            }
            // Locks the list against further changes and turns events back on for consumers.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}

/*
 * Loads, for one budget or opportunity id, a single-entry read-only name/value list whose value
 * describes how that record's fixed-fee, product, expense and service lines sit within a billing
 * office's ordered fiscal periods. The two static factories each build a different criteria object
 * and hand it to the CSLA data portal, which runs the DataPortal_Fetch overload whose parameter
 * type matches that criteria. The full fetch runs four queries in a fixed sequence and keeps every
 * answer in a local until it builds one Result at the end. The NoFP fetch skips the fiscal
 * calendar and fills only the four presence flags. In both fetches the fromCopyBudget flag chooses
 * the Budget tables over the Opportunity tables.
 */
using System;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data.OleDb;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Albezo.CommonServices.Shared.NameValueLists;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keyed by the Guid passed in as Id. After either fetch the list holds exactly one pair, the
    /// one added at the end of that fetch, and the list is left read-only.
    /// </summary>
    [Serializable()]
    public class OpportunityInfoForBudgetNameValueList : CPNameValueListBase<Guid, OpportunityInfoForBudgetNameValueList.Result>
    {
        #region " Criteria "
            /// <summary>
            /// Criteria for the full fetch. It carries the record id, the billing office whose
            /// fiscal calendar supplies the period row numbers, and whether Id names a budget
            /// (true) or an opportunity (false).
            /// </summary>
            [Serializable()]
            protected internal class CriteriaOpportunityInfoForBudget : CPCriteriaBase<CriteriaOpportunityInfoForBudget>
            {
                /// <summary>
                /// Registering each property lets the criteria travel through the data portal.
                /// LoadProperty and ReadProperty write and read the value directly, without the
                /// authorization and rule checks that SetProperty and GetProperty apply.
                /// </summary>
                internal static PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);
                internal Guid Id
                {
                    get { return ReadProperty(IdProperty); }
                    set { LoadProperty(IdProperty, value); }
                }

                internal static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
                internal Guid FPBillingOfficeId
                {
                    get { return ReadProperty(FPBillingOfficeIdProperty); }
                    set { LoadProperty(FPBillingOfficeIdProperty, value); }
                }

                /// <summary>
                /// True makes both budget-sensitive queries read the Budget tables; false makes
                /// them read the Opportunity tables.
                /// </summary>
                internal static PropertyInfo<bool> fromCopyBudgetProperty = RegisterProperty<bool>(c => c.fromCopyBudget);
                internal bool fromCopyBudget
                {
                    get { return ReadProperty(fromCopyBudgetProperty); }
                    set { LoadProperty(fromCopyBudgetProperty, value); }
                }
                internal CriteriaOpportunityInfoForBudget() { }

                internal CriteriaOpportunityInfoForBudget(Guid Id, Guid FPBillingOfficeId, bool FromCopyBudget)
                {
                    this.Id = Id;
                    this.FPBillingOfficeId = FPBillingOfficeId;
                    this.fromCopyBudget = FromCopyBudget;
                }
            }

            /// <summary>
            /// Criteria for the fetch that needs no billing office. Because it is a separate type,
            /// the data portal routes it to the second DataPortal_Fetch overload rather than the
            /// first.
            /// </summary>
            [Serializable()]
            protected internal class CriteriaOpportunityInfoForBudget_NoFP : CPCriteriaBase<CriteriaOpportunityInfoForBudget_NoFP>
            {
                internal static PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);
                internal Guid Id
                {
                    get { return ReadProperty(IdProperty); }
                    set { LoadProperty(IdProperty, value); }
                }

                internal static PropertyInfo<bool> fromCopyBudgetProperty = RegisterProperty<bool>(c => c.fromCopyBudget);
                internal bool fromCopyBudget
                {
                    get { return ReadProperty(fromCopyBudgetProperty); }
                    set { LoadProperty(fromCopyBudgetProperty, value); }
                }
                internal CriteriaOpportunityInfoForBudget_NoFP() { }

                internal CriteriaOpportunityInfoForBudget_NoFP(Guid Id, bool FromCopyBudget)
                {
                    this.Id = Id;
                    this.fromCopyBudget = FromCopyBudget;
                }
            }
        #endregion

        #region " Factory Methods "

            /// <summary>
            /// Id is a budget id when fromCopyBudget is true and an opportunity id otherwise.
            /// FPBillingOfficeId selects the fiscal calendar whose iRow numbers fill the result.
            /// </summary>
            public static OpportunityInfoForBudgetNameValueList GetList(Guid Id, Guid FPBillingOfficeId, bool fromCopyBudget)
            {
                return DataPortal.Fetch<OpportunityInfoForBudgetNameValueList>(new CriteriaOpportunityInfoForBudget(Id, FPBillingOfficeId, fromCopyBudget));
            }

            /// <summary>
            /// Returns a list whose Result has only FF, EX, PR and SR set; all period row
            /// properties stay at 0.
            /// </summary>
            public static OpportunityInfoForBudgetNameValueList GetList_NoFP(Guid Id, bool fromCopyBudget)
            {
                return DataPortal.Fetch<OpportunityInfoForBudgetNameValueList>(new CriteriaOpportunityInfoForBudget_NoFP(Id, fromCopyBudget));
            }

        #endregion

        #region " DataPortal Handlers "
            #region " Get criterias methods "
                /// <summary>
                /// Runs four queries in order: the calendar bounds, today's period, the
                /// per-category period ranges, and the presence flags. Each query only writes
                /// locals, so anything a query does not return leaves its locals at their starting
                /// value of 0 in the Result.
                /// </summary>
                protected void DataPortal_Fetch(CriteriaOpportunityInfoForBudget criteria)
                {
                    // iMin and iMaX bound the whole calendar, and iCurrent is today's period. Each
                    // minIndex/maxIndex pair bounds one category, and FF, EX, PR and SR hold 0/1
                    // presence flags.
                    int iMin = 0;
                    int iMaX = 0;
                    int iCurrent = 0;
                    int minIndexFF = 0;
                    int maxIndexFF = 0;
                    int minIndexPR = 0;
                    int maxIndexPR = 0;
                    int minIndexEX = 0;
                    int maxIndexEX = 0;
                    int minIndexSR = 0;
                    int maxIndexSR = 0;
                    int FF = 0;
                    int EX = 0;
                    int PR = 0;
                    int SR = 0;

                    // Change events are silenced and the read-only lock is lifted so that Add can
                    // run during the load. Both are set back after the pair is added, in reverse
                    // order.
                    this.RaiseListChangedEvents = false;
                    this.IsReadOnly = false;

                    SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
                    StringBuilder sql = new StringBuilder();
                    // Because this is an aggregate query it returns one row: the lowest and
                    // highest iRow of the office's ordered fiscal periods. Example: a calendar
                    // numbered 1 to 36 gives iMin 1 and iMaX 36.
                    sql.Append("select max(iRow) as maxBO, min(iRow) as minBO from dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) ");
                    using (var sqlCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sql.ToString()))
                    {
                        sqlDatabase.AddInParameter(sqlCommand, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        using (var reader = new CPSafeDataReader(sqlDatabase.ExecuteReader(sqlCommand)))
                        {
                            while (reader.Read())
                            {
                                iMin = reader.GetInt32("minBO");
                                iMaX = reader.GetInt32("maxBO");
                            }
                        };
                    };

                    // A new database object and builder are made for each query. The previous
                    // command and reader have already been disposed by their using blocks.
                    sqlDatabase = CPUtilities.CreateDatabase();
                    sql = new StringBuilder();
                    // Picks the period whose StartDate to EndDate range contains
                    // dbo.F_DropTime(getdate()). If no period matches, iCurrent stays 0; if
                    // several match, the last row read wins.
                    sql.Append("select iRow from dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) where dbo.F_DropTime(getdate()) between StartDate and EndDate ");
                    using (var sqlCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sql.ToString()))
                    {
                        sqlDatabase.AddInParameter(sqlCommand, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        using (var reader = new CPSafeDataReader(sqlDatabase.ExecuteReader(sqlCommand)))
                        {
                            while (reader.Read())
                            {
                                iCurrent = reader.GetInt32("iRow");
                            }
                        };
                    };

                    sqlDatabase = CPUtilities.CreateDatabase();
                    sql = new StringBuilder();
                    // Budget branch: for each of the four line tables, the earliest and latest
                    // non-deleted date is matched to the fiscal period that contains it, which
                    // gives the first and last period rows. Services use the minimum StartDate and
                    // maximum EndDate rather than one date column.
                    if (criteria.fromCopyBudget)
                    {
                        // Fiscal Budget
                        sql.Append("select n.iRow as minRow, m.iRow as maxRow, 'P' as type ");
                        // If the budget has no non-deleted rows in a table, minDate and maxDate
                        // are NULL and the BETWEEN joins match nothing. A date outside every
                        // period also matches nothing. Either way that type returns no row, and
                        // its indexes stay 0.
                        sql.Append("from ( select min(BudgetProductDate) minDate, max(BudgetProductDate) maxDate from BudgetProduct WITH(NOLOCK) where budgetId=@Id and deleted=0 ) as p ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) n on p.minDate between n.StartDate and n.EndDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on p.maxDate between m.StartDate and m.EndDate ");
                        // UNION drops duplicate rows, but the literal type column keeps rows from
                        // different categories from merging into one another.
                        sql.Append("union ");
                        sql.Append("select n.iRow as minRow, m.iRow as maxRow, 'F' as type ");
                        sql.Append("from ( select min(BudgetFixedFeeDate) minDate, max(BudgetFixedFeeDate) maxDate from BudgetFixedFee WITH(NOLOCK) where budgetId=@Id and deleted=0 ) as p ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) n on p.minDate between n.StartDate and n.EndDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on p.maxDate between m.StartDate and m.EndDate ");
                        sql.Append("union ");
                        sql.Append("select n.iRow as minRow, m.iRow as maxRow, 'E' as type ");
                        sql.Append("from ( select min(BudgetExpensesDate) minDate, max(BudgetExpensesDate) maxDate from BudgetExpenses WITH(NOLOCK) where budgetId=@Id and deleted=0 ) as p ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) n on p.minDate between n.StartDate and n.EndDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on p.maxDate between m.StartDate and m.EndDate ");
                        sql.Append("union ");
                        sql.Append("select n.iRow as minRow, m.iRow as maxRow, 'S' as type ");
                        sql.Append("from ( select min(StartDate) minDate, max(EndDate) maxDate from BudgetServices WITH(NOLOCK) where budgetId=@Id and deleted=0 ) as p ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) n on p.minDate between n.StartDate and n.EndDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on p.maxDate between m.StartDate and m.EndDate ");
                    }
                    else
                    {
                        //Fiscal Opportunity
                        sql.Append("select t.iRow as minRow, t.StartDate as mindate, m.StartDate as maxdate, m.iRow as maxRow , 'P' as type ");
                        sql.Append("from (select min(p.StartDate) as mindate, max(p.StartDate) as maxdate from OpportunityDetFiscalPeriods f with(nolock) ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) p on f.FiscalPeriodId=p.FiscalPeriodId\twhere f.OpportunityId =@Id) as d ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) t on d.mindate=t.StartDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on d.maxdate=m.StartDate ");
                        sql.Append("union ");
                        // In a UNION the column names come from the first select, so these
                        // unaliased columns are still read as minRow, maxRow and type. The mindate
                        // and maxdate columns are returned but never read.
                        sql.Append("select t.iRow, t.StartDate, m.StartDate, m.iRow, 'F' as type ");
                        sql.Append("from (select min(p.StartDate) as mindate, max(p.StartDate) as maxdate from OpportunityFFFiscalPeriods f with(nolock) ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) p on f.FiscalPeriodId=p.FiscalPeriodId\twhere f.OpportunityId =@Id) as d ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) t on d.mindate=t.StartDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on d.maxdate=m.StartDate ");
                        sql.Append("union ");
                        sql.Append("select t.iRow, t.StartDate, m.StartDate, m.iRow, 'E' as type ");
                        sql.Append("from (select min(p.StartDate) as mindate, max(p.StartDate) as maxdate from OpportunityExpFiscalPeriods f with(nolock) ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) p on f.FiscalPeriodId=p.FiscalPeriodId\twhere f.OpportunityId =@Id) as d ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) t on d.mindate=t.StartDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on d.maxdate=m.StartDate ");
                        sql.Append("union ");
                        sql.Append("select t.iRow, t.StartDate, m.StartDate, m.iRow, 'S' as type ");
                        sql.Append("from (select min(p.StartDate) as mindate, max(p.StartDate) as maxdate from OpportunitySrvFiscalPeriods f with(nolock) ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) p on f.FiscalPeriodId=p.FiscalPeriodId\twhere f.OpportunityId =@Id) as d ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) t on d.mindate=t.StartDate ");
                        sql.Append("inner join dbo.FT_OrderFiscalPeriods(@FPBillingOfficeId) m on d.maxdate=m.StartDate ");
                    }
                    using (var sqlCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sql.ToString()))
                    {
                        // Each parameter is added once, and every occurrence of @FPBillingOfficeId
                        // and @Id in the union text binds to that single value.
                        sqlDatabase.AddInParameter(sqlCommand, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        sqlDatabase.AddInParameter(sqlCommand, "@Id", DbType.Guid, criteria.Id);
                        using (var reader = new CPSafeDataReader(sqlDatabase.ExecuteReader(sqlCommand)))
                        {
                            while (reader.Read())
                            {
                                // The type letter routes the row: P fills the product pair, F the
                                // fixed-fee pair, E the expense pair and S the service pair. Any
                                // other value is ignored, and a later row of the same type
                                // overwrites an earlier one.
                                switch (reader.GetString("type"))
                                {
                                    case "F":
                                        minIndexFF = reader.GetInt32("minRow");
                                        maxIndexFF = reader.GetInt32("maxRow");
                                        break;
                                    case "P":
                                        minIndexPR = reader.GetInt32("minRow");
                                        maxIndexPR = reader.GetInt32("maxRow");
                                        break;
                                    case "E":
                                        minIndexEX = reader.GetInt32("minRow");
                                        maxIndexEX = reader.GetInt32("maxRow");
                                        break;
                                    case "S":
                                        minIndexSR = reader.GetInt32("minRow");
                                        maxIndexSR = reader.GetInt32("maxRow");
                                        break;
                                    default:
                                        break;
                                }
                            }
                        };
                    };

                    sqlDatabase = CPUtilities.CreateDatabase();
                    sql = new StringBuilder();
                    if (criteria.fromCopyBudget)
                    {
                        // Fiscal Budget
                        sql.Append("select isnull((select top 1 1 from BudgetFixedFeeFiscalRollup with(nolock) where BudgetId=b.BudgetId),0) as FF, ");
                        sql.Append("isnull((select top 1 1 from BudgetExpensesFiscalRollup with(nolock) where BudgetId=b.BudgetId),0) as EX, ");
                        sql.Append("isnull((select top 1 1 from BudgetProductFiscalRollup with(nolock) where BudgetId=b.BudgetId),0) as PR, ");
                        sql.Append("isnull((select top 1 1 from BudgetServicesFiscalRollup with(nolock) where BudgetId=b.BudgetId),0) as SR ");
                        // If no Budget row has this id, the query returns no row and all four
                        // flags stay 0.
                        sql.Append("from Budget b with(nolock) where b.BudgetId=@Id ");
                    }
                    else
                    {
                        // Fiscal Opportunity
                        sql.Append("select isnull((select top 1 1 from OpportunityFFFiscalPeriods with(nolock) where OpportunityId=o.OpportunityId),0) as FF, ");
                        sql.Append("isnull((select top 1 1 from OpportunityExpFiscalPeriods with(nolock) where OpportunityId=o.OpportunityId),0) as EX, ");
                        sql.Append("isnull((select top 1 1 from OpportunityDetFiscalPeriods with(nolock) where OpportunityId=o.OpportunityId),0) as PR, ");
                        sql.Append("isnull((select top 1 1 from OpportunitySrvFiscalPeriods with(nolock) where OpportunityId=o.OpportunityId),0) as SR ");
                        sql.Append("from Opportunity o with(nolock) where o.OpportunityId=@Id ");
                    }
                    using (var sqlCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sql.ToString()))
                    {
                        // Only @Id appears in this text, so the billing office parameter is not
                        // added.
                        sqlDatabase.AddInParameter(sqlCommand, "@Id", DbType.Guid, criteria.Id);
                        using (var reader = new CPSafeDataReader(sqlDatabase.ExecuteReader(sqlCommand)))
                        {
                            while (reader.Read())
                            {
                                FF = reader.GetInt32("FF");
                                EX = reader.GetInt32("EX");
                                PR = reader.GetInt32("PR");
                                SR = reader.GetInt32("SR");
                            }
                        };
                    };

                    // The pair is keyed by the requested id. The arguments follow the Result
                    // constructor's order: calendar bounds, current row, fixed-fee, product,
                    // expense and service pairs, then FF, EX, PR, SR.
                    this.Add(new NameValuePair(criteria.Id, new Result(iMin, iMaX, iCurrent, minIndexFF, maxIndexFF, minIndexPR, maxIndexPR, minIndexEX, maxIndexEX, minIndexSR, maxIndexSR, FF, EX, PR, SR)));
                    this.IsReadOnly = true;
                    this.RaiseListChangedEvents = true;
                }


                /// <summary>
                /// Lighter fetch with no fiscal calendar. It fills only the four presence flags,
                /// and it reads the base line tables rather than the rollup or period link tables
                /// that the full fetch checks.
                /// </summary>
                protected void DataPortal_Fetch(CriteriaOpportunityInfoForBudget_NoFP criteria)
                {
                    int FF = 0;
                    int EX = 0;
                    int PR = 0;
                    int SR = 0;

                    this.RaiseListChangedEvents = false;
                    this.IsReadOnly = false;

                    SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
                    StringBuilder sql = new StringBuilder();
                    // Same isnull/top 1 pattern as the full fetch: 1 when the record has any row
                    // in that table, else 0. If no Budget or Opportunity row has the id, all flags
                    // stay 0.
                    if (criteria.fromCopyBudget)
                    {
                        // Fiscal Budget
                        sql.Append("select isnull((select top 1 1 from BudgetFixedFee with(nolock) where BudgetId=b.BudgetId),0) as FF, ");
                        sql.Append("isnull((select top 1 1 from BudgetExpenses with(nolock) where BudgetId=b.BudgetId),0) as EX, ");
                        sql.Append("isnull((select top 1 1 from BudgetProduct with(nolock) where BudgetId=b.BudgetId),0) as PR, ");
                        sql.Append("isnull((select top 1 1 from BudgetServices with(nolock) where BudgetId=b.BudgetId),0) as SR ");
                        sql.Append("from Budget b with(nolock) where b.BudgetId=@Id ");
                    }
                    else
                    {
                        // Fiscal Opportunity
                        sql.Append("select isnull((select top 1 1 from OpportunityFixedFees with(nolock) where OpportunityId=o.OpportunityId),0) as FF, ");
                        sql.Append("isnull((select top 1 1 from OpportunityExpenses with(nolock) where OpportunityId=o.OpportunityId),0) as EX, ");
                        sql.Append("isnull((select top 1 1 from OpportunityDetails with(nolock) where OpportunityId=o.OpportunityId),0) as PR, ");
                        sql.Append("isnull((select top 1 1 from OpportunityServices with(nolock) where OpportunityId=o.OpportunityId),0) as SR ");
                        sql.Append("from Opportunity o with(nolock) where o.OpportunityId=@Id ");
                    }
                    using (var sqlCommand = CPUtilities.GetSqlStringCommand(sqlDatabase, sql.ToString()))
                    {
                        sqlDatabase.AddInParameter(sqlCommand, "@Id", DbType.Guid, criteria.Id);
                        using (var reader = new CPSafeDataReader(sqlDatabase.ExecuteReader(sqlCommand)))
                        {
                            while (reader.Read())
                            {
                                FF = reader.GetInt32("FF");
                                EX = reader.GetInt32("EX");
                                PR = reader.GetInt32("PR");
                                SR = reader.GetInt32("SR");
                            }
                        };
                    };

                    // The four-argument constructor leaves every period row property at 0.
                    this.Add(new NameValuePair(criteria.Id, new Result(FF, EX, PR, SR)));
                    this.IsReadOnly = true;
                    this.RaiseListChangedEvents = true;
                }

            #endregion
        #endregion

        /// <summary>
        /// The read-only value carried by the list: period row numbers for the whole calendar, for
        /// today and for each category, plus 0/1 presence flags. Every setter is private and loads
        /// through LoadProperty, so only the constructors assign values.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Leaves every property at its registered default.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Parameters come in min/max pairs in the order fixed fee, product, expense, service.
            /// The full fetch passes its locals in that same order, so reordering parameters here
            /// would silently swap categories at the call site.
            /// </summary>
            public Result(int iBOMin, int iBOMax, int iCurrentRow, int iFixedFeeMin, int iFixedFeeMax, int iProductMin, int iProductMax, int iExpenseMin, int iExpenseMax, int iServiceMin, int iServiceMax, int FF, int EX, int PR, int SR)
            {
                this.iBOMin = iBOMin;
                this.iBOMax = iBOMax;
                this.iCurrentRow = iCurrentRow;
                this.iFixedFeeMin = iFixedFeeMin;
                this.iFixedFeeMax = iFixedFeeMax;
                this.iProductMin = iProductMin;
                this.iProductMax = iProductMax;
                this.iExpenseMin = iExpenseMin;
                this.iExpenseMax = iExpenseMax;
                this.iServiceMin = iServiceMin;
                this.iServiceMax = iServiceMax;
                this.FF = FF;
                this.PR = PR;
                this.EX = EX;
                this.SR = SR;
            }

            /// <summary>
            /// Used by the NoFP fetch. Only the four flags are assigned; the row properties keep
            /// their default of 0.
            /// </summary>
            public Result(int FF, int EX, int PR, int SR)
            {
                this.FF = FF;
                this.PR = PR;
                this.EX = EX;
                this.SR = SR;
            }

            public static readonly PropertyInfo<string> KeyFieldProperty = RegisterProperty<string>(c => c.KeyField);
            public string KeyField
            {
                get { return GetProperty(KeyFieldProperty); }
                private set { LoadProperty(KeyFieldProperty, value); }
            }

            /// <summary>
            /// Lowest iRow of the billing office's ordered fiscal periods; iBOMax holds the
            /// highest. GetProperty applies CSLA read authorization before returning the value.
            /// </summary>
            public static readonly PropertyInfo<int> iBOMinProperty = RegisterProperty<int>(c => c.iBOMin);
            public int iBOMin
            {
                get { return GetProperty(iBOMinProperty); }
                private set { LoadProperty(iBOMinProperty, value); }
            }

            public static readonly PropertyInfo<int> iBOMaxProperty = RegisterProperty<int>(c => c.iBOMax);
            public int iBOMax
            {
                get { return GetProperty(iBOMaxProperty); }
                private set { LoadProperty(iBOMaxProperty, value); }
            }

            /// <summary>
            /// Row number of the period containing the date computed by the full fetch; 0 when no
            /// period contains it or when the NoFP fetch built the result.
            /// </summary>
            public static readonly PropertyInfo<int> iCurrentRowProperty = RegisterProperty<int>(c => c.iCurrentRow);
            public int iCurrentRow
            {
                get { return GetProperty(iCurrentRowProperty); }
                private set { LoadProperty(iCurrentRowProperty, value); }
            }

            /// <summary>
            /// First period row of the fixed-fee lines, taken from rows typed F. iFixedFeeMax holds
            /// the last.
            /// </summary>
            public static readonly PropertyInfo<int> iFixedFeeMinProperty = RegisterProperty<int>(c => c.iFixedFeeMin);
            public int iFixedFeeMin
            {
                get { return GetProperty(iFixedFeeMinProperty); }
                private set { LoadProperty(iFixedFeeMinProperty, value); }
            }

            public static readonly PropertyInfo<int> iFixedFeeMaxProperty = RegisterProperty<int>(c => c.iFixedFeeMax);
            public int iFixedFeeMax
            {
                get { return GetProperty(iFixedFeeMaxProperty); }
                private set { LoadProperty(iFixedFeeMaxProperty, value); }
            }

            /// <summary>
            /// Product range, from rows typed P: BudgetProduct dates or OpportunityDetFiscalPeriods
            /// links.
            /// </summary>
            public static readonly PropertyInfo<int> iProductMinProperty = RegisterProperty<int>(c => c.iProductMin);
            public int iProductMin
            {
                get { return GetProperty(iProductMinProperty); }
                private set { LoadProperty(iProductMinProperty, value); }
            }

            public static readonly PropertyInfo<int> iProductMaxProperty = RegisterProperty<int>(c => c.iProductMax);
            public int iProductMax
            {
                get { return GetProperty(iProductMaxProperty); }
                private set { LoadProperty(iProductMaxProperty, value); }
            }

            /// <summary>
            /// Service range, from rows typed S. For budgets, the minimum StartDate and maximum
            /// EndDate of the service lines set the range.
            /// </summary>
            public static readonly PropertyInfo<int> iServiceMinProperty = RegisterProperty<int>(c => c.iServiceMin);
            public int iServiceMin
            {
                get { return GetProperty(iServiceMinProperty); }
                private set { LoadProperty(iServiceMinProperty, value); }
            }

            public static readonly PropertyInfo<int> iServiceMaxProperty = RegisterProperty<int>(c => c.iServiceMax);
            public int iServiceMax
            {
                get { return GetProperty(iServiceMaxProperty); }
                private set { LoadProperty(iServiceMaxProperty, value); }
            }

            /// <summary>
            /// Expense range, from rows typed E: BudgetExpenses dates or
            /// OpportunityExpFiscalPeriods links.
            /// </summary>
            public static readonly PropertyInfo<int> iExpenseMinProperty = RegisterProperty<int>(c => c.iExpenseMin);
            public int iExpenseMin
            {
                get { return GetProperty(iExpenseMinProperty); }
                private set { LoadProperty(iExpenseMinProperty, value); }
            }

            public static readonly PropertyInfo<int> iExpenseMaxProperty = RegisterProperty<int>(c => c.iExpenseMax);
            public int iExpenseMax
            {
                get { return GetProperty(iExpenseMaxProperty); }
                private set { LoadProperty(iExpenseMaxProperty, value); }
            }

            /// <summary>
            /// 1 when the record has at least one row in the fixed-fee table that the chosen fetch
            /// checks, else 0. EX, PR and SR follow the same rule for expenses, products and
            /// services.
            /// </summary>
            public static readonly PropertyInfo<int> FFProperty = RegisterProperty<int>(c => c.FF);
            public int FF
            {
                get { return GetProperty(FFProperty); }
                private set { LoadProperty(FFProperty, value); }
            }

            public static readonly PropertyInfo<int> EXProperty = RegisterProperty<int>(c => c.EX);
            public int EX
            {
                get { return GetProperty(EXProperty); }
                private set { LoadProperty(EXProperty, value); }
            }

            public static readonly PropertyInfo<int> PRProperty = RegisterProperty<int>(c => c.PR);
            public int PR
            {
                get { return GetProperty(PRProperty); }
                private set { LoadProperty(PRProperty, value); }
            }

            public static readonly PropertyInfo<int> SRProperty = RegisterProperty<int>(c => c.SR);
            public int SR
            {
                get { return GetProperty(SRProperty); }
                private set { LoadProperty(SRProperty, value); }
            }
        }
    }
}

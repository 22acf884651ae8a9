/*
 * Loads the fiscal periods for a budget revision and billing office into a read-only name/value
 * list keyed by FiscalPeriodId. Two factory methods each build their own criteria type, and the
 * CSLA data portal picks the DataPortal_Fetch overload by that type: one reads periods from a
 * start date, the other a sized set of periods around a selected date. Both fetches follow the
 * same steps: they build SQL against a table-valued function, rewrite it with TempDbUtility from
 * the logged-in user and budget id, bind typed parameters and add one Result per row in
 * PeriodNumber order. Each fetch unlocks the list while loading and relocks it afterwards.
 */
using System;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;

namespace Albezo.CommonServices.Shared.NameValueLists
{
  /// <summary>
  /// Fiscal periods of a budget revision
  /// </summary>
  [Serializable]
  public class BudgetWrkFiscalPeriodNameValueList : CPNameValueListBase<System.Guid, BudgetWrkFiscalPeriodNameValueList.Result>
  {
    #region Factory Methods
    /// <summary>
    /// Returns a number of fiscal periods around a selected date for the budget summary
    /// </summary>
    /// <returns>A BudgetWrkFiscalPeriodNameValueList</returns>
    public static BudgetWrkFiscalPeriodNameValueList GetListForSummary(System.Guid BudgetId, System.Guid RevisionId, System.Guid BillingOfficeId, System.DateTime SelectDate, bool Direction, int Size)
    {
      // Direction and Size are passed unchanged to the SQL function as a Boolean and an Int32; the
      // function, not this class, decides how they shape the set of periods.
      return Csla.DataPortal.Fetch<BudgetWrkFiscalPeriodNameValueList>(new CriteriaGetSummaryFP(BudgetId, RevisionId, BillingOfficeId, SelectDate, Direction, Size));
    }

    /// <summary>
    /// Returns the fiscal periods of a budget revision from a start date
    /// </summary>
    /// <returns>A BudgetWrkFiscalPeriodNameValueList</returns>
    public static BudgetWrkFiscalPeriodNameValueList GetList(System.Guid BudgetId, System.Guid RevisionId, System.Guid BillingOfficeId, Csla.SmartDate StartDate)
    {
      // The SmartDate start is converted to a DateTime inside the criteria constructor, so the
      // criteria travels with a plain DateTime.
      return Csla.DataPortal.Fetch<BudgetWrkFiscalPeriodNameValueList>(new CriteriaGetFiscalPeriod(BudgetId, RevisionId, BillingOfficeId, StartDate));
    }
    #endregion

    #region Data Access Portal

    /// <summary>
    /// Loads the fiscal periods from a start date.
    /// </summary>
    protected void DataPortal_Fetch(CriteriaGetFiscalPeriod criteria)
    {
      // Add is refused while the list is read-only, so it is unlocked for loading; list-changed
      // events stay off so bound controls are not notified once per row.
      this.RaiseListChangedEvents = false;
      this.IsReadOnly = false;

      Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase database = CPUtilities.CreateDatabase();
      System.Text.StringBuilder query = new System.Text.StringBuilder();
      // The function's FName, FStartDate and FEndDate columns are aliased to Period, StartDate and
      // EndDate, and the reader below reads them by those aliases.
      query.Append("select FiscalPeriodId, FName as Period, FStartDate as StartDate, FEndDate as EndDate, FiscalYearId ");
      query.Append("from [~FT_BGT_GetFiscalPeriods] (@BudgetId, @RevisionId, @BillingOfficeId,@StartDate) ");
      // Rows with a null PeriodNumber are dropped, and the rest arrive in PeriodNumber order,
      // which becomes the list order because rows are appended as read; periods numbered 3, 1 and
      // 2 plus one unnumbered row give three items in order 1, 2, 3.
      query.Append("Where PeriodNumber is not null Order by PeriodNumber ");

      // The user id comes from the CSLA global context as text; a missing entry makes ToString
      // throw a NullReferenceException, and non-GUID text makes the Guid constructor throw a
      // FormatException, both before any database work.
      System.Guid loggedInUser = new System.Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
      // The query text is rewritten from the user and budget ids before the command is created, so
      // the parameters below bind against the rewritten text.
      string parsedQuery = TempDbUtility.ParseQueryForTempDb(query.ToString(), loggedInUser, criteria.BudgetId, true);

      using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(database, parsedQuery))
      {
        database.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.BudgetId);
        database.AddInParameter(cmd, "@RevisionId", DbType.Guid, criteria.RevisionId);
        database.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
        database.AddInParameter(cmd, "@StartDate", DbType.DateTime, criteria.StartDate);

        // The using blocks dispose the reader, and then the command, even if reading a row throws.
        using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(database.ExecuteReader(cmd)))
        {
          while (reader.Read())
          {
            // The fiscal period id is read twice from the same row, once into the Result and once
            // as the list key, so the key always equals Result.FiscalPeriodId.
            var item = new Result(
              reader.GetGuid("FiscalPeriodId"),
              reader.GetString("Period"),
              reader.GetSmartDate("StartDate"),
              reader.GetSmartDate("EndDate"),
              reader.GetGuid("FiscalYearId")
              );
            this.Add(new NameValuePair(reader.GetGuid("FiscalPeriodId"), item));
          }
        }
      }

      // An empty result also ends here, as a read-only empty list.
      this.IsReadOnly = true;
      this.RaiseListChangedEvents = true;
    }

    /// <summary>
    /// Loads the fiscal periods around a selected date for the budget summary.
    /// </summary>
    protected void DataPortal_Fetch(CriteriaGetSummaryFP criteria)
    {
      // Follows the same steps as the start-date fetch; only the function and its parameters
      // differ, and rows map to Result identically.
      this.RaiseListChangedEvents = false;
      this.IsReadOnly = false;

      Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase database = CPUtilities.CreateDatabase();
      System.Text.StringBuilder query = new System.Text.StringBuilder();
      query.Append("select FiscalPeriodId, FName as Period, FStartDate as StartDate, FEndDate as EndDate, FiscalYearId ");
      // @SelectedDate, @Direction and @Size take the place of the single @StartDate of the other
      // query, and these names must match the AddInParameter calls below.
      query.Append("from [~FT_BGT_GetFiscalPeriodsForSummary] (@BudgetId, @RevisionId, @BillingOfficeId, @SelectedDate, @Direction, @Size) ");
      query.Append("Where PeriodNumber is not null Order by PeriodNumber ");

      // The user id is parsed as in the other fetch and throws the same exceptions on a missing or
      // non-GUID value.
      System.Guid loggedInUser = new System.Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
      string parsedQuery = TempDbUtility.ParseQueryForTempDb(query.ToString(), loggedInUser, criteria.BudgetId, true);

      using (System.Data.Common.DbCommand cmd = CPUtilities.GetSqlStringCommand(database, parsedQuery))
      {
        database.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.BudgetId);
        database.AddInParameter(cmd, "@RevisionId", DbType.Guid, criteria.RevisionId);
        database.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
        database.AddInParameter(cmd, "@SelectedDate", DbType.DateTime, criteria.SelectDate);
        // No range check is applied here, so a zero or negative Size reaches the function as
        // given.
        database.AddInParameter(cmd, "@Direction", DbType.Boolean, criteria.Direction);
        database.AddInParameter(cmd, "@Size", DbType.Int32, criteria.Size);

        using (var reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(database.ExecuteReader(cmd)))
        {
          while (reader.Read())
          {
            var item = new Result(
              reader.GetGuid("FiscalPeriodId"),
              reader.GetString("Period"),
              reader.GetSmartDate("StartDate"),
              reader.GetSmartDate("EndDate"),
              reader.GetGuid("FiscalYearId")
              );
            // Keyed by FiscalPeriodId like the other fetch, so callers look items up the same way
            // whichever factory built the list.
            this.Add(new NameValuePair(reader.GetGuid("FiscalPeriodId"), item));
          }
        }
      }

      this.IsReadOnly = true;
      this.RaiseListChangedEvents = true;
    }
    #endregion

    #region Constructors
    /// <summary>
    /// The data portal creates the list through a parameterless constructor before calling the
    /// chosen DataPortal_Fetch.
    /// </summary>
    public BudgetWrkFiscalPeriodNameValueList() { }
    #endregion

    #region Nested Types

    #region CriteriaGetFiscalPeriod
    /// <summary>
    /// Criteria for the start-date fetch; its type routes GetList to the first DataPortal_Fetch
    /// overload, and being serializable lets it cross to a remote data portal.
    /// </summary>
    [Serializable]
    protected internal class CriteriaGetFiscalPeriod : CPCriteriaBase<CriteriaGetFiscalPeriod>
    {
      internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
      internal System.Guid BudgetId
      {
        get { return ReadProperty(BudgetIdProperty); }
        set { LoadProperty(BudgetIdProperty, value); }
      }

      internal static PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);
      internal System.Guid RevisionId
      {
        get { return ReadProperty(RevisionIdProperty); }
        set { LoadProperty(RevisionIdProperty, value); }
      }

      internal static PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeId);
      internal System.Guid BillingOfficeId
      {
        get { return ReadProperty(BillingOfficeIdProperty); }
        set { LoadProperty(BillingOfficeIdProperty, value); }
      }

      internal static PropertyInfo<System.DateTime> StartDateProperty = RegisterProperty<System.DateTime>(c => c.StartDate);
      internal System.DateTime StartDate
      {
        get { return ReadProperty(StartDateProperty); }
        set { LoadProperty(StartDateProperty, value); }
      }

      #region Constructors
      internal CriteriaGetFiscalPeriod() { }
      /// <summary>
      /// StartDate is cast from SmartDate to DateTime here, so the way SmartDate converts,
      /// including an empty one, decides the date the query receives.
      /// </summary>
      internal CriteriaGetFiscalPeriod(System.Guid BudgetId, System.Guid RevisionId, System.Guid BillingOfficeId, Csla.SmartDate StartDate)
      {
        this.BudgetId = BudgetId;
        this.RevisionId = RevisionId;
        this.BillingOfficeId = BillingOfficeId;
        this.StartDate = (System.DateTime)StartDate;
      }
      #endregion
    }
    #endregion

    #region CriteriaGetSummaryFP
    /// <summary>
    /// Criteria for the summary fetch; its distinct type routes GetListForSummary to the second
    /// overload even though it shares three ids with the start-date criteria.
    /// </summary>
    [Serializable]
    protected internal class CriteriaGetSummaryFP : CPCriteriaBase<CriteriaGetSummaryFP>
    {
      internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
      internal System.Guid BudgetId
      {
        get { return ReadProperty(BudgetIdProperty); }
        set { LoadProperty(BudgetIdProperty, value); }
      }

      internal static PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);
      internal System.Guid RevisionId
      {
        get { return ReadProperty(RevisionIdProperty); }
        set { LoadProperty(RevisionIdProperty, value); }
      }

      internal static PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeId);
      internal System.Guid BillingOfficeId
      {
        get { return ReadProperty(BillingOfficeIdProperty); }
        set { LoadProperty(BillingOfficeIdProperty, value); }
      }

      internal static PropertyInfo<System.DateTime> SelectDateProperty = RegisterProperty<System.DateTime>(c => c.SelectDate);
      internal System.DateTime SelectDate
      {
        get { return ReadProperty(SelectDateProperty); }
        set { LoadProperty(SelectDateProperty, value); }
      }

      internal static PropertyInfo<System.Boolean> DirectionProperty = RegisterProperty<System.Boolean>(c => c.Direction);
      internal System.Boolean Direction
      {
        get { return ReadProperty(DirectionProperty); }
        set { LoadProperty(DirectionProperty, value); }
      }

      internal static PropertyInfo<System.Int32> SizeProperty = RegisterProperty<System.Int32>(c => c.Size);
      internal System.Int32 Size
      {
        get { return ReadProperty(SizeProperty); }
        set { LoadProperty(SizeProperty, value); }
      }

      #region Constructors
      internal CriteriaGetSummaryFP() { }
      /// <summary>
      /// All six values are stored through setters backed by LoadProperty, so no rules run while
      /// the criteria is built.
      /// </summary>
      internal CriteriaGetSummaryFP(System.Guid BudgetId, System.Guid RevisionId, System.Guid BillingOfficeId, System.DateTime SelectDate, System.Boolean Direction, System.Int32 Size)
      {
        this.BudgetId = BudgetId;
        this.RevisionId = RevisionId;
        this.BillingOfficeId = BillingOfficeId;
        this.SelectDate = SelectDate;
        this.Direction = Direction;
        this.Size = Size;
      }
      #endregion
    }
    #endregion

    #region Result
    /// <summary>
    /// One fiscal period row; the five-argument constructor fills every property, and the
    /// parameterless one leaves them unset.
    /// </summary>
    [Serializable]
    public class Result : CPReadOnlyBase<Result>
    {
      public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(c => c.FiscalYearId);
      public System.Guid FiscalYearId
      {
        get { return ReadProperty(FiscalYearIdProperty); }
        set { LoadProperty(FiscalYearIdProperty, value); }
      }

      public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(c => c.FiscalPeriodId);
      public System.Guid FiscalPeriodId
      {
        get { return ReadProperty(FiscalPeriodIdProperty); }
        set { LoadProperty(FiscalPeriodIdProperty, value); }
      }

      public static readonly PropertyInfo<System.String> NameProperty = RegisterProperty<System.String>(c => c.Name);
      public System.String Name
      {
        get { return ReadProperty(NameProperty); }
        set { LoadProperty(NameProperty, value); }
      }

      /// <summary>
      /// The reader fills this through GetSmartDate under the StartDate alias, not the FStartDate
      /// column name.
      /// </summary>
      public static readonly PropertyInfo<Csla.SmartDate> FStartDateProperty = RegisterProperty<Csla.SmartDate>(c => c.FStartDate);
      public Csla.SmartDate FStartDate
      {
        get { return ReadProperty(FStartDateProperty); }
        set { LoadProperty(FStartDateProperty, value); }
      }

      public static readonly PropertyInfo<Csla.SmartDate> FEndDateProperty = RegisterProperty<Csla.SmartDate>(c => c.FEndDate);
      public Csla.SmartDate FEndDate
      {
        get { return ReadProperty(FEndDateProperty); }
        set { LoadProperty(FEndDateProperty, value); }
      }

      #region Constructors
      public Result() { }

      /// <summary>
      /// Arguments run id, name, start, end, then fiscal year id last, which differs from the
      /// SELECT column order; both fetches pass them in this order.
      /// </summary>
      public Result(System.Guid fiscalPeriodId, System.String name, Csla.SmartDate startDate, Csla.SmartDate endDate, System.Guid fiscalYearId)
      {
        FiscalPeriodId = fiscalPeriodId;
        Name = name;
        FStartDate = startDate;
        FEndDate = endDate;
        FiscalYearId = fiscalYearId;
      }
      #endregion
    }
    #endregion

    #endregion
  }
}

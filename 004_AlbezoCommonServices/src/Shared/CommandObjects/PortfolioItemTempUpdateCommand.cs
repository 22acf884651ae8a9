/*
 * Updates one row of a portfolio's temporary item list: it sets the row's selection and, when
 * given, its weighting, and adjusts the Action codes on that row and on the item's metric rows. It
 * then sums the weightings of all selected items in the portfolio. SetValues fills the properties,
 * sets CommandType to Execute and passes the command to DataPortal.Execute. DataPortal_Execute
 * then dispatches on CommandType to Execute_Execute, which runs three SQL statements in order. The
 * outcome is stored in the nested ExecuteResultObject, which the caller reads from the command
 * that SetValues returns.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;

namespace Albezo.CommonServices.Shared.CommandObjects {
  [Serializable()]
  public class PortfolioItemTempUpdateCommand : CPCommandBase<PortfolioItemTempUpdateCommand> {

    #region Business Methods
    #region Command Properties

    public static readonly PropertyInfo<PortfolioItemTempUpdateCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemTempUpdateCommandType>(c => c.CommandType);
    public PortfolioItemTempUpdateCommand.PortfolioItemTempUpdateCommandType CommandType {
      get {
        return ReadProperty(CommandTypeProperty);
      }
      set {
        LoadProperty(CommandTypeProperty, value);
      }
    }

    /// <summary>
    /// Returns true in every case, so SetValues always goes on to build and run the command.
    /// </summary>
    public static bool CanExecuteCommand() {
      return true;
    }
    public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
    public Guid PortfolioId 
    {
      get { return ReadProperty(PortfolioIdProperty); }
      set { LoadProperty(PortfolioIdProperty, value); }
    }

    public static readonly PropertyInfo<Guid> PortfolioItemIdProperty = RegisterProperty<Guid>(c => c.PortfolioItemId);
    public Guid PortfolioItemId 
    {
      get { return ReadProperty(PortfolioItemIdProperty); }
      set { LoadProperty(PortfolioItemIdProperty, value); }
    }

    public static readonly PropertyInfo<int> RowNoProperty = RegisterProperty<int>(c => c.RowNo);
    public int RowNo 
    {
      get { return ReadProperty(RowNoProperty); }
      set { LoadProperty(RowNoProperty, value); }
    }

    /// <summary>
    /// A null Weighting leaves the stored column unchanged, because Execute_Execute then leaves
    /// both the SET clause and its parameter out.
    /// </summary>
    public static readonly PropertyInfo<decimal?> WeightingProperty = RegisterProperty<decimal?>(c => c.Weighting);
    public decimal? Weighting 
    {
      get { return ReadProperty(WeightingProperty); }
      set { LoadProperty(WeightingProperty, value); }
    }

    public static readonly PropertyInfo<bool> SelectedProperty = RegisterProperty<bool>(c => c.Selected);
    public bool Selected 
    {
      get { return ReadProperty(SelectedProperty); }
      set { LoadProperty(SelectedProperty, value); }
    }

    public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
    public ExecuteResultObject ExecuteResult 
    {
      get { return ReadProperty(ExecuteResultProperty); }
      set { LoadProperty(ExecuteResultProperty, value); }
    }

    #endregion
    #region Create Factory Methods

    /// <summary>
    /// Callers must read ExecuteResult from the returned instance, since that is the object the
    /// data portal hands back after DataPortal_Execute has run.
    /// </summary>
    public static PortfolioItemTempUpdateCommand SetValues(Guid portfolioId, Guid portfolioItemId, Int32 rowNo, Boolean selected, Decimal? weigthing) 
    {
      if(!PortfolioItemTempUpdateCommand.CanExecuteCommand())
        throw new System.Security.SecurityException("Not authorized to execute command");
 
      PortfolioItemTempUpdateCommand command = new PortfolioItemTempUpdateCommand();
        command.CommandType = PortfolioItemTempUpdateCommandType.Execute;
        command.PortfolioId = portfolioId;
        command.PortfolioItemId = portfolioItemId;
        command.RowNo = rowNo;
        command.Selected = selected;
        command.Weighting = weigthing;
 
      command = DataPortal.Execute<PortfolioItemTempUpdateCommand>(command);
      return command;
    }

    #endregion
    #region Server Code
    
    protected override void DataPortal_Execute() 
    {
      // Only the Execute value does any work; any other value would leave ExecuteResult unset.
      switch (CommandType) {
        case PortfolioItemTempUpdateCommandType.Execute:
          Execute_Execute();
          break;
      }
    }
    private void Execute_Execute() 
    {
      StringBuilder sb = null;
      var cmd = default(System.Data.Common.DbCommand);
      var prov = CPUtilities.CreateDatabase();

      sb = new System.Text.StringBuilder(512);
      sb.Append("UPDATE PortfolioItemsTemp SET Selected = @Selected ");
      // This check must match the one guarding the @Weighting parameter below, so the SQL and its
      // parameters stay in step.
      if (Weighting.HasValue) {
        sb.Append(", Weighting = @Weighting ");
      }
      // Selecting turns an Action of '' or 'D' into 'E', and deselecting turns '' or 'E' into 'D'.
      // Any other code, such as 'A', is kept by the ELSE branch.
      if (Selected) {
        sb.Append(", Action = CASE Action WHEN '' THEN 'E' WHEN 'D' THEN 'E' ELSE Action END ");
      } else {
        sb.Append(", Action = CASE Action WHEN '' THEN 'D' WHEN 'E' THEN 'D' ELSE Action END ");
      }
      // RowNo is part of the filter, so the row count returned below reflects matches on all three
      // keys.
      sb.Append("WHERE PortfolioId = @PortfolioId AND PortfolioItemId = @PortfolioItemId AND RowNo = @RowNo");
      cmd = CPUtilities.GetSqlStringCommand(prov, sb.ToString());
      prov.AddInParameter(cmd, "@PortfolioId", DbType.Guid, PortfolioId);
      prov.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, PortfolioItemId);
      prov.AddInParameter(cmd, "@RowNo", DbType.Int32, RowNo);
      prov.AddInParameter(cmd, "@Selected", DbType.Boolean, Selected);
      if (Weighting.HasValue) {
        prov.AddInParameter(cmd, "@Weighting", DbType.Decimal, Weighting);
      }
      int result = prov.ExecuteNonQuery(cmd);

      // The builder and the cmd variable are reused. Each statement gets a new command, so its
      // parameters are added again.
      sb.Clear();
      sb.AppendLine("UPDATE  PortfolioItemMetricsTemp ");
      if (Selected) 
      {
        // The metrics filter has no RowNo, so every metric row of the item is updated. Selecting
        // keeps 'A' and maps 'D', 'E' and '' to 'E'. Deselecting maps 'A' to '' and the other
        // three to 'D'. The CASE has no ELSE, so any other code becomes NULL.
        sb.AppendLine("SET     Action = CASE Action WHEN 'A' THEN 'A' WHEN 'D' THEN 'E' WHEN 'E' THEN 'E' WHEN '' THEN 'E' END ");
      } 
      else 
      {
        sb.AppendLine("SET     Action = CASE Action WHEN 'A' THEN '' WHEN 'D' THEN 'D' WHEN 'E' THEN 'D' WHEN '' THEN 'D' END ");
      }
      sb.AppendLine("WHERE   PortfolioId = @PortfolioId AND PortfolioItemId = @PortfolioItemId");
      cmd = CPUtilities.GetSqlStringCommand(prov, sb.ToString());
      prov.AddInParameter(cmd, "@PortfolioId", DbType.Guid, PortfolioId);
      prov.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, PortfolioItemId);
      prov.ExecuteNonQuery(cmd);

      sb.Clear();
      // The sum covers every selected row in the portfolio, not just this item. For example,
      // selected weightings 30 and 20.5 plus an unselected 10 give 50.5. ISNULL returns 0 when no
      // selected row has a weighting, so the cast below always gets a value.
      sb.AppendLine("SELECT ISNULL(SUM(Weighting), 0) FROM PortfolioItemsTemp WHERE PortfolioId = @PortfolioId AND Selected = 1");
      cmd = CPUtilities.GetSqlStringCommand(prov, sb.ToString());
      prov.AddInParameter(cmd, "@PortfolioId", DbType.Guid, PortfolioId);
      decimal totalWeighting = (decimal)prov.ExecuteScalar(cmd);
      
      // Response is "OK" only when exactly one row was updated. Otherwise it holds the count as
      // text, for example "0" when no row matched the three keys.
      ExecuteResult = new PortfolioItemTempUpdateCommand.ExecuteResultObject(PortfolioId, PortfolioItemId, result == 1 ? "OK" : result.ToString(), totalWeighting);
    }
    #endregion
    #endregion

    #region ExecuteResultObject for PortfolioItemTempUpdateCommand


    /// <summary>
    /// This object is read-only to callers: its setters are private and are filled only by the
    /// four-argument constructor.
    /// </summary>
    [Serializable]
    public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject> 
    {
      #region Business Methods
      #region Properties and Methods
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

      public static readonly PropertyInfo<string> ResponseProperty = RegisterProperty<string>(c => c.Response);
      public string Response 
      {
        get { return GetProperty(ResponseProperty); }
        private set { LoadProperty(ResponseProperty, value); }
      }

      public static readonly PropertyInfo<decimal> TotalWeightingProperty = RegisterProperty<decimal>(c => c.TotalWeighting);
      public decimal TotalWeighting 
      {
        get { return GetProperty(TotalWeightingProperty); }
        private set { LoadProperty(TotalWeightingProperty, value); }
      }
      #endregion
      #region Constructor

      /// <summary>
      /// The parameterless constructor leaves every property at its default: empty Guids, a null
      /// Response and a zero total.
      /// </summary>
      public ExecuteResultObject() { }
          
      public ExecuteResultObject(Guid portfolioId, Guid portfolioItemId, string response, decimal totalWeighting) 
      {        

        // load fields
        this.PortfolioId = portfolioId;
        this.PortfolioItemId = portfolioItemId;
        this.Response = response;
        this.TotalWeighting = totalWeighting;
      }
      #endregion
      #endregion
    }

    #endregion
    /// <summary>
    /// Execute is the only value, and it is the only one DataPortal_Execute handles.
    /// </summary>
    public enum PortfolioItemTempUpdateCommandType
    {
      Execute
    }
  }
}

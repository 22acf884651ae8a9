using System;
using System.Data;
using System.Data.SqlClient;
using System.Security.Principal;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.Logging;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.CommandObjects
{

    /// <summary>
    /// A portfolio item temp update criteria Command object.
    /// </summary>
    [Serializable]
    public class PortfolioItemTempUpdateCriteriaPortfolioCommand : CPCommandBase<PortfolioItemTempUpdateCriteriaPortfolioCommand>
    {
        /// <summary>
        /// Selects which operation DataPortal_Execute runs; it must be set before the command is
        /// sent through the data portal.
        /// </summary>
        public static readonly PropertyInfo<PortfolioItemTempUpdateCriteriaPortfolioCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemTempUpdateCriteriaPortfolioCommandType>(c => c.CommandType);
        public PortfolioItemTempUpdateCriteriaPortfolioCommandType CommandType
        {
            get { return ReadProperty<PortfolioItemTempUpdateCriteriaPortfolioCommandType>(CommandTypeProperty); }
            set { LoadProperty<PortfolioItemTempUpdateCriteriaPortfolioCommandType>(CommandTypeProperty, value); }
        }

        public enum PortfolioItemTempUpdateCriteriaPortfolioCommandType
        {
            Execute
        }

        /// <summary>
        /// Authorization hook checked by Execute before the portal call.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        #region "Business Properties and Methods"

        #region "Business Properties"

    public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
    /// <summary>
    /// Gets and sets the Resource Id value.
    /// </summary>
    public System.Guid ResourceId
    {
      get { return ReadProperty<System.Guid>(ResourceIdProperty); }
      set { LoadProperty<System.Guid>(ResourceIdProperty, value); }
    }

    public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
    /// <summary>
    /// Gets and sets the Portfolio Id value.
    /// </summary>
    public System.Guid PortfolioId
    {
      get { return ReadProperty<System.Guid>(PortfolioIdProperty); }
      set { LoadProperty<System.Guid>(PortfolioIdProperty, value); }
    }

    /// <summary>
    /// Passed to the procedure as the page size; the returned page count depends on it.
    /// </summary>
    public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
    /// <summary>
    /// Gets and sets the Page Size value.
    /// </summary>
    public int PageSize
    {
      get { return ReadProperty<int>(PageSizeProperty); }
      set { LoadProperty<int>(PageSizeProperty, value); }
    }

    /// <summary>
    /// The Xml criteria properties are passed to the procedure as strings without parsing or
    /// validation here, so their format is whatever the stored procedure expects.
    /// </summary>
    public static readonly PropertyInfo<string> XmlPortfolioCategoryProperty = RegisterProperty<string>(c => c.XmlPortfolioCategory);
    /// <summary>
    /// Gets and sets the Xml Portfolio Category value.
    /// </summary>
    public string XmlPortfolioCategory
    {
      get { return ReadProperty<string>(XmlPortfolioCategoryProperty); }
      set { LoadProperty<string>(XmlPortfolioCategoryProperty, value); }
    }

    public static readonly PropertyInfo<string> XmlFiscalPeriodProperty = RegisterProperty<string>(c => c.XmlFiscalPeriod);
    /// <summary>
    /// Gets and sets the Xml Fiscal Period value.
    /// </summary>
    public string XmlFiscalPeriod
    {
      get { return ReadProperty<string>(XmlFiscalPeriodProperty); }
      set { LoadProperty<string>(XmlFiscalPeriodProperty, value); }
    }

    public static readonly PropertyInfo<string> XmlCode1Property = RegisterProperty<string>(c => c.XmlCode1);
    /// <summary>
    /// Gets and sets the Xml Code1 value.
    /// </summary>
    public string XmlCode1
    {
      get { return ReadProperty<string>(XmlCode1Property); }
      set { LoadProperty<string>(XmlCode1Property, value); }
    }

    public static readonly PropertyInfo<string> XmlCode2Property = RegisterProperty<string>(c => c.XmlCode2);
    /// <summary>
    /// Gets and sets the Xml Code2 value.
    /// </summary>
    public string XmlCode2
    {
      get { return ReadProperty<string>(XmlCode2Property); }
      set { LoadProperty<string>(XmlCode2Property, value); }
    }

    public static readonly PropertyInfo<string> XmlCode3Property = RegisterProperty<string>(c => c.XmlCode3);
    /// <summary>
    /// Gets and sets the Xml Code3 value.
    /// </summary>
    public string XmlCode3
    {
      get { return ReadProperty<string>(XmlCode3Property); }
      set { LoadProperty<string>(XmlCode3Property, value); }
    }

    public static readonly PropertyInfo<string> XmlStdMetricProperty = RegisterProperty<string>(c => c.XmlStdMetric);
    /// <summary>
    /// Gets and sets the Xml Std Metric value.
    /// </summary>
    public string XmlStdMetric
    {
      get { return ReadProperty<string>(XmlStdMetricProperty); }
      set { LoadProperty<string>(XmlStdMetricProperty, value); }
    }

    /// <summary>
    /// Portfolio item temp update criteria portfol object to Execute containing the results.
    /// </summary>
    public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
    /// <summary>
    /// Null until DataPortal_Execute has run the Execute command type; filled in on the server and
    /// carried back to the caller with the command.
    /// </summary>
    public ExecuteResultObject ExecuteResult
    {
      get { return ReadProperty<ExecuteResultObject>(ExecuteResultProperty); }
      set { LoadProperty<ExecuteResultObject>(ExecuteResultProperty, value); }
    }
    /// <summary>
    /// Read-only result set, with private setters so values come only from the constructor.
    /// </summary>
    [Serializable]
    public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
    {
    /// <summary>
    /// Gets the Resource Id.
    /// </summary>
    public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
    public System.Guid ResourceId
    {
      get { return this.GetProperty(ResourceIdProperty); }
      private set { LoadProperty(ResourceIdProperty,  value); }
    }

    /// <summary>
    /// Gets the Portfolio Id.
    /// </summary>
    public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
    public System.Guid PortfolioId
    {
      get { return this.GetProperty(PortfolioIdProperty); }
      private set { LoadProperty(PortfolioIdProperty,  value); }
    }

    /// <summary>
    /// Gets the Page Size.
    /// </summary>
    public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
    public int PageSize
    {
      get { return this.GetProperty(PageSizeProperty); }
      private set { LoadProperty(PageSizeProperty,  value); }
    }

    /// <summary>
    /// Gets the Xml Portfolio Category.
    /// </summary>
    public static readonly PropertyInfo<string> XmlPortfolioCategoryProperty = RegisterProperty<string>(c => c.XmlPortfolioCategory);
    public string XmlPortfolioCategory
    {
      get { return this.GetProperty(XmlPortfolioCategoryProperty); }
      private set { LoadProperty(XmlPortfolioCategoryProperty,  value); }
    }

    /// <summary>
    /// Gets the Xml Fiscal Period.
    /// </summary>
    public static readonly PropertyInfo<string> XmlFiscalPeriodProperty = RegisterProperty<string>(c => c.XmlFiscalPeriod);
    public string XmlFiscalPeriod
    {
      get { return this.GetProperty(XmlFiscalPeriodProperty); }
      private set { LoadProperty(XmlFiscalPeriodProperty,  value); }
    }

    /// <summary>
    /// Gets the Xml Code1.
    /// </summary>
    public static readonly PropertyInfo<string> XmlCode1Property = RegisterProperty<string>(c => c.XmlCode1);
    public string XmlCode1
    {
      get { return this.GetProperty(XmlCode1Property); }
      private set { LoadProperty(XmlCode1Property,  value); }
    }

    /// <summary>
    /// Gets the Xml Code2.
    /// </summary>
    public static readonly PropertyInfo<string> XmlCode2Property = RegisterProperty<string>(c => c.XmlCode2);
    public string XmlCode2
    {
      get { return this.GetProperty(XmlCode2Property); }
      private set { LoadProperty(XmlCode2Property,  value); }
    }

    /// <summary>
    /// Gets the Xml Code3.
    /// </summary>
    public static readonly PropertyInfo<string> XmlCode3Property = RegisterProperty<string>(c => c.XmlCode3);
    public string XmlCode3
    {
      get { return this.GetProperty(XmlCode3Property); }
      private set { LoadProperty(XmlCode3Property,  value); }
    }

    /// <summary>
    /// Gets the Xml Std Metric.
    /// </summary>
    public static readonly PropertyInfo<string> XmlStdMetricProperty = RegisterProperty<string>(c => c.XmlStdMetric);
    public string XmlStdMetric
    {
      get { return this.GetProperty(XmlStdMetricProperty); }
      private set { LoadProperty(XmlStdMetricProperty,  value); }
    }

    /// <summary>
    /// Gets the Page Count.
    /// </summary>
    public static readonly PropertyInfo<int> PageCountProperty = RegisterProperty<int>(c => c.PageCount);
    /// <summary>
    /// Stays -1 when the procedure returned no page count row.
    /// </summary>
    public int PageCount
    {
      get { return this.GetProperty(PageCountProperty); }
      private set { LoadProperty(PageCountProperty,  value); }
    }

    /// <summary>
    /// Gets the Total Weighting.
    /// </summary>
    public static readonly PropertyInfo<decimal> TotalWeightingProperty = RegisterProperty<decimal>(c => c.TotalWeighting);
    public decimal TotalWeighting
    {
      get { return this.GetProperty(TotalWeightingProperty); }
      private set { LoadProperty(TotalWeightingProperty,  value); }
    }

    /// <summary>
    /// Gets the New Items Count.
    /// </summary>
    public static readonly PropertyInfo<int> NewItemsCountProperty = RegisterProperty<int>(c => c.NewItemsCount);
    public int NewItemsCount
    {
      get { return this.GetProperty(NewItemsCountProperty); }
      private set { LoadProperty(NewItemsCountProperty,  value); }
    }

      

        /// <summary>
        /// Creates an instance of the <see cref="ExecuteResultObject"/> type.
        /// </summary>
        public ExecuteResultObject()
        {
        }

        /// <summary>
        /// Creates an instance of the <see cref="ExecuteResultObject"/> type.
        /// </summary>
        public ExecuteResultObject(System.Guid resourceId, System.Guid portfolioId, int pageSize, string xmlPortfolioCategory, string xmlFiscalPeriod, string xmlCode1, string xmlCode2, string xmlCode3, string xmlStdMetric, int pageCount, decimal totalWeighting, int newItemsCount)
        {
          this.ResourceId = resourceId;
          this.PortfolioId = portfolioId;
          this.PageSize = pageSize;
          this.XmlPortfolioCategory = xmlPortfolioCategory;
          this.XmlFiscalPeriod = xmlFiscalPeriod;
          this.XmlCode1 = xmlCode1;
          this.XmlCode2 = xmlCode2;
          this.XmlCode3 = xmlCode3;
          this.XmlStdMetric = xmlStdMetric;
          this.PageCount = pageCount;
          this.TotalWeighting = totalWeighting;
          this.NewItemsCount = newItemsCount;
        }
    }
      #endregion
      #region "Business Methods"

      /// <summary>
      /// Executes the Portfolio item temp update criteria command object using the supplied criteria
      /// </summary>
      /// <returns>PortfolioItemTempUpdateCriteriaPortfolioCommand object containing the results of executing the command object</returns>
      public static PortfolioItemTempUpdateCriteriaPortfolioCommand Execute(System.Guid resourceId, System.Guid portfolioId, int pageSize, string xmlPortfolioCategory, string xmlFiscalPeriod, string xmlCode1, string xmlCode2, string xmlCode3, string xmlStdMetric)
      {
          // CanExecuteCommand always returns true here, so this check never throws as written.
          if (!CanExecuteCommand())
              throw new System.Security.SecurityException("Not authorized to execute command");
          // All criteria are loaded into the command before the portal call because only the
          // serialized property values reach DataPortal_Execute.
          var cmd = new PortfolioItemTempUpdateCriteriaPortfolioCommand();
          cmd.CommandType = PortfolioItemTempUpdateCriteriaPortfolioCommandType.Execute;
            cmd.ResourceId = resourceId;
            cmd.PortfolioId = portfolioId;
            cmd.PageSize = pageSize;
            cmd.XmlPortfolioCategory = xmlPortfolioCategory;
            cmd.XmlFiscalPeriod = xmlFiscalPeriod;
            cmd.XmlCode1 = xmlCode1;
            cmd.XmlCode2 = xmlCode2;
            cmd.XmlCode3 = xmlCode3;
            cmd.XmlStdMetric = xmlStdMetric;

          // The command runs through the CSLA data portal, which may serialize it to the server
          // and back, so the returned instance is a different object from the one built here.
          // Callers must use the return value, not the local instance they built.
          cmd = DataPortal.Execute<PortfolioItemTempUpdateCriteriaPortfolioCommand>(cmd);
          return cmd;
      }
    #endregion
    #endregion

    #region "Data Access"

    /// <summary>
    /// Overriden. Transfers control to a command-specific method to execute the requested command using the supplied arguments
    /// </summary>
    protected override void DataPortal_Execute()
    {
      // Only the Execute command type is handled; any other value falls through and leaves
      // ExecuteResult unset.
      switch (CommandType)
      {
        case PortfolioItemTempUpdateCriteriaPortfolioCommandType.Execute:
          this.Execute_Execute();
          break;
      }

    }



    /// <summary>
    /// Creates a new instance of the Portfolio Item Temp Update Criteria Portfolio Command object.
    /// </summary>
    public PortfolioItemTempUpdateCriteriaPortfolioCommand()
    {
    }

    /// <summary>
    /// Executes the portfolio item temp update criteria command object.
    /// </summary>
    private void Execute_Execute()
    {
      var dbSQL = CPUtilities.CreateDatabase();
      // The parameter names below must match the stored procedure's parameters exactly.
      var dbCMD = CPUtilities.GetStoredProcCommand(dbSQL, "[dbo].[daPortfolio_PortfolioItemsTempUpdateFromPortfolio]");
      
      // ResourceId and PortfolioId are passed as given, including Guid.Empty; no check is made
      // that they are set.
      dbSQL.AddInParameter(dbCMD, "@ResourceId", DbType.Guid, ResourceId);
      dbSQL.AddInParameter(dbCMD, "@PortfolioId", DbType.Guid, PortfolioId);
      dbSQL.AddInParameter(dbCMD, "@PageSize", DbType.Int32, PageSize);
      dbSQL.AddInParameter(dbCMD, "@XmlPortfolioCategory", DbType.String, XmlPortfolioCategory);
      dbSQL.AddInParameter(dbCMD, "@XmlFiscalPeriod", DbType.String, XmlFiscalPeriod);
      dbSQL.AddInParameter(dbCMD, "@XmlCode1", DbType.String, XmlCode1);
      dbSQL.AddInParameter(dbCMD, "@XmlCode2", DbType.String, XmlCode2);
      dbSQL.AddInParameter(dbCMD, "@XmlCode3", DbType.String, XmlCode3);
      dbSQL.AddInParameter(dbCMD, "@XmlStdMetric", DbType.String, XmlStdMetric);

      // Defaults are kept when a result set is missing or empty: a page count of -1 marks that no
      // page count row came back, while weighting and new items stay 0. Callers can tell "no page
      // count" apart from a real zero only by the -1.
      int paramPageCount = -1;
      decimal paramTotalWeighting = 0;
      int paramNewItemsCount = 0;
      // The procedure is read as three result sets in a fixed order: page count, then total
      // weighting, then new items count, each from column 0 of the first row. Reordering the
      // result sets in the procedure would silently put values in the wrong fields, or fail the
      // typed reads.
      using (var dr = new CPSafeDataReader(dbSQL.ExecuteReader(dbCMD)))
      {
        // Only the first row of each result set is read; any further rows are ignored.
        if (dr.Read())
          paramPageCount = dr.GetInt32(0);
        // NextResult is checked before Read, so a procedure that returns fewer result sets leaves
        // the later values at their defaults instead of throwing.
        if (dr.NextResult() && dr.Read())
          paramTotalWeighting = dr.GetDecimal(0);
        if (dr.NextResult() && dr.Read())
          paramNewItemsCount = dr.GetInt32(0);
      }
      // The result echoes every input criterion alongside the three outputs, so the caller gets
      // back exactly the values that were sent to the procedure.
      this.ExecuteResult = new ExecuteResultObject (ResourceId, PortfolioId, PageSize, XmlPortfolioCategory, XmlFiscalPeriod, XmlCode1, XmlCode2, XmlCode3, XmlStdMetric, paramPageCount, paramTotalWeighting, paramNewItemsCount);
    }
    #endregion
  }
}

using System;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using System.Security.Principal;
using System.Security;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.CommandObjects
{
	/// <summary>
	/// Command Wrapper: PortfolioItemTempUpdateCriteriaSqlCommand.  (
	/// This is a Command Object that runs the 'PortfolioItemTempUpdateCriteriaSql'  stored procedure in the database.
	/// This file is recreated every time the CSLA objects are generated, so DO NOT EDIT IT.
	/// </summary>
	[Serializable()]  	public class PortfolioItemTempUpdateCriteriaSqlCommand : CPCommandBase<PortfolioItemTempUpdateCriteriaSqlCommand>
	{
		#region Command types
		public enum PortfolioItemTempUpdateCriteriaSqlCommandType
		{
			Execute,
		}
		#endregion

		#region Properties
            public static readonly PropertyInfo<PortfolioItemTempUpdateCriteriaSqlCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemTempUpdateCriteriaSqlCommandType>(c => c.CommandType);
            public PortfolioItemTempUpdateCriteriaSqlCommandType CommandType
            {
                get { return ReadProperty(CommandTypeProperty); }
                set { LoadProperty(CommandTypeProperty, value); }
            }
            
			/// <summary>
			/// Determines whether this instance can execute the command.
			/// </summary>
			/// <returns>
			///   <c>true</c> if this instance can execute the command; otherwise, <c>false</c>.
			/// </returns>
			public static bool CanExecuteCommand()
			{
				return true;
			}
			public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
			public System.Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}
		
			public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
			public System.Guid PortfolioId
			{
				get { return ReadProperty(PortfolioIdProperty); }
				set { LoadProperty(PortfolioIdProperty, value); }
			}
		
			public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
			public int PageSize
			{
				get { return ReadProperty(PageSizeProperty); }
				set { LoadProperty(PageSizeProperty, value); }
			}
		
			public static readonly PropertyInfo<bool> RollupProperty = RegisterProperty<bool>(c => c.Rollup);
			public bool Rollup
			{
				get { return ReadProperty(RollupProperty); }
				set { LoadProperty(RollupProperty, value); }
			}
		
			public static readonly PropertyInfo<System.Nullable<System.Guid>> FiscalPeriodProperty = RegisterProperty<System.Nullable<System.Guid>>(c => c.FiscalPeriod);
			public System.Nullable<System.Guid> FiscalPeriod
			{
				get { return ReadProperty(FiscalPeriodProperty); }
				set { LoadProperty(FiscalPeriodProperty, value); }
			}
		
			public static readonly PropertyInfo<String> SqlProperty = RegisterProperty<String>(c => c.Sql);
			public String Sql
			{
				get { return ReadProperty(SqlProperty); }
				set { LoadProperty(SqlProperty, value); }
			}

            public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
            public ExecuteResultObject ExecuteResult
            {
                get { return ReadProperty(ExecuteResultProperty); }
                set { LoadProperty(ExecuteResultProperty, value); }
            }
		#endregion

            public PortfolioItemTempUpdateCriteriaSqlCommand()
            { }

            #region Command methods


            /// <summary>
            /// Synchronously executes the 'PortfolioItemTempUpdateCriteriaSql'  at the database with
            /// the values of the properties of the instance.
            /// </summary>
            /// <returns>A new instance of the PortfolioItemTempUpdateCriteriaSqlCommand , updated to reflect any data returned from the
            /// store procedure.</returns>
            public static PortfolioItemTempUpdateCriteriaSqlCommand Execute(System.Guid resourceId, System.Guid portfolioId, int pageSize, bool rollup, System.Nullable<System.Guid> fiscalPeriod, String sql)
            {
                if (!PortfolioItemTempUpdateCriteriaSqlCommand.CanExecuteCommand())
                    throw new System.Security.SecurityException("Not authorized to execute command");
                  
                PortfolioItemTempUpdateCriteriaSqlCommand cmd = new PortfolioItemTempUpdateCriteriaSqlCommand();
                cmd.CommandType = PortfolioItemTempUpdateCriteriaSqlCommandType.Execute;
				cmd.ResourceId = resourceId;
				cmd.PortfolioId = portfolioId;
				cmd.PageSize = pageSize;
				cmd.Rollup = rollup;
				cmd.FiscalPeriod = fiscalPeriod;
				cmd.Sql = sql;
                
                return DataPortal.Execute<PortfolioItemTempUpdateCriteriaSqlCommand>(cmd);
            }
            #endregion

            #region Data Access - Commands

            /// <summary>
            /// Called by Csla on the data portal when the command is executed;
            /// runs the operation selected by CommandType.
            /// </summary>
            protected override void DataPortal_Execute()
            {
                switch (this.CommandType)
                {
                    case PortfolioItemTempUpdateCriteriaSqlCommandType.Execute:
                        Execute_Execute();
                        break;
                }
            }

            private void Execute_Execute()
            {
                SqlDatabase dbSql = CPUtilities.CreateDatabase();
                DbCommand cmd = CPUtilities.GetStoredProcCommand(dbSql, "[dbo].[daPortfolio_PortfolioItemsTempUpdateFromSql]");
                dbSql.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ResourceId);
                dbSql.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                dbSql.AddInParameter(cmd, "@PageSize", System.Data.DbType.Int32, PageSize);
                dbSql.AddInParameter(cmd, "@Rollup", System.Data.DbType.Boolean, Rollup);
                dbSql.AddInParameter(cmd, "@FiscalPeriod", System.Data.DbType.Guid, FiscalPeriod);
                dbSql.AddInParameter(cmd, "@Sql", System.Data.DbType.String, Sql);
                int pageCount = -1;
				decimal totalWeighting = 0;
				int newItemsCount = 0;
                using (CPSafeDataReader sdr = new CPSafeDataReader(dbSql.ExecuteReader(cmd)))
                {
                    if (sdr.Read())
                    {
						pageCount = sdr.GetInt32(0);
                    }

					if (sdr.NextResult() && sdr.Read())
					{
						totalWeighting = sdr.GetDecimal(0);
					}

					if (sdr.NextResult() && sdr.Read())
					{
						newItemsCount = sdr.GetInt32(0);
					}
				}


                ExecuteResult = new ExecuteResultObject(ResourceId, PortfolioId, PageSize, Rollup, FiscalPeriod, Sql, pageCount, totalWeighting, newItemsCount);
            }
            #endregion

		#region Nested Result Type

        [Serializable()]		public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
		{
			
			#region Properties

			public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
			public System.Guid ResourceId
			{
				get { return GetProperty(ResourceIdProperty); }
				private set	{ LoadProperty(ResourceIdProperty, value); }
			}
		
			public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
			public System.Guid PortfolioId
			{
				get { return GetProperty(PortfolioIdProperty); }
				private set	{ LoadProperty(PortfolioIdProperty, value); }
			}
		
			public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
			public int PageSize
			{
				get { return GetProperty(PageSizeProperty); }
				private set	{ LoadProperty(PageSizeProperty, value); }
			}
		
			public static readonly PropertyInfo<bool> RollupProperty = RegisterProperty<bool>(c => c.Rollup);
			public bool Rollup
			{
				get { return GetProperty(RollupProperty); }
				private set	{ LoadProperty(RollupProperty, value); }
			}
		
			public static readonly PropertyInfo<System.Nullable<System.Guid>> FiscalPeriodProperty = RegisterProperty<System.Nullable<System.Guid>>(c => c.FiscalPeriod);
			public System.Nullable<System.Guid> FiscalPeriod
			{
				get { return GetProperty(FiscalPeriodProperty); }
				private set	{ LoadProperty(FiscalPeriodProperty, value); }
			}
		
			public static readonly PropertyInfo<String> SqlProperty = RegisterProperty<String>(c => c.Sql);
			public String Sql
			{
				get { return GetProperty(SqlProperty); }
				private set	{ LoadProperty(SqlProperty, value); }
			}

			public static readonly PropertyInfo<int> PageCountProperty = RegisterProperty<int>(c => c.PageCount);
			public int PageCount
			{
				get { return GetProperty(PageCountProperty); }
				private set	{ LoadProperty(PageCountProperty, value); }
			}
			
			public static readonly PropertyInfo<decimal> TotalWeightingProperty = RegisterProperty<decimal>(c => c.TotalWeighting);
			public decimal TotalWeighting
			{
				get { return GetProperty(TotalWeightingProperty); }
				private set	{ LoadProperty(TotalWeightingProperty, value); }
			}
			
			public static readonly PropertyInfo<int> NewItemsCountProperty = RegisterProperty<int>(c => c.NewItemsCount);
			public int NewItemsCount
			{
				get { return GetProperty(NewItemsCountProperty); }
				private set	{ LoadProperty(NewItemsCountProperty, value); }
			}
			#endregion

		#region Constructor

			public ExecuteResultObject()
			{ /* Do nothing */ }

			public ExecuteResultObject(System.Guid resourceId, System.Guid portfolioId, int pageSize, bool rollup, System.Nullable<System.Guid> fiscalPeriod, String sql, int pageCount, decimal totalWeighting, int newItemsCount)
			{
				this.ResourceId = resourceId;
				this.PortfolioId = portfolioId;
				this.PageSize = pageSize;
				this.Rollup = rollup;
				this.FiscalPeriod = fiscalPeriod;
				this.Sql = sql;
				this.PageCount = pageCount;
				this.TotalWeighting = totalWeighting;
				this.NewItemsCount = newItemsCount;
			}

			#endregion
		}
		#endregion
	}
}

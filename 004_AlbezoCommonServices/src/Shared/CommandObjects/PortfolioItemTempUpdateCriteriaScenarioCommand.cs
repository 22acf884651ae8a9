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
	/// Command Wrapper: PortfolioItemTempUpdateCriteriaScenarioCommand.  (
	/// This is a Command Object that runs the 'PortfolioItemTempUpdateCriteriaScenario'  stored procedure in the database.
	/// This file is recreated every time the CSLA objects are generated, so DO NOT EDIT IT.
	/// </summary>
	[Serializable()]  	public class PortfolioItemTempUpdateCriteriaScenarioCommand : CPCommandBase<PortfolioItemTempUpdateCriteriaScenarioCommand>
	{
		#region Command types
		public enum PortfolioItemTempUpdateCriteriaScenarioCommandType
		{
			Execute,
		}
		#endregion

		#region Properties
            public static readonly PropertyInfo<PortfolioItemTempUpdateCriteriaScenarioCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemTempUpdateCriteriaScenarioCommandType>(c => c.CommandType);
            public PortfolioItemTempUpdateCriteriaScenarioCommandType CommandType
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
		
			public static readonly PropertyInfo<String> XmlScenarioProperty = RegisterProperty<String>(c => c.XmlScenario);
			public String XmlScenario
			{
				get { return ReadProperty(XmlScenarioProperty); }
				set { LoadProperty(XmlScenarioProperty, value); }
			}

            public static readonly PropertyInfo<String> XmlScenarioMemberProperty = RegisterProperty<String>(c => c.XmlScenarioMember);
            public String XmlScenarioMember
            {
                get { return ReadProperty(XmlScenarioMemberProperty); }
                set { LoadProperty(XmlScenarioMemberProperty, value); }
            }

            public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
            public ExecuteResultObject ExecuteResult
            {
                get { return ReadProperty(ExecuteResultProperty); }
                set { LoadProperty(ExecuteResultProperty, value); }
            }
		#endregion

            public PortfolioItemTempUpdateCriteriaScenarioCommand()
            { }

            #region Command methods


            /// <summary>
            /// Synchronously executes the 'PortfolioItemTempUpdateCriteriaScenario'  at the database with
            /// the values of the properties of the instance.
            /// </summary>
            /// <returns>A new instance of the PortfolioItemTempUpdateCriteriaScenarioCommand , updated to reflect any data returned from the
            /// store procedure.</returns>
            public static PortfolioItemTempUpdateCriteriaScenarioCommand Execute(System.Guid portfolioId, int pageSize, string xmlScenario, string xmlScenarioMember)
            {
                if (!PortfolioItemTempUpdateCriteriaScenarioCommand.CanExecuteCommand())
                    throw new System.Security.SecurityException("Not authorized to execute command");
                  
                PortfolioItemTempUpdateCriteriaScenarioCommand cmd = new PortfolioItemTempUpdateCriteriaScenarioCommand();
                cmd.CommandType = PortfolioItemTempUpdateCriteriaScenarioCommandType.Execute;
				cmd.PortfolioId = portfolioId;
				cmd.PageSize = pageSize;
				cmd.XmlScenario = xmlScenario;
				cmd.XmlScenarioMember = xmlScenarioMember;
                
                return DataPortal.Execute<PortfolioItemTempUpdateCriteriaScenarioCommand>(cmd);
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
                    case PortfolioItemTempUpdateCriteriaScenarioCommandType.Execute:
                        Execute_Execute();
                        break;
                }
            }

            private void Execute_Execute()
            {
                SqlDatabase dbSql = CPUtilities.CreateDatabase();
                DbCommand cmd = CPUtilities.GetStoredProcCommand(dbSql, "[dbo].[daPortfolio_PortfolioItemsTempUpdateFromScenario]");
                dbSql.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, PortfolioId);
                dbSql.AddInParameter(cmd, "@PageSize", System.Data.DbType.Int32, PageSize);
                dbSql.AddInParameter(cmd, "@XmlScenario", System.Data.DbType.String, XmlScenario);
                dbSql.AddInParameter(cmd, "@XmlScenarioMember", System.Data.DbType.String, XmlScenarioMember);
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


                ExecuteResult = new ExecuteResultObject(PortfolioId, PageSize, XmlScenario, XmlScenarioMember, pageCount, totalWeighting, newItemsCount);
            }
            #endregion

		#region Nested Result Type

        [Serializable()]		public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
		{
			
			#region Properties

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
		
			public static readonly PropertyInfo<String> XmlScenarioProperty = RegisterProperty<String>(c => c.XmlScenario);
			public String XmlScenario
			{
				get { return GetProperty(XmlScenarioProperty); }
				private set	{ LoadProperty(XmlScenarioProperty, value); }
			}

			public static readonly PropertyInfo<String> XmlScenarioMemberProperty = RegisterProperty<String>(c => c.XmlScenarioMember);
			public String XmlScenarioMember
			{
				get { return GetProperty(XmlScenarioMemberProperty); }
				private set	{ LoadProperty(XmlScenarioMemberProperty, value); }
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

			public ExecuteResultObject(System.Guid portfolioId, int pageSize, String xmlScenario, String xmlScenarioMember, int pageCount, decimal totalWeighting, int newItemsCount)
			{
				this.PortfolioId = portfolioId;
				this.PageSize = pageSize;
				this.XmlScenario = xmlScenario;
				this.XmlScenarioMember = xmlScenarioMember;
				this.PageCount = pageCount;
				this.TotalWeighting = totalWeighting;
				this.NewItemsCount = newItemsCount;
			}

			#endregion
		}
		#endregion
	}
}

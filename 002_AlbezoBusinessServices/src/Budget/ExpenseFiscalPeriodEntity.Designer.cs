#region "Code Smarter Designer Region"
// SMARTER SYSTEMS GENERATED CODE SECTION: DO NOT EDIT THIS REGION!
// !!! WARNING !!! - Anything you change in this designer region will be lost when regenerated. 
// To view the source properties and other information related to this business object open the 
// "ExpenseFiscalPeriodEntity.codesmarter" file and add a new entry, or modify an existing one to 
// generate new code for this business object.

namespace Albezo.BusinessServices.Budget
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using System.Text;
    using Albezo.CommonServices.Extensions;
    using Csla;
    using Csla.Core;
    using Csla.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.BO.Rules;
    using Microsoft.CSharp.RuntimeBinder;
         
	/// <summary>
	/// Budget expense values for a single fiscal period.
	/// </summary>
	[Serializable()]
	public class ExpenseFiscalPeriodEntity : CPBusinessBase<ExpenseFiscalPeriodEntity>
	{	
		#region "Static Constructor"

		public static readonly PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(p => p.BudgetId);
		public static readonly PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(p => p.RevisionId);
		public static readonly PropertyInfo<System.Guid> ProjectIdProperty = RegisterProperty<System.Guid>(p => p.ProjectId);
		public static readonly PropertyInfo<System.Guid> BudgetExpenseIdProperty = RegisterProperty<System.Guid>(c => c.BudgetExpenseId);
		public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(p => p.FPBillingOfficeId);
		public static readonly PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(p => p.FiscalYearId);
		public static readonly PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(p => p.FiscalPeriodId);
		public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);
		public static readonly PropertyInfo<decimal> UnitCostProperty = RegisterProperty<decimal>(c => c.UnitCost);
		public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(p => p.BillingAmount);
		public static readonly PropertyInfo<decimal> CostAmountProperty = RegisterProperty<decimal>(p => p.CostAmount);
		public static readonly PropertyInfo<bool> PastReplacedProperty = RegisterProperty<bool>(p => p.PastReplaced);
		public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
		#endregion

		#region "Properties"
      
      [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
      public System.Guid BudgetId
      {
         get
         {
            return GetProperty<System.Guid>(BudgetIdProperty);
         }
         set
         {
            SetProperty<System.Guid>(BudgetIdProperty, value);
         }
      }
		/// <summary>
		/// Revision Id
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public System.Guid RevisionId
		{
			get
			{
				return GetProperty<System.Guid>(RevisionIdProperty);
			}
			set
			{
				SetProperty<System.Guid>(RevisionIdProperty, value);
			}
		}
		/// <summary>
		/// Project Id
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public System.Guid ProjectId
		{
			get
			{
				return GetProperty<System.Guid>(ProjectIdProperty);
			}
			set
			{
				SetProperty<System.Guid>(ProjectIdProperty, value);
			}
		}
		/// <summary>
		/// Budget Expense Id
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public System.Guid BudgetExpenseId
		{
			get
			{
				return GetProperty<System.Guid>(BudgetExpenseIdProperty);
			}
			set
			{
				SetProperty<System.Guid>(BudgetExpenseIdProperty, value);
			}
		}
		/// <summary>
		/// Billing Office Id
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public System.Guid FPBillingOfficeId
		{
			get
			{
				return GetProperty<System.Guid>(FPBillingOfficeIdProperty);
			}
			set
			{
				SetProperty<System.Guid>(FPBillingOfficeIdProperty, value);
			}
		}
		/// <summary>
		/// Fiscal Year Id
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public System.Guid FiscalYearId
		{
			get
			{
				return GetProperty<System.Guid>(FiscalYearIdProperty);
			}
			set
			{
				SetProperty<System.Guid>(FiscalYearIdProperty, value);
			}
		}
		/// <summary>
		/// Fiscal Period Id
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public System.Guid FiscalPeriodId
		{
			get
			{
				return GetProperty<System.Guid>(FiscalPeriodIdProperty);
			}
			set
			{
				SetProperty<System.Guid>(FiscalPeriodIdProperty, value);
			}
		}
		/// <summary>
		/// Quantity
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public decimal Quantity
		{
			get
			{
				return GetProperty<decimal>(QuantityProperty);
			}
			set
			{
				SetProperty<decimal>(QuantityProperty, value);
			}
		}
		/// <summary>
		/// Unit Cost
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public decimal UnitCost
		{
			get
			{
				return GetProperty<decimal>(UnitCostProperty);
			}
			set
			{
				SetProperty<decimal>(UnitCostProperty, value);
			}
		}
		/// <summary>
		/// Billing Amount
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public decimal BillingAmount
		{
			get
			{
				return GetProperty<decimal>(BillingAmountProperty);
			}
			set
			{
				SetProperty<decimal>(BillingAmountProperty, value);
			}
		}
		/// <summary>
		/// Cost Amount
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public decimal CostAmount
		{
			get
			{
				return GetProperty<decimal>(CostAmountProperty);
			}
			set
			{
				SetProperty<decimal>(CostAmountProperty, value);
			}
		}
		/// <summary>
		/// PastReplaced
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public bool PastReplaced
		{
			get
			{
				return GetProperty<bool>(PastReplacedProperty);
			}
			set
			{
				SetProperty<bool>(PastReplacedProperty, value);
			}
		}
		/// <summary>
		/// ExchangeRate
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public decimal ExchangeRate
		{
			get
			{
				return GetProperty<decimal>(ExchangeRateProperty);
			}
			set
			{
				SetProperty<decimal>(ExchangeRateProperty, value);
			}
		}
		#endregion
        
		#region "Constructor"

		public ExpenseFiscalPeriodEntity()
		{
            DisableIEditableObject = true;
		}
		#endregion
        
		#region "Rules"

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes", Justification="Not Required")]
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
			var pageRefsList = new MobileList<string> { CPPageConstants.SystemWideResources, CPPageConstants.CommonResources };
			var metadataLoader = BusinessRulesLoaderCommand.Execute(pageRefsList, String.Empty);
			AddRules(metadataLoader.PageContent, metadataLoader.MetaData);
		}

		private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{            
		}
		#endregion
        
		#region "Factory Methods"

		/// <summary>
		/// Factory method. Creates a new <see cref="ExpenseFiscalPeriodEntity"/> object.
		/// </summary>
		/// <returns>A reference to the created <see cref="ExpenseFiscalPeriodEntity"/>.</returns>
		internal static ExpenseFiscalPeriodEntity GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ExpenseFiscalPeriodEntity>(reader);
		}
        
        #region "Initialize Field Value"

		protected void InitializeLists()
		{
		}
        #endregion
        
        #region "Data Access"

		[RunLocal()]
        protected void Child_Create(SingleCriteria<ExpenseFiscalPeriodEntity, ExpenseEntity> criteria)
		{
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty(BudgetExpenseIdProperty, criteria.Value.BudgetExpenseId);
			LoadProperty(BudgetIdProperty, criteria.Value.BudgetId);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads a <see cref="ExpenseFiscalPeriodEntity"/> object from the data reader.
		/// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
		{
			InitializeIdentityFields();
			InitializeLists();
			Fetch(reader);
			BusinessRules.CheckRules();
		}
        
		protected void Fetch(CPSafeDataReader reader)
		{
			// value properties
			LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
			LoadProperty(BudgetExpenseIdProperty, reader.GetGuid("BudgetExpenseId"));
			LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
			LoadProperty(QuantityProperty, reader.GetDecimal("Quantity"));
			LoadProperty(UnitCostProperty, reader.GetDecimal("Cost"));
			LoadProperty(BillingAmountProperty, reader.GetDecimal("BillingAmount"));
			LoadProperty(CostAmountProperty, reader.GetDecimal("CostAmount"));
			LoadProperty(PastReplacedProperty, Convert.ToBoolean(reader.GetValue("PastReplaced")));
			LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));

		}
		#endregion
        
		#region "DataPortal_XYZ"

		/// <summary>
		/// Inserts a new <see cref="ExpenseFiscalPeriodEntity"/> object in the database.
		/// </summary>
        protected void Child_Insert(DbTransaction tx)
		{
			var database = CPUtilities.CreateDatabase();
			var sqlCommand = new StringBuilder();

			sqlCommand.Append("INSERT INTO [~BudgetWrkExpFiscalPeriods] ");
			sqlCommand.Append("([BudgetId],[BudgetExpenseId],[FiscalPeriodId],[Quantity],[UnitCost],[BillingAmount],[CostAmount],[PastReplaced], [ExchangeRate]) ");
			sqlCommand.Append("VALUES(@BudgetId,@BudgetExpenseId,@FiscalPeriodId,@Quantity,@UnitCost,@BillingAmount,@CostAmount,0, @ExchangeRate) ");

			using (var command = CPUtilities.GetSqlStringCommand(database, TempDbUtility.ParseQueryForTempDb(sqlCommand.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty<Guid>(BudgetIdProperty), true)))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;
				database.AddInParameter(command, "@BudgetId", DbType.Guid, ReadProperty<System.Guid>(BudgetIdProperty));
				database.AddInParameter(command, "@BudgetExpenseId", DbType.Guid, ReadProperty<System.Guid>(BudgetExpenseIdProperty));
				database.AddInParameter(command, "@FiscalPeriodId", DbType.Guid, ReadProperty<System.Guid>(FiscalPeriodIdProperty));
				database.AddInParameter(command, "@Quantity", DbType.Decimal, ReadProperty<decimal>(QuantityProperty));
				database.AddInParameter(command, "@UnitCost", DbType.Decimal, ReadProperty<decimal>(UnitCostProperty));
				database.AddInParameter(command, "@BillingAmount", DbType.Decimal, ReadProperty<decimal>(BillingAmountProperty));
				database.AddInParameter(command, "@CostAmount", DbType.Decimal, ReadProperty<decimal>(CostAmountProperty));
				database.AddInParameter(command, "@ExchangeRate", DbType.Decimal, ReadProperty<decimal>(ExchangeRateProperty));

                    command.ExecuteNonQuery();
                
			}
		}

		/// <summary>
		/// Updates in the database all changes made to the <see cref="ExpenseFiscalPeriodEntity"/> object.
		/// </summary>
        protected void Child_Update(DbTransaction tx)
        {
			var database = CPUtilities.CreateDatabase();
			var sqlCommand = new StringBuilder();						
			sqlCommand.Append("UPDATE [~BudgetWrkExpFiscalPeriods] ");
			sqlCommand.Append("SET [Quantity] = @Quantity,[UnitCost] = @UnitCost,[BillingAmount] = @BillingAmount, ");
			sqlCommand.Append("[CostAmount] = @CostAmount,[PastReplaced] = @PastReplaced, [Exchangerate] = @Exchangerate  ");
			sqlCommand.Append("WHERE BudgetId = @BudgetId AND BudgetExpenseId = @BudgetExpenseId AND FiscalPeriodId = @FiscalPeriodId ");

			using (var command = CPUtilities.GetSqlStringCommand(database, TempDbUtility.ParseQueryForTempDb(sqlCommand.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty<Guid>(BudgetIdProperty), true)))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;
				database.AddInParameter(command, "@BudgetId", DbType.Guid, ReadProperty<System.Guid>(BudgetIdProperty));
				database.AddInParameter(command, "@BudgetExpenseId", DbType.Guid, ReadProperty<System.Guid>(BudgetExpenseIdProperty));
				database.AddInParameter(command, "@FiscalPeriodId", DbType.Guid, ReadProperty<System.Guid>(FiscalPeriodIdProperty));
				database.AddInParameter(command, "@Quantity", DbType.Decimal, ReadProperty<decimal>(QuantityProperty));
				database.AddInParameter(command, "@UnitCost", DbType.Decimal, ReadProperty<decimal>(UnitCostProperty));
				database.AddInParameter(command, "@BillingAmount", DbType.Decimal, ReadProperty<decimal>(BillingAmountProperty));
				database.AddInParameter(command, "@CostAmount", DbType.Decimal, ReadProperty<decimal>(CostAmountProperty));
				database.AddInParameter(command, "@PastReplaced", DbType.Boolean, ReadProperty<bool>(PastReplacedProperty));
				database.AddInParameter(command, "@ExchangeRate", DbType.Decimal, ReadProperty<decimal>(ExchangeRateProperty));

                command.ExecuteNonQuery();                
			}
            
        }

		protected void Child_DeleteSelf(DbTransaction tx)
		{
			var database = CPUtilities.CreateDatabase();
			var sqlCommand = new StringBuilder(512);       
			sqlCommand.Append("DELETE  FROM [~BudgetWrkExpFiscalPeriods] ");
			sqlCommand.Append("WHERE   BudgetExpenseId = @BudgetExpenseId  AND FiscalPeriodId = @FiscalPeriodId ");
			using (var command = CPUtilities.GetSqlStringCommand(database, TempDbUtility.ParseQueryForTempDb(sqlCommand.ToString(), new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), ReadProperty<Guid>(BudgetIdProperty), true)))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;
				database.AddInParameter(command, "@BudgetExpenseId", DbType.Guid, ReadProperty<System.Guid>(BudgetExpenseIdProperty));
				database.AddInParameter(command, "@FiscalPeriodId", DbType.Guid, ReadProperty<System.Guid>(FiscalPeriodIdProperty));

				command.ExecuteNonQuery();
			}
		}
		#endregion
		#endregion
	}
}
#endregion "Code Smarter Designer Region"

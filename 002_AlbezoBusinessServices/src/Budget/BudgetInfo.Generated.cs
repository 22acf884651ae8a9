using System;
using System.Data;
using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices.Budget;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices;


namespace Albezo.BusinessServices.Budget
{
	/// <summary>
	/// This is designed to pull the required budget data to be used by BudgetOverview.aspx
	/// </summary>
	/// <seealso cref="Albezo.CommonServices.BO.CPReadOnlyBase{Albezo.BusinessServices.Budget.BudgetInfo}" />
	[Serializable]
	public class BudgetInfo : CPReadOnlyBase<BudgetInfo>
	{
		/// <summary>
		/// Gets the budget identifier.
		/// </summary>
		/// <value>
		/// The budget identifier.
		/// </value>
		public System.Guid BudgetId
		{
			// Each read-only property returns only what Fetch loaded. No setter exists, so values
			// change only through another fetch.
			get { return GetProperty(BudgetIdProperty); }
		}
		/// <summary>
		/// The budget identifier property
		/// </summary>
		public static readonly Csla.PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(p => p.BudgetId);

		/// <summary>
		/// Gets the project identifier.
		/// </summary>
		/// <value>
		/// The project identifier.
		/// </value>
		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?> ProjectId
		{
			get { return GetProperty(ProjectIdProperty); }
		}
		/// <summary>
		/// The project identifier property
		/// </summary>
		public static readonly Csla.PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?>> ProjectIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?>>(c => c.ProjectId);

		/// <summary>
		/// Gets the revision identifier.
		/// </summary>
		/// <value>
		/// The revision identifier.
		/// </value>
		public System.Guid RevisionId
		{
			get { return GetProperty(RevisionIdProperty); }
		}
		/// <summary>
		/// The revision identifier property
		/// </summary>
		public static readonly Csla.PropertyInfo<System.Guid> RevisionIdProperty = RegisterProperty<System.Guid>(c => c.RevisionId);

		/// <summary>
		/// Gets the fp billing office identifier.
		/// </summary>
		/// <value>
		/// The fp billing office identifier.
		/// </value>
		public System.Guid FPBillingOfficeId
		{
			get { return GetProperty(FPBillingOfficeIdProperty); }
		}
		/// <summary>
		/// The fp billing office identifier property
		/// </summary>
		public static readonly Csla.PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);

		/// <summary>
		/// Gets the fiscal year identifier.
		/// </summary>
		/// <value>
		/// The fiscal year identifier.
		/// </value>
		public System.Guid FiscalYearId
		{
			get { return GetProperty(FiscalYearIdProperty); }
		}
		/// <summary>
		/// The fiscal year identifier property
		/// </summary>
		public static readonly Csla.PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(c => c.FiscalYearId);

		/// <summary>
		/// Gets the fiscal period identifier.
		/// </summary>
		/// <value>
		/// The fiscal period identifier.
		/// </value>
		public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?> FiscalPeriodId
		{
			get { return GetProperty(FiscalPeriodIdProperty); }
		}
		/// <summary>
		/// The fiscal period identifier property
		/// </summary>
		public static readonly Csla.PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?>> FiscalPeriodIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?>>(c => c.FiscalPeriodId);

		/// <summary>
		/// Gets the period.
		/// </summary>
		/// <value>
		/// The period.
		/// </value>
		public String Period
		{
			get { return GetProperty(PeriodProperty); }
		}
		/// <summary>
		/// The period property
		/// </summary>
		public static readonly Csla.PropertyInfo<String> PeriodProperty = RegisterProperty<String>(c => c.Period);

		/// <summary>
		/// Gets the type.
		/// </summary>
		/// <value>
		/// The type.
		/// </value>
		public Int32 Type
		{
			get { return GetProperty(TypeProperty); }
		}
		/// <summary>
		/// The type property
		/// </summary>
		public static readonly Csla.PropertyInfo<Int32> TypeProperty = RegisterProperty<Int32>(c => c.Type);

		/// <summary>
		/// Gets the total quantity.
		/// </summary>
		/// <value>
		/// The total quantity.
		/// </value>
		public Decimal TotalQuantity
		{
			get { return GetProperty(TotalQuantityProperty); }
		}
		/// <summary>
		/// The total quantity property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> TotalQuantityProperty = RegisterProperty<Decimal>(c => c.TotalQuantity);

		/// <summary>
		/// Gets the total billing amt.
		/// </summary>
		/// <value>
		/// The total billing amt.
		/// </value>
		public Decimal TotalBillingAmt
		{
			get { return GetProperty(TotalBillingAmtProperty); }
		}
		/// <summary>
		/// The total billing amt property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> TotalBillingAmtProperty = RegisterProperty<Decimal>(c => c.TotalBillingAmt);

		/// <summary>
		/// Gets the total cost amt.
		/// </summary>
		/// <value>
		/// The total cost amt.
		/// </value>
		public Decimal TotalCostAmt
		{
			get { return GetProperty(TotalCostAmtProperty); }
		}
		/// <summary>
		/// The total cost amt property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> TotalCostAmtProperty = RegisterProperty<Decimal>(c => c.TotalCostAmt);

		/// <summary>
		/// Gets the total margin.
		/// </summary>
		/// <value>
		/// The total margin.
		/// </value>
		public Decimal TotalMargin
		{
			get { return GetProperty(TotalMarginProperty); }
		}
		/// <summary>
		/// The total margin property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> TotalMarginProperty = RegisterProperty<Decimal>(c => c.TotalMargin);

		/// <summary>
		/// Gets the total margin percent.
		/// </summary>
		/// <value>
		/// The total margin percent.
		/// </value>
		public Decimal TotalMarginPercent
		{
			get { return GetProperty(TotalMarginPercentProperty); }
		}
		/// <summary>
		/// The total margin percent property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> TotalMarginPercentProperty = RegisterProperty<Decimal>(c => c.TotalMarginPercent);

		/// <summary>
		/// Gets the hid total quantity.
		/// </summary>
		/// <value>
		/// The hid total quantity.
		/// </value>
		public Decimal hidTotalQuantity
		{
			get { return GetProperty(hidTotalQuantityProperty); }
		}
		/// <summary>
		/// The hid total quantity property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> hidTotalQuantityProperty = RegisterProperty<Decimal>(c => c.hidTotalQuantity);

		/// <summary>
		/// Gets the hid total billing amt.
		/// </summary>
		/// <value>
		/// The hid total billing amt.
		/// </value>
		public Decimal hidTotalBillingAmt
		{
			get { return GetProperty(hidTotalBillingAmtProperty); }
		}
		/// <summary>
		/// The hid total billing amt property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> hidTotalBillingAmtProperty = RegisterProperty<Decimal>(c => c.hidTotalBillingAmt);

		/// <summary>
		/// Gets the hid total cost amt.
		/// </summary>
		/// <value>
		/// The hid total cost amt.
		/// </value>
		public Decimal hidTotalCostAmt
		{
			get { return GetProperty(hidTotalCostAmtProperty); }
		}
		/// <summary>
		/// The hid total cost amt property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> hidTotalCostAmtProperty = RegisterProperty<Decimal>(c => c.hidTotalCostAmt);

		/// <summary>
		/// Gets the hid total margin.
		/// </summary>
		/// <value>
		/// The hid total margin.
		/// </value>
		public Decimal hidTotalMargin
		{
			get { return GetProperty(hidTotalMarginProperty); }
		}
		/// <summary>
		/// The hid total margin property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> hidTotalMarginProperty = RegisterProperty<Decimal>(c => c.hidTotalMargin);

		/// <summary>
		/// Gets the hid total margin percent.
		/// </summary>
		/// <value>
		/// The hid total margin percent.
		/// </value>
		public Decimal hidTotalMarginPercent
		{
			get { return GetProperty(hidTotalMarginPercentProperty); }
		}
		/// <summary>
		/// The hid total margin percent property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> hidTotalMarginPercentProperty = RegisterProperty<Decimal>(c => c.hidTotalMarginPercent);

		/// <summary>
		/// Gets the start date.
		/// </summary>
		/// <value>
		/// The start date.
		/// </value>
		public Csla.SmartDate StartDate
		{
			get { return GetProperty(StartDateProperty); }
		}
		/// <summary>
		/// The start date property
		/// </summary>
		public static readonly Csla.PropertyInfo<Csla.SmartDate> StartDateProperty = RegisterProperty<Csla.SmartDate>(c => c.StartDate);

		/// <summary>
		/// Gets the end date.
		/// </summary>
		/// <value>
		/// The end date.
		/// </value>
		public Csla.SmartDate EndDate
		{
			get { return GetProperty(EndDateProperty); }
		}
		/// <summary>
		/// The end date property
		/// </summary>
		public static readonly Csla.PropertyInfo<Csla.SmartDate> EndDateProperty = RegisterProperty<Csla.SmartDate>(c => c.EndDate);

		/// <summary>
		/// Gets the hours in display unit.
		/// </summary>
		/// <value>
		/// The hours in display unit.
		/// </value>
		public Decimal HoursInDisplayUnit
		{
			get { return GetProperty(HoursInDisplayUnitProperty); }
		}
		/// <summary>
		/// The hours in display unit property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> HoursInDisplayUnitProperty = RegisterProperty<Decimal>(c => c.HoursInDisplayUnit);

		/// <summary>
		/// Gets the hid total hours in display unit.
		/// </summary>
		/// <value>
		/// The hid total hours in display unit.
		/// </value>
		public Decimal hidTotalHoursInDisplayUnit
		{
			get { return GetProperty(hidTotalHoursInDisplayUnitProperty); }
		}
		/// <summary>
		/// The hid total hours in display unit property
		/// </summary>
		public static readonly Csla.PropertyInfo<Decimal> hidTotalHoursInDisplayUnitProperty = RegisterProperty<Decimal>(c => c.hidTotalHoursInDisplayUnit);

		internal static BudgetInfo GetItem(CPSafeDataReader reader)
		{

			return Csla.DataPortal.FetchChild<BudgetInfo>(reader);
		}


		/// <summary>
		/// Child_s the fetch.
		/// </summary>
		/// <param name="reader">The reader.</param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			
			// Fields - 22 main fields
			Fetch(reader);
		}
		/// <summary>
		/// Fetches the specified reader.
		/// </summary>
		/// <param name="reader">The reader.</param>
		protected void Fetch(CPSafeDataReader reader)
		{
			// Column names must match what the summary worksheet procedure returns. A missing
			// column fails here, before any later property is loaded.
			LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
			// The project column is paired with its name column into one identity field, which
			// allows a row with no project.
			LoadProperty(ProjectIdProperty, reader.GetNullableIdentityField("ProjectId", "ProjectName"));
			LoadProperty(RevisionIdProperty, reader.GetGuid("RevisionId"));
			LoadProperty(FPBillingOfficeIdProperty, reader.GetGuid("FPBillingOfficeId"));
			LoadProperty(FiscalYearIdProperty, reader.GetGuid("FiscalYearId"));
			// The fiscal period is paired with the "Period" column, the same column the Period
			// property is named after. Period itself is never loaded in this method.
			LoadProperty(FiscalPeriodIdProperty, reader.GetNullableIdentityField("FiscalPeriodId", "Period"));
		
			// Type is read as text and parsed, so any column type that prints as a whole number is
			// accepted, whether int, smallint or a numeric string.
			int Type = 0;
			// A null or non-numeric value fails the parse and skips the load. Type then keeps its
			// default of 0, so 0 also stands for "no usable type".
			if(int.TryParse((reader.GetValue("Type")).ToString(),out Type))
			{
				LoadProperty(TypeProperty, Type);
			}
		
			// The decimal totals are copied as the procedure computed them. Nothing here
			// recalculates margin or margin percent from billing and cost.
			LoadProperty(TotalQuantityProperty, reader.GetDecimal("TotalQuantity"));
			LoadProperty(TotalBillingAmtProperty, reader.GetDecimal("TotalBillingAmt"));
			LoadProperty(TotalCostAmtProperty, reader.GetDecimal("TotalCostAmt"));
			LoadProperty(TotalMarginProperty, reader.GetDecimal("TotalMargin"));
			LoadProperty(TotalMarginPercentProperty, reader.GetDecimal("TotalMarginPercent"));
			// The hid-prefixed totals are loaded alongside the visible totals, from separate
			// columns of the same row.
			LoadProperty(hidTotalQuantityProperty, reader.GetDecimal("hidTotalQuantity"));
			LoadProperty(hidTotalBillingAmtProperty, reader.GetDecimal("hidTotalBillingAmt"));
			LoadProperty(hidTotalCostAmtProperty, reader.GetDecimal("hidTotalCostAmt"));
			LoadProperty(hidTotalMarginProperty, reader.GetDecimal("hidTotalMargin"));
			LoadProperty(hidTotalMarginPercentProperty, reader.GetDecimal("hidTotalMarginPercent"));
			// Hours arrive already converted to the display unit, which follows from the unit
			// passed to the procedure as @UnitUsed.
			LoadProperty(HoursInDisplayUnitProperty, reader.GetDecimal("HoursInDisplayUnit"));
			LoadProperty(hidTotalHoursInDisplayUnitProperty, reader.GetDecimal("hidTotalHoursInDisplayUnit"));

			// One SmartDate buffer is shared by both date reads. The end date parse writes into
			// the same instance that already holds the start date.
			SmartDate date = new SmartDate(SmartDate.EmptyValue.MinDate);
			// The date columns are lower-case here, unlike the other columns. A row whose value
			// does not parse leaves StartDate unloaded, at its default.
			if (SmartDate.TryParse((reader.GetValue("startdate")).ToString(), ref date))
			{
				LoadProperty(StartDateProperty, date);
			}
			// The end date is parsed independently of the start date. Either date can load without
			// the other.
			if (SmartDate.TryParse((reader.GetValue("enddate")).ToString(), ref date))
			{
				LoadProperty(EndDateProperty, date);
			}
		}
	}
}

/*
 * Loads the description and address fields of one work location into a read-only lookup list, for
 * use as a tooltip. GetWorkLocDefaultToolTip wraps the location id in the nested criteria class
 * and hands it to the CSLA data portal. The data portal then calls DataPortal_Fetch, which runs
 * one parameterized SQL query. Each row becomes a name/value pair whose key is the work location
 * id and whose value is a read-only Result holding the nine selected columns. The list is made
 * writable and its change notifications are muted only while it is being filled.
 */
namespace Albezo.CommonServices.Shared.NameValueLists;

using System;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

/// <summary>
/// ReadOnly NameValueListBase
/// Returns a list for WorkLocationDefaultTooltip.
/// </summary>
[Serializable()]
public class WorkLocDefaultToolTipNameValueList : CPNameValueListBase<Guid, WorkLocDefaultToolTipNameValueList.Result>
{

	#region Criteria
	#region	CriteriaGetWorkLocDefaultToolTip
	/// <summary>
	/// CriteriaGetWorkLocDefaultToolTip
	/// </summary>
	[Serializable()]
	protected internal class CriteriaGetWorkLocDefaultToolTip : CPCriteriaBase<CriteriaGetWorkLocDefaultToolTip>
	{

		#region Fields
		#region ParameterPropertyInfos
        /// <summary>
        /// Registers WorkLocationId as a CSLA managed property, so the value lives in the
        /// criteria's property store and is serialized with the criteria when it crosses the data
        /// portal.
        /// </summary>
        public static readonly Csla.PropertyInfo<System.Guid> worklocationIdProperty = RegisterProperty<System.Guid>(c => c.WorkLocationId);
		#endregion
		#endregion

		#region Properties
		#region	Parameter Properties

		/// <summary>
		/// Gets or sets the WorkLocationId.
		/// </summary>
		/// <value>The WorkLocationId.</value>
		internal System.Guid WorkLocationId
		{
            // ReadProperty and LoadProperty skip CSLA authorization and rule checks, which suits a
            // criteria object that only carries a parameter.
            get { return ReadProperty(worklocationIdProperty); }
            set { LoadProperty(worklocationIdProperty, value); }
		}
		#endregion
		#endregion

		#region	Constructors
		/// <summary>
		/// Initializes a new instance of the <see cref="CriteriaGetWorkLocDefaultToolTip"/> class.
		/// </summary>
		internal CriteriaGetWorkLocDefaultToolTip() { /* Require use of factory method */ }
		/// <summary>
		/// Initializes a new instance of the <see cref="CriteriaGetWorkLocDefaultToolTip"/> class.
		/// </summary>
		internal CriteriaGetWorkLocDefaultToolTip(System.Guid worklocationId)
		{
			// Used by GetWorkLocDefaultToolTip; the stored id is later bound as the
			// @WorkLocationId query parameter.
			this.WorkLocationId = worklocationId;
		}
		#endregion
	}
	#endregion
	#endregion

	#region Business Methods
	/// <summary>
	/// GetList
	/// </summary>
	/// <returns>WorkLocDefaultToolTipNameValueList</returns>
	public static WorkLocDefaultToolTipNameValueList GetList()
	{
		return Csla.DataPortal.Fetch<WorkLocDefaultToolTipNameValueList>();
	}

	/// <summary>
	/// Gets the work loc default tool tip.
	/// </summary>
	/// <param name="worklocationId">The worklocation id.</param>
	/// <returns>WorkLocDefaultToolTipNameValueList</returns>
	public static WorkLocDefaultToolTipNameValueList GetWorkLocDefaultToolTip(System.Guid worklocationId)
		{
			// The data portal picks DataPortal_Fetch(CriteriaGetWorkLocDefaultToolTip) by the
			// criteria's type. An id that matches no row gives an empty list, not an error.
			return Csla.DataPortal.Fetch<WorkLocDefaultToolTipNameValueList>(new CriteriaGetWorkLocDefaultToolTip(worklocationId));
		}
	#endregion

	#region Data Access


	/// <summary>
	/// Called when [fetch].
	/// </summary>
    protected void DataPortal_Fetch(CriteriaGetWorkLocDefaultToolTip criteria)
	{
		// Muting list-changed events keeps listeners from getting one notification per Add during
		// the load. Clearing IsReadOnly lets the Add calls below be accepted.
		this.RaiseListChangedEvents = false;
		this.IsReadOnly = false;
		SqlDatabase oDB = CPUtilities.CreateDatabase();
		StringBuilder sbSQL = new StringBuilder();
		// Each text column is wrapped in IsNull(..., ''), so the reader returns an empty string
		// instead of NULL. For example, a location with no second address line yields
		// WLAddressLine2 = "".
		sbSQL.Append("SELECT WL.WorkLocationId, IsNull(WL.Description, '') as Description, IsNull(WL.WLAddressLine1, '') as WLAddressLine1, ");
		sbSQL.Append("IsNull(WL.WLAddressLine2, '') as WLAddressLine2, IsNull(WL.WLAddressLine3, '') as WLAddressLine3, ");
		// WLProvince on WorkLocations holds a Province id. The query replaces it with P.Name, so
		// Result.WLProvince carries the province name, not the id.
		sbSQL.Append("IsNull(WL.WLCity, '') as WLCity, IsNull(P.Name,'') AS WLProvince, IsNull(WL.WLCountry, '') as WLCountry, ");
		// The LEFT OUTER JOIN keeps the work location even when its province id matches no
		// Province row; P.Name is then NULL and becomes ''. The NOLOCK hints read both tables
		// without taking shared locks.
		sbSQL.Append("IsNull(WL.WLPostal, '') as WLPostal FROM WorkLocations WL WITH (NOLOCK) LEFT OUTER JOIN Province P WITH (NOLOCK) ON WL.WLProvince = P.ProvinceId WHERE WL.WorkLocationId = @WorkLocationId");

		using (System.Data.Common.DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDB, sbSQL.ToString()))
		{
			// The id is passed as a typed Guid parameter rather than written into the SQL text.
			oDB.AddInParameter(oCommand, "@WorkLocationId", System.Data.DbType.Guid, criteria.WorkLocationId);

			// Both using blocks dispose the reader and the command even if reading throws.
			using (CPSafeDataReader dr = new CPSafeDataReader(oDB.ExecuteReader(oCommand)))
			{

				// Every returned row is added, so the list holds as many pairs as the query
				// returns.
				while (dr.Read())
				{
					// The work location id appears twice: as the pair's key and again inside the
					// Result value.
					this.Add(new NameValuePair(
						  dr.GetGuid("WorkLocationId"),
						  new Result(
														  dr.GetGuid("WorkLocationId"),
														  dr.GetString("Description"),
														  dr.GetString("WLAddressLine1"),
														  dr.GetString("WLAddressLine2"),
														  dr.GetString("WLAddressLine3"),
														  dr.GetString("WLCity"),
														  dr.GetString("WLProvince"),
														  dr.GetString("WLCountry"),
														  dr.GetString("WLPostal")
											)
							));
				}
			}
		}
		// Restored only after the loop, so callers receive a locked list. Notifications resume
		// from this point on.
		this.IsReadOnly = true;
		this.RaiseListChangedEvents = true;
	}

	#endregion

	#region nested Read Only SwitchableObject class
	/// <summary>
	/// Result
	/// </summary>
	[Serializable()]
	public class Result : CPReadOnlyBase<Result>
	{
		#region Properties

		/// <summary>
		/// WorkLocationId
		/// </summary>
		public System.Guid WorkLocationId
		{
            // GetProperty applies CSLA's read authorization, unlike ReadProperty. A caller denied
            // read access gets the type's default value rather than the loaded value.
            get { return GetProperty(WorkLocationIdProperty); }
            // The setter is private and only the nine-argument constructor calls it, so a Result's
            // values are fixed once it is built.
            private set { LoadProperty(WorkLocationIdProperty, value); }
		}

		/// <summary>
		/// Description
		/// </summary>
		public string Description
		{
            get { return GetProperty(DescriptionProperty); }
            private set { LoadProperty(DescriptionProperty, value); }
		}

		/// <summary>
		/// WLAddressLine1
		/// </summary>
		public string WLAddressLine1
		{
            get { return GetProperty(WLAddressLine1Property); }
            private set { LoadProperty(WLAddressLine1Property, value); }
		}

		/// <summary>
		/// WLAddressLine2
		/// </summary>
		public string WLAddressLine2
		{
            get { return GetProperty(WLAddressLine2Property); }
            private set { LoadProperty(WLAddressLine2Property, value); }
		}

		/// <summary>
		/// WLAddressLine3
		/// </summary>
		public string WLAddressLine3
		{
            get { return GetProperty(WLAddressLine3Property); }
            private set { LoadProperty(WLAddressLine3Property, value); }
		}

		/// <summary>
		/// WLCity
		/// </summary>
		public string WLCity
		{
            get { return GetProperty(WLCityProperty); }
            private set { LoadProperty(WLCityProperty, value); }
		}

		/// <summary>
		/// WLProvince
		/// </summary>
		public string WLProvince
		{
            get { return GetProperty(WLProvinceProperty); }
            private set { LoadProperty(WLProvinceProperty, value); }
		}

		/// <summary>
		/// WLCountry
		/// </summary>
		public string WLCountry
		{
            get { return GetProperty(WLCountryProperty); }
            private set { LoadProperty(WLCountryProperty, value); }
		}

		/// <summary>
		/// WLPostal
		/// </summary>
		public string WLPostal
		{
            get { return GetProperty(WLPostalProperty); }
            private set { LoadProperty(WLPostalProperty, value); }
		}

		#endregion

		#region PropertInfos
        /// <summary>
        /// These registrations back every property of Result. Each getter and setter must use its
        /// matching PropertyInfo, or the value is stored under a different field.
        /// </summary>
        public static readonly Csla.PropertyInfo<System.Guid> WorkLocationIdProperty = RegisterProperty<System.Guid>(c => c.WorkLocationId);
        public static readonly Csla.PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        public static readonly Csla.PropertyInfo<string> WLAddressLine1Property = RegisterProperty<string>(c => c.WLAddressLine1);
        public static readonly Csla.PropertyInfo<string> WLAddressLine2Property = RegisterProperty<string>(c => c.WLAddressLine2);
        public static readonly Csla.PropertyInfo<string> WLAddressLine3Property = RegisterProperty<string>(c => c.WLAddressLine3);
        public static readonly Csla.PropertyInfo<string> WLCityProperty = RegisterProperty<string>(c => c.WLCity);
        public static readonly Csla.PropertyInfo<string> WLProvinceProperty = RegisterProperty<string>(c => c.WLProvince);
        public static readonly Csla.PropertyInfo<string> WLCountryProperty = RegisterProperty<string>(c => c.WLCountry);
        public static readonly Csla.PropertyInfo<string> WLPostalProperty = RegisterProperty<string>(c => c.WLPostal);
		#endregion

		#region	Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="Result"/> class.
		/// </summary>
		public Result()
		{ /* Intentionally empty*/ }


		/// <summary>
		/// Initializes a new instance of the <see cref="Result"/> class.
		/// </summary>
		/// <param name="worklocationId">The worklocation id.</param>
		/// <param name="description">The description.</param>
		/// <param name="wladdressline1">The wladdressline 1.</param>
		/// <param name="wladdressline2">The wladdressline 2.</param>
		/// <param name="wladdressline3">The wladdressline 3.</param>
		/// <param name="wlcity">The wlcity.</param>
		/// <param name="wlprovince">The wlprovince.</param>
		/// <param name="wlcountry">The wlcountry.</param>
		/// <param name="wlpostal">The wlpostal.</param>
		public Result(System.Guid worklocationId,
								string description,
								string wladdressline1,
								string wladdressline2,
								string wladdressline3,
								string wlcity,
								string wlprovince,
								string wlcountry,
								string wlpostal)
		{
			// Arguments arrive in the same order as the reader columns in DataPortal_Fetch. Adding
			// a column means keeping the query, this constructor and that call aligned.
			this.WorkLocationId = worklocationId;
			this.Description = description;
			this.WLAddressLine1 = wladdressline1;
			this.WLAddressLine2 = wladdressline2;
			this.WLAddressLine3 = wladdressline3;
			this.WLCity = wlcity;
			this.WLProvince = wlprovince;
			this.WLCountry = wlcountry;
			this.WLPostal = wlpostal;
		}


		#endregion
	}


	#endregion
}

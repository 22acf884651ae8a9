/*
 * Loads the saved views that one resource may use, keyed by each view's Guid in string form. Each
 * value is a Result holding the view's name, flags, owner, period cap and entity. GetList wraps
 * the entity, resource and worksheet flag in a CriteriaView and passes it to the CSLA data portal,
 * which runs DataPortal_Fetch. The fetch builds a parameterized SQL query on TblView and
 * left-joins tblDefaultView to mark the resource's default view. It adds one pair per row in name
 * order. The worksheet flag replaces the single-entity filter with a fixed Task and TaskAssignment
 * filter.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	#region Business Methods

	/// <summary>
	/// Keys are strings rather than Guids, and Result.ViewId holds the same string.
	/// </summary>
	[Serializable()]
	public class TblViewNameValueList : CPNameValueListBase<string, TblViewNameValueList.Result>
	{
		#region Factory Methods

		/// <summary>
		/// Get View List
		/// </summary>
		/// <param name="Entity">entity</param>
		/// <param name="ResourceId">resourceId</param>
		/// <param name="isPPW">whether the views of the project planning worksheet are requested</param>
		/// <returns>return view list object of TblViewNameValueList type</returns>
		public static TblViewNameValueList GetList(AlbezoEntity Entity, Guid ResourceId, bool isPPW = false)
		{
			// isPPW defaults to false, so a call with two arguments gets the single-entity query.
			return DataPortal.Fetch<TblViewNameValueList>(new CriteriaView(Entity, ResourceId, isPPW));
		}

		#endregion

		#region Data Access
		/// <summary>
		/// Unlocks the read-only list for loading and relocks it at the end; list change events
		/// stay off while the rows are added.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaView criteria)
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;

			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbReporting = CPUtilities.CreateDatabase();

			StringBuilder strBuilder = new StringBuilder(512);
			// Default is a bit taken from the outer join: if tblDefaultView has a row for this
			// entity, view and resource, td.Entity is not null and Default is 1. For example, a
			// view V with no default row for resource R gives Default 0 for R.
			strBuilder.Append("SELECT tv.ViewId, tv.Name, tv.Shared, CASE WHEN td.Entity IS NULL THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END as 'Default' ");
			strBuilder.Append(", tv.SystemDefined, tv.MaxPeriods, tv.CreatedBy, tv.Entity ");
			strBuilder.Append("FROM TblView tv WITH (NOLOCK) ");
			// The resource condition sits in the join rather than the WHERE clause, so views with
			// no default row are kept and not dropped.
			strBuilder.Append("LEFT OUTER JOIN tblDefaultView td WITH (NOLOCK) on tv.Entity=td.Entity and tv.ViewId=td.ViewId and td.ResourceId=@ResourceId ");
			// In the worksheet case the entity argument is ignored and Task and TaskAssignment
			// views come back together, which is why each Result carries its own Entity.
			if (criteria.ProjectPlanningWorksheet)
			{
				strBuilder.Append("WHERE tv.Entity IN ('Task', 'TaskAssignment') ");
			}
			else
			{
				strBuilder.Append("WHERE tv.Entity=@Entity ");
			}
			// A view is returned if the resource owns it, if it is shared, or if it is system
			// defined; any one of these is enough. Rows are sorted by name.
			strBuilder.Append("AND (tv.ResourceId=@ResourceId OR tv.Shared=0x1 OR tv.SystemDefined=0x1) order by tv.Name");

			using (DbCommand objCommand = CPUtilities.GetSqlStringCommand(dbReporting, strBuilder.ToString()))
			{
				// @Entity is bound only in the branch whose query text refers to it.
				if (!criteria.ProjectPlanningWorksheet)
				{
					// The enum is sent as its name through ToString, and that name is what
					// tv.Entity is compared with.
					dbReporting.AddInParameter(objCommand, "@Entity", DbType.String, criteria.Entity.ToString());
				}
				
				// @ResourceId appears twice in the query, in the join and in the visibility
				// filter, but it is bound only once.
				dbReporting.AddInParameter(objCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

				using (CPSafeDataReader dr = new CPSafeDataReader(dbReporting.ExecuteReader(objCommand)))
				{
					while (dr.Read())
					{
						// ViewId is read twice so the key and Result.ViewId get the same string;
						// MaxPeriods is read with GetByte to match the byte property on Result.
						Add(new NameValuePair(dr.GetGuid("ViewId").ToString(), new Result(dr.GetGuid("ViewId").ToString(),
							dr.GetString("Name"), dr.GetBoolean("Shared"), dr.GetBoolean("Default"), dr.GetBoolean("SystemDefined"), 
							dr.GetGuid("CreatedBy"), dr.GetByte("MaxPeriods"), dr.GetString("Entity"))));
					}
				}
			}

			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}


		#endregion

		#region Constructor

		/// <summary>
		/// The data portal needs this public parameterless constructor to create the list before it
		/// fetches.
		/// </summary>
		public TblViewNameValueList() {}

		#endregion //Constructor

		#region Child Classes

		/// <summary>
		/// Criteria
		/// </summary>
		[Serializable()]
		protected internal class CriteriaView : CPCriteriaBase<CriteriaView>
		{
			/// <summary>
			/// Entity stays an enum in the criteria and is turned into text only when it is bound
			/// in the fetch.
			/// </summary>
			internal static PropertyInfo<AlbezoEntity> EntityProperty = RegisterProperty<AlbezoEntity>(c => c.Entity);
			internal AlbezoEntity Entity
			{
				get { return ReadProperty(EntityProperty); }
				set { LoadProperty(EntityProperty, value); }
			}

			internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			internal static PropertyInfo<bool> ProjectPlanningWorksheetProperty = RegisterProperty<bool>(c => c.ProjectPlanningWorksheet);
			internal bool ProjectPlanningWorksheet
			{
				get { return ReadProperty(ProjectPlanningWorksheetProperty); }
				set { LoadProperty(ProjectPlanningWorksheetProperty, value); }
			}


			/// <summary>
			/// Stores the factory arguments without checking them.
			/// </summary>
			internal CriteriaView(AlbezoEntity entity, Guid resourceId, bool isPPW)
			{
				Entity = entity;
				ResourceId = resourceId;
				ProjectPlanningWorksheet = isPPW;
			}
		}

		/// <summary>
		/// Result
		/// </summary>
		[Serializable]
		public class Result : CPReadOnlyBase<Result>
		{
			#region Business Methods

			/// <summary>
			/// View Id as string; avoids GUID casting issues
			/// </summary>
			public static readonly PropertyInfo<string> ViewIdProperty = RegisterProperty<string>(c => c.ViewId);
			public string ViewId
			{
				get { return GetProperty(ViewIdProperty); }
				private set { LoadProperty(ViewIdProperty, value); }
			}

			/// <summary>
			/// Name of the report
			/// </summary>
			public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
			public string Name
			{
				get { return GetProperty(NameProperty); }
				private set { LoadProperty(NameProperty, value); }
			}

			/// <summary>
			/// Shared flag: is the view sharable?
			/// </summary>
			public static readonly PropertyInfo<bool> SharedProperty = RegisterProperty<bool>(c => c.Shared);
			public bool Shared
			{
				get { return GetProperty(SharedProperty); }
				private set { LoadProperty(SharedProperty, value); }
			}

			/// <summary>
			/// Whether the view is the default view for that entity
			/// </summary>
			public static readonly PropertyInfo<bool> DefaultViewProperty = RegisterProperty<bool>(c => c.DefaultView);
			public bool DefaultView
			{
				get { return GetProperty(DefaultViewProperty); }
				private set { LoadProperty(DefaultViewProperty, value); }
			}

			/// <summary>
			/// Whether the report is system defined (Non-OOTB reports are not system defined)
			/// </summary>
			public static readonly PropertyInfo<bool> SystemDefinedProperty = RegisterProperty<bool>(c => c.SystemDefined);
			public bool SystemDefined
			{
				get { return GetProperty(SystemDefinedProperty); }
				private set { LoadProperty(SystemDefinedProperty, value); }
			}

			/// <summary>
			/// The resource id of the person who created the view
			/// </summary>
			public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
			public Guid CreatedBy
			{
				get { return GetProperty(CreatedByProperty); }
				private set { LoadProperty(CreatedByProperty, value); }
			}

			/// <summary>
			/// The max number of periods that can be selected on the view screen
			/// </summary>
			public static readonly PropertyInfo<byte> MaxPeriodsProperty = RegisterProperty<byte>(c => c.MaxPeriods);
			public byte MaxPeriods
			{
				get { return GetProperty(MaxPeriodsProperty); }
				private set { LoadProperty(MaxPeriodsProperty, value); }
			}

			public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
			public string Entity
			{
				get { return GetProperty(EntityProperty); }
				private set { LoadProperty(EntityProperty, value); }
			}
			#endregion //Business Methods

			#region Constructors

			/// <summary>
			/// Constructor 
			/// </summary>
			public Result()
			{
			}

			/// <summary>
			/// Result constructor
			/// </summary>
			/// <param name="viewId">viewId</param>
			/// <param name="name">name</param>
			/// <param name="shared">shared</param>
			/// <param name="bDefault">bDefault</param>
			/// <param name="systemDefined">systemDefined</param>
			/// <param name="createdBy">createdBy</param>			
			/// <param name="maxPeriod">maxPeriod</param>
			/// <param name="entity">entity</param>			
			public Result(string viewId, string name, bool shared, bool bDefault, bool systemDefined, Guid createdBy,
				byte maxPeriod, string entity)
			{
				// This constructor is the only place values are set; the setters are private and
				// use LoadProperty, so consumers cannot change a Result.
				ViewId = viewId;
				Name = name;
				Shared = shared;
				DefaultView = bDefault;
				SystemDefined = systemDefined;
				CreatedBy = createdBy;
				MaxPeriods = maxPeriod;
				Entity = entity;
			}

			#endregion //Constructors
		}

		#endregion //Child Classes
	}

	#endregion //Business Methods
}

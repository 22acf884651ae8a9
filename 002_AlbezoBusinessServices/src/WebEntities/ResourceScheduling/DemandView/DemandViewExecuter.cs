/*
 * Builds the rows of a resource demand view from SQL work tables and hands them to a grouping
 * step. ExecuteViewAsync keeps the caller's resource id and view in fields, then queues SQL text
 * in _queries. That text is a constants block, an optional insert of placeholder rows for
 * resources with no demand, and the item query with the view's columns. GetEntities runs the whole
 * batch as one command and reads three result sets in order: create access per resource, daily
 * effort per item, and item rows. The items are then merged with extra attributes, sorted by the
 * view's order columns and grouped by the group info executer.
 */
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandViewData;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;
using Albezo.WebApi.Models.Task;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Common.Utility;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
	/// <summary>
	/// Holds per-call state in fields (_view, _resourceId, _queries, _createAccess), which
	/// ExecuteViewAsync sets before the private methods that read them run.
	/// </summary>
	public class DemandViewExecuter : IDemandViewExecuter
	{
		#region Private Constants

		private const string Ascending = "ASC";

		private const string ConstantsQuery = @"
SET NOCOUNT ON;
DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
";

		private const string Descending = "DESC";

		/// <summary>
		/// Produces three result sets, and the readers in GetEntities depend on their order. {0} is
		/// filled by GetViewColumns. DemandDate is returned as a day count from the settings
		/// OffsetDate, so a demand five days after it reads as 5. The final DELETE removes the
		/// placeholder rows (EntityType '') queued by PopulateNoDemandDataQuery, after they have
		/// already been selected.
		/// </summary>
		private const string GetItemData = @"
DECLARE @OffsetDate DATE =
(
    SELECT OffsetDate
    FROM [~RSWSettings] WITH (NOLOCK)
);

SELECT rd.ResourceId, rd.CreateAccess
FROM [~DemandResources] rd WITH (NOLOCK);

SELECT rd.Id,
       DATEDIFF(dd, @OffsetDate, rdd.DemandDate) DemandDate,
       rdd.Effort
FROM [~ResourceDemandItems] rd WITH (NOLOCK)
INNER JOIN [~ResourceDemandDailyDistribution] rdd WITH (NOLOCK) ON rd.Item_Name_Id = rdd.EntityId
ORDER BY Id,
         DemandDate; 

SELECT Id,
       GroupId,
       UserAction,
       TaskId,
       Resource_Name_Id AS ResourceId,
       {0}
FROM 
(
    SELECT rdi.*, ISNULL(r.RequestType, '') RequestType, ISNULL(bo.BillingOfficeId, @NullId) BillingOfficeId
    FROM [~ResourceDemandItems] rdi WITH (NOLOCK)
    LEFT OUTER JOIN Request r WITH (NOLOCK) ON r.RequestId = rdi.Entity_Name_Id AND rdi.EntityType ='REQ'
    LEFT OUTER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = rdi.Entity_Name_Id AND rdi.EntityType = 'ENG'
    LEFT OUTER JOIN BillingOffice bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId
) t
ORDER BY Item_Name;

DELETE [~ResourceDemandItems]
WHERE EntityType = '';
";

		/// <summary>
		/// Always appended after the view's own columns, because PopulateItemsData reads these
		/// names directly, whatever columns the view shows.
		/// </summary>
		private const string RequiredColumns = @"
Item_Name_Id, Item_Name, [EntityType] ItemType, Item_PlannedStart, Item_PlannedFinish, Item_PlannedHours,
[Entity_Name_Id] ParentId, Item_LoadingMethodId, Item_LoadingMethod, CurrentFPDate, Duration, EditAccess, DeleteAccess, 
[OriginalItem_Name_Id] OriginalEntityId, Item_PastActualHours, Item_PastActualStart, Item_PastActualFinish, AllowSoftBooking, Item_ResourceRequestNumber_Id ResourceRequestId,
Item_Committed, RequestType, BillingOfficeId,Entity_Billable,Task_Billable
";

		#endregion Private Constants

		#region Private Fields

		private readonly IConnectionProvider _connectionProvider;

		private readonly IDemandViewDataExecuter _demandViewDataExecuter;

		private readonly IDemandViewGroupInfoExecuter _demandViewGroupInfoExecuter;

		/// <summary>
		/// Cleared and rebuilt on every ExecuteViewAsync call, then joined with newlines into a
		/// single command.
		/// </summary>
		private readonly List<string> _queries = new List<string>();

		/// <summary>
		/// Maps a resource id to its single create-access byte. It is filled from the first result
		/// set and read by PopulateItemsData and by the grouping step.
		/// </summary>
		private IDictionary<Guid, byte> _createAccess;

		private bool _forceExecution;

		private Guid _resourceId;

		private DemandViewModel _view;

		#endregion Private Fields

		#region Public Constructors

		public DemandViewExecuter(IConnectionProvider connectionProvider, IDemandViewDataExecuter demandViewDataExecuter, IDemandViewGroupInfoExecuter demandViewGroupInfoExecuter)
		{
			connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
			demandViewDataExecuter.ArgumentIsNotNull(nameof(demandViewDataExecuter));
			demandViewGroupInfoExecuter.ArgumentIsNotNull(nameof(demandViewGroupInfoExecuter));

			_connectionProvider = connectionProvider;
			_demandViewDataExecuter = demandViewDataExecuter;
			_demandViewGroupInfoExecuter = demandViewGroupInfoExecuter;
		}

		#endregion Public Constructors

		#region Public Methods

		/// <summary>
		/// Order matters: the queries must be prepared before GetEntities, and GetEntities must run
		/// before both merges because it fills _createAccess and the entity list. If the grouping
		/// step returns null, an empty list is returned.
		/// </summary>
		public async Task<IEnumerable<ResourceDemandModel>> ExecuteViewAsync(IExecutionContext executionContext, DemandViewModel demandViewModel, bool forceExecution = false)
		{
			executionContext.ArgumentIsNotNull(nameof(executionContext));
			demandViewModel.ArgumentIsNotNull(nameof(demandViewModel));

			_resourceId = executionContext.ResourceId;
			_view = demandViewModel;
			_forceExecution = forceExecution;
			PrepareAndPopulateEnvironmentQueries();
			var entities = GetEntities();
			var entitiesAttributes = await _demandViewDataExecuter.GetAsync(executionContext, demandViewModel, entities);
			MergeAttributes(entities, entitiesAttributes);

			// Takes one representative entity per distinct ResourceId string, so resource
			// attributes are fetched once per resource, not once per demand item.
			var resourcesAttributes = await _demandViewDataExecuter.GetResourceAsync(executionContext,
			demandViewModel, entities.GroupBy(x => x.Attributes["ResourceId"].ToString()).Select(g => g.First()).ToList()); ;
			MergeResourceAttributes(entities, resourcesAttributes);

			//Ordering the entities based on column `OrderBy` attribute. 
			entities = entities.AsQueryable().Sort(_view.Columns.Where(c => !c.IsHidden && c.OrderBy != null && (c.OrderBy.Equals(Ascending, StringComparison.OrdinalIgnoreCase) ||
				c.OrderBy.Equals(Descending, StringComparison.OrdinalIgnoreCase))).OrderBy(c => c.Order));

			//Determines if the grouping is turned on or off. 
			//If on, sets the group information and returns the item grouped up by the most top level group by column information set. 
			var demandModel = _demandViewGroupInfoExecuter.ExecuteGroupInfomation(executionContext, _view, entities, _createAccess);
			// A null result from the grouping step becomes an empty list, so callers never receive
			// null.
			return demandModel?.Children ?? new List<ResourceDemandModel>();
		}

		#endregion Public Methods

		#region Private Methods

		/// <summary>
		/// DataTable.Load consumes the current result set and moves the reader to the next one,
		/// which lets later readers continue from there. Single() expects each CreateAccess value
		/// to be exactly one byte and throws otherwise. ToDictionary throws if a ResourceId appears
		/// twice.
		/// </summary>
		private static IDictionary<Guid, byte> GetCreateAccessByResource(IDataReader reader)
		{
			using (var table = new DataTable())
			{
				table.Load(reader);

				return table.AsEnumerable().ToDictionary(x => x.Field<Guid>("ResourceId"), x => x.Field<byte[]>("CreateAccess").Single());
			}
		}

		/// <summary>
		/// Groups effort rows by item ID. The SQL orders them by Id and DemandDate, so each list is
		/// in date order. As in GetCreateAccessByResource, loading the table leaves the reader on
		/// the item result set.
		/// </summary>
		private static IDictionary<int, List<EffortDistributionModel>> GetDemandEffort(IDataReader reader)
		{
			using (var table = new DataTable())
			{
				table.Load(reader);

				var demandEffortDictionary = table.AsEnumerable().ToLookup(x => x.Field<int>("ID"), y => new EffortDistributionModel
				{
					Effort = y.Field<decimal>("Effort"),
					OffsetDate = y.Field<int>("DemandDate")
				})
				.ToDictionary(x => x.Key, x => x.ToList());

				return demandEffortDictionary;
			}
		}

		private IEnumerable<ResourceDemandModel> GetEntities()
		{
			_queries.Add(string.Format(GetItemData, GetViewColumns()));

			// Suppress runs the query outside any ambient transaction. The reader stays open only
			// inside these usings, and PopulateItemsData builds a complete List, so no deferred
			// read outlives the connection.
			using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
			using (var connection = _connectionProvider.GetConnection())
			using (var reader = connection.ExecuteReader(string.Join(Environment.NewLine, _queries).ParseQueryForTempDb(_resourceId, AlbezoEntity.ResourceDemandAndSchedulingWorkarea, true)))
			{
				// These two calls must stay in this order to match the result set order in
				// GetItemData.
				_createAccess = GetCreateAccessByResource(reader);
				var demandEffort = GetDemandEffort(reader);

				return PopulateItemsData(reader, demandEffort);
			}
		}

		#region Get Item Data

		/// <summary>
		/// When the view has no visible, non-UDF, provider-less column other than Item Name, only
		/// the required columns are selected.
		/// </summary>
		private string GetViewColumns()
		{
			if (!_view.Columns.Where(c =>
				!c.IsHidden
				&& !c.IsUDF
				&& c.ColumnProviders == null
				&& !(c.EntityLevel.Equals("Item", StringComparison.Ordinal)
				&& c.AliasName.Equals("Name", StringComparison.Ordinal))).Any())
				return RequiredColumns;


			// Example: EntityLevel "Resource", AliasName "Workgroup", type uniqueidentifier gives
			// "[Resource_Workgroup],[Resource_Workgroup_Id]". Any "]" is doubled so the name stays
			// inside its brackets.
			string GetColumnName(DemandViewColumnModel column)
			{
				var columnName = $"{column.EntityLevel}_{column.AliasName}".Replace("]", "]]");
				return $"[{columnName}]" + (column.DataType.Equals("uniqueidentifier", StringComparison.Ordinal) ? $",[{columnName}_Id]" : string.Empty);
			}

			return string.Join(",", _view.Columns
				.Where(c => !c.IsHidden && !c.IsUDF
				&& c.ColumnProviders == null && !(c.EntityLevel.Equals("Item", StringComparison.Ordinal) && c.AliasName.Equals("Name", StringComparison.Ordinal))).
				Select(GetColumnName)) + ", " + RequiredColumns;
		}

		/// <summary>
		/// Works on entities matched by EntityId. Each matched entity's Attributes is replaced in
		/// place with the union of both dictionaries. A key present in both with different values
		/// makes ToDictionary throw. Entities with no match keep their attributes but are left out
		/// of the returned list.
		/// </summary>
		private IEnumerable<ResourceDemandModel> MergeAttributes(IEnumerable<ResourceDemandModel> entities, IEnumerable<ResourceDemandModel> entitiesAttributes)
		{
			if (!entitiesAttributes.Any())
				return entities;

			return entities.Join(entitiesAttributes, e => e.EntityId, ea => ea.EntityId, (e, ea) =>
			{
				// Union compares whole key/value pairs, so identical pairs collapse into one and
				// only conflicting keys reach ToDictionary as duplicates.
				e.Attributes = e.Attributes.Union(ea.Attributes).ToDictionary(z => z.Key, z => z.Value);

				return e;
			}).ToList();
		}

		/// <summary>
		/// Copies every attribute of each resource onto all entities whose ResourceId Guid equals
		/// that resource's EntityId. Add throws if an entity already has a key of the same name.
		/// </summary>
		private void MergeResourceAttributes(IEnumerable<ResourceDemandModel> entities, IEnumerable<ResourceDemandModel> resourcesAttributes)
		{
			if (!resourcesAttributes.Any())
				return;


			resourcesAttributes.ForEach(r =>
			  entities.Where(y => (Guid)y.Attributes["ResourceId"] == (r.EntityId))
			  .ForEach(e =>
			  {
				  foreach (var pair in r.Attributes)
				  {
					  e.Attributes.Add(pair.Key, pair.Value);
				  }
			  }
			  ));
		}

		/// <summary>
		/// Builds one model per item row. Attributes come first from the view's columns, then from
		/// fixed columns. Many fixed columns are added only when the view did not already add them,
		/// because Add throws on an existing key.
		/// </summary>
		private IEnumerable<ResourceDemandModel> PopulateItemsData(IDataReader reader, IDictionary<int, List<EffortDistributionModel>> demandEffort)
		{
			var entities = new List<ResourceDemandModel>();
			// Keys are EntityLevel_AliasName, matching the column names GetViewColumns selected,
			// paired with the column's data type.
			var columnNamesAndTypes = _view.Columns.Where(x => (x.ColumnProviders == null) && !x.IsUDF && !x.IsHidden)
				.Select(x => new Tuple<string, string>(x.EntityLevel + "_" + x.AliasName, x.DataType)).ToList();

			//Loop through the reader to populate Entity, Task, Subtask, and Dependency info. 
			//Reader is open until all entities have been populated. 
			while (reader.Read())
			{
				var id = (int)reader["ID"];

				var resourceDemandModel = new ResourceDemandModel
				{
					Id = id,
					EntityId = (Guid)reader["Item_Name_Id"],
					Attributes = new Dictionary<string, object> { { "Name", (string)reader["Item_Name"] } },
					EffortDistributions = demandEffort.TryGetValue(id, out List<EffortDistributionModel> effortDistributions)
						? effortDistributions
						: new List<EffortDistributionModel>()
				};

				// A uniqueidentifier column is added only when both its name and its _Id value are
				// non-null. Its value becomes a one-element list of IdentityModel<Guid>. Other
				// types are added as the raw reader value when not null.
				foreach (var item in columnNamesAndTypes.Where(x => (x.Item2.Equals("uniqueidentifier", StringComparison.Ordinal) && !reader.IsDBNull(reader.GetOrdinal(x.Item1 + "_Id")) && !reader.IsDBNull(reader.GetOrdinal(x.Item1))) ||
																	(!x.Item2.Equals("uniqueidentifier", StringComparison.Ordinal) && !reader.IsDBNull(reader.GetOrdinal(x.Item1))))
																	.Select(x => new
																	{
																		key = x.Item1,
																		value = x.Item2.Equals("uniqueidentifier", StringComparison.Ordinal) ?
																						(object)new List<IdentityModel<Guid>> { new IdentityModel<Guid> { Id = (Guid)reader[x.Item1 + "_Id"], Name = (string)reader[x.Item1] } } :
																						(object)reader[x.Item1]
																	}))
				{
					resourceDemandModel.Attributes.Add(item.key, item.value);
				}
				// These keys are always added, so a view column producing the same key would make
				// Add throw.
				resourceDemandModel.Attributes.Add("ItemType", reader["ItemType"]);
                resourceDemandModel.Attributes.Add("ParentId", reader["ParentId"]);
                resourceDemandModel.Attributes.Add("DeleteAccess", reader["DeleteAccess"]);
                resourceDemandModel.Attributes.Add("EditAccess", reader["EditAccess"]);
				resourceDemandModel.Attributes.Add("UserAction", reader["UserAction"]);
				resourceDemandModel.Attributes.Add("ResourceId", reader["ResourceId"]);

				// Create access is looked up by the first Resource_Name id, so it is set only when
				// the view includes the resource name column and the resource has an entry in
				// _createAccess.
				if (resourceDemandModel.Attributes.ContainsKey("Resource_Name") &&
					((IList<IdentityModel<Guid>>)resourceDemandModel.Attributes["Resource_Name"]).Count > 0 &&
					_createAccess.TryGetValue(((IList<IdentityModel<Guid>>)resourceDemandModel.Attributes["Resource_Name"])[0].Id, out byte createAccess))
				{
						resourceDemandModel.Attributes.Add("CreateAccess", createAccess);
				}

				if (!resourceDemandModel.Attributes.ContainsKey("Item_PlannedStart"))
				{
					// A DBNull planned date is stored as null instead of DBNull.
					resourceDemandModel.Attributes.Add("Item_PlannedStart", (reader["Item_PlannedStart"] == DBNull.Value) ? null : reader["Item_PlannedStart"]);
				}

				if (!resourceDemandModel.Attributes.ContainsKey("Item_PlannedFinish"))
				{
					resourceDemandModel.Attributes.Add("Item_PlannedFinish", (reader["Item_PlannedFinish"] == DBNull.Value) ? null : reader["Item_PlannedFinish"]);
				}

				if (!resourceDemandModel.Attributes.ContainsKey("Item_PlannedHours"))
				{
					resourceDemandModel.Attributes.Add("Item_PlannedHours", reader["Item_PlannedHours"]);
				}

				if (!reader.IsDBNull(reader.GetOrdinal("TaskId")))
					resourceDemandModel.Attributes.Add("TaskId",(Guid) reader["TaskId"]);

                if (!reader.IsDBNull(reader.GetOrdinal("OriginalEntityId")))
                    resourceDemandModel.Attributes.Add("OriginalEntityId", (Guid)reader["OriginalEntityId"]);

                if (!reader.IsDBNull(reader.GetOrdinal("Item_LoadingMethodId")))
                {
                    // The loading method id is read as a byte (the SQL tinyint), widened to int.
                    // This list replaces any raw value a view column already stored under
                    // Item_LoadingMethod.
                    var loadingMethods= new List<IdentityModel<int>> { new IdentityModel<int> { Id = (byte)reader["Item_LoadingMethodId"], Name = (string)reader["Item_LoadingMethod"] } } ;

                    if (resourceDemandModel.Attributes.ContainsKey("Item_LoadingMethod"))
                    {
                        resourceDemandModel.Attributes["Item_LoadingMethod"]= loadingMethods;
                    }
                    else
                    {
                        resourceDemandModel.Attributes.Add("Item_LoadingMethod", loadingMethods);
                    }
                }

                if (!reader.IsDBNull(reader.GetOrdinal("CurrentFPDate")))
                    resourceDemandModel.Attributes.Add("CurrentFPDate", (DateTime)reader["CurrentFPDate"]);

                if (!reader.IsDBNull(reader.GetOrdinal("Item_PastActualHours")) && !resourceDemandModel.Attributes.ContainsKey("Item_PastActualHours"))
                    resourceDemandModel.Attributes.Add("Item_PastActualHours", (decimal)reader["Item_PastActualHours"]);

                if (!reader.IsDBNull(reader.GetOrdinal("Item_PastActualStart")) && !resourceDemandModel.Attributes.ContainsKey("Item_PastActualStart"))
                    resourceDemandModel.Attributes.Add("Item_PastActualStart", (DateTime)reader["Item_PastActualStart"]);

                if (!reader.IsDBNull(reader.GetOrdinal("Item_PastActualFinish")) && !resourceDemandModel.Attributes.ContainsKey("Item_PastActualFinish"))
                    resourceDemandModel.Attributes.Add("Item_PastActualFinish",(DateTime)reader["Item_PastActualFinish"]);

                // Both are cast without a null check, so Duration must be a non-null smallint and
                // AllowSoftBooking a non-null bit in every row.
                resourceDemandModel.Attributes.Add("Duration", (short)reader["Duration"]);
                resourceDemandModel.Attributes.Add("AllowSoftBooking", (bool)(reader["AllowSoftBooking"]));

				if (resourceDemandModel.Attributes["ItemType"].ToString().Equals("CAL", StringComparison.Ordinal))
				{
					resourceDemandModel.Attributes["Name"] = (string)reader["Item_Name"];
				}

				if (!resourceDemandModel.Attributes.ContainsKey("ResourceRequestId"))
				{
					// Cast without a null check, so every row, placeholders included, needs a
					// ResourceRequestId. The placeholder insert fills it with @NullId.
					resourceDemandModel.Attributes.Add("ResourceRequestId", (Guid)reader["ResourceRequestId"]);
				}
				if (!resourceDemandModel.Attributes.ContainsKey("Item_Committed"))
				{
					resourceDemandModel.Attributes.Add("Item_Committed", reader["Item_Committed"]);
				}
				if (!resourceDemandModel.Attributes.ContainsKey("RequestType"))
				{
					// The SQL wraps RequestType and BillingOfficeId in ISNULL ('' and @NullId), so
					// these casts do not see DBNull for items without a request or billing office.
					resourceDemandModel.Attributes.Add("RequestType", (string)reader["RequestType"]);
				}
				if (!resourceDemandModel.Attributes.ContainsKey("BillingOfficeId"))
				{
					resourceDemandModel.Attributes.Add("BillingOfficeId", (Guid)reader["BillingOfficeId"]);
				}
				if (!resourceDemandModel.Attributes.ContainsKey("Entity_Billable"))
				{
					resourceDemandModel.Attributes.Add("Entity_Billable", (bool)reader["Entity_Billable"]);
				}
				if (!resourceDemandModel.Attributes.ContainsKey("Task_Billable"))
				{
					resourceDemandModel.Attributes.Add("Task_Billable", (bool)reader["Task_Billable"]);
				}
				entities.Add(resourceDemandModel);
			}

			return entities;
		}

		/// <summary>
		/// Adds a placeholder item (EntityType '', new item id, zero hours, empty names) for each
		/// demand resource that has no demand item. Resources must be non-deleted and have address,
		/// payroll and workgroup rows. It runs only when the items table already has at least one
		/// row. The DELETE at the end of GetItemData removes these rows after they are read.
		/// </summary>
		private void PopulateNoDemandDataQuery()
		{
			_queries.Add(@"
DECLARE @maxId int;

INSERT INTO [~ResourceDemandItems]
(Resource_Name_ID,
 Resource_Name,
 Resource_Workgroup_ID,
 Resource_Workgroup,
 Resource_PrimaryFunction_Id,
 Resource_PrimaryFunction,
 Resource_Location_Id,
 Resource_Location,
 Entity_Name_ID,
 [Entity_Name],
 EntityType,
 Entity_EntityType,
 Item_Name_ID,
 Item_Name,
 Item_PlannedStart,
 Item_PlannedFinish,
 Item_PlannedHours,
 Item_ResourceRequestNumber_ID,
 Item_ResourceRequestNumber,
 Item_ResourceRequestStatus,
 Item_RequestedResource_ID,
 Item_RequestedResource,
 Item_Comments,
 Entity_Billable,
 Task_Billable,
 Item_Committed,
 ConversionToday,
 TaskId
)
       SELECT r.ResourceId,
              r.Name,
              dr.WorkgroupId,
              w.Name,
              r.PrimaryFunctionId,
              ISNULL(f.Name, ''),
              ISNULL(rl.ResourceLocationId, @NullId),
              ISNULL(rl.Description, ''),
              @NullId,
              '',
              '',
              '',
              NEWID(),
              '',
              NULL,
              NULL,
              0,
              @NullId,
              '',
              '',
              @NullId,
              '',
              '',
              0x00,
              0x00,
              0x00,
              rp.ConversionToDay,
              NULL TaskId
       FROM [~DemandResources] dr WITH (NOLOCK)
            INNER JOIN [Resources] r WITH (NOLOCK) ON r.ResourceId = dr.ResourceId
                                                      AND r.Deleted = 0x00
            INNER JOIN ResourceAddress ra WITH (NOLOCK) ON ra.ResourceId = r.ResourceId
            LEFT JOIN ResourceLocation rl WITH (NOLOCK) ON ra.ResourceLocationId= rl.ResourceLocationId AND rl.Deleted =0x0
            INNER JOIN ResourcePayroll rp WITH (NOLOCK) ON r.ResourceId = rp.ResourceId
            LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.Deleted = 0x00
                                                             AND f.FunctionId = r.PrimaryFunctionId
            INNER JOIN Workgroup w WITH (NOLOCK) ON dr.WorkgroupId = w.WorkgroupId
       WHERE EXISTS
       (
           SELECT TOP 1 1
           FROM [~ResourceDemandItems] rd WITH (NOLOCK)
       )
             AND NOT EXISTS
       (
           SELECT TOP 1 1
           FROM [~ResourceDemandItems] rd WITH (NOLOCK)
           WHERE rd.Resource_Name_Id = dr.ResourceId
       );");
		}

		/// <summary>
		/// Clearing first stops queries from an earlier call on the same instance from running
		/// again. Placeholder rows are queued only when a visible column groups by Resource Name,
		/// so resources without demand can still appear as groups.
		/// </summary>
		private void PrepareAndPopulateEnvironmentQueries()
		{
			_queries.Clear();
			_queries.Add(ConstantsQuery);

			if (_view.Columns.Where(c => !c.IsHidden && c.GroupBy && c.EntityLevel.Equals("Resource", StringComparison.Ordinal) && c.AliasName.Equals("Name", StringComparison.Ordinal)).Any())
				PopulateNoDemandDataQuery();
		}

		#endregion Get Item Data

		#endregion Private Methods
	}
}

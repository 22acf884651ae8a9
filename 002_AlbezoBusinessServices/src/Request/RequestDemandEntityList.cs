using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;

namespace Albezo.BusinessServices.Request
{
	/// <summary>
	///  This is an auto-generated class. It represents a collection (list) of Request Demand values in the project system.
	/// </summary>
	[Serializable()]
	public class RequestDemandEntityList : Albezo.CommonServices.BO.CPBusinessListBase<RequestDemandEntityList, RequestDemandEntity>, IMetadata
	{
		private readonly IList<DemandChange> _demandChanges = new List<DemandChange>();

		private void PublishDemandChanges()
		{
			// A missing or unparsable user or session id leaves Guid.Empty rather than throwing.
			Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out Guid userId);
			Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(), out var sourceSessionId);
			// Outside a web request HttpContext.Current is null, so the URL passed is null.
			DemandChangePublisher.PublishDemandChanges(userId, sourceSessionId, HttpContext.Current?.Request.Url, _demandChanges, DemandType.RequestDemand);
		}

		/// <summary>
		/// Construct the collection (list) of Request Demand values.
		/// </summary>
		public RequestDemandEntityList()
		{
			// Mark as child object.
			MarkAsChild();
		}

		public MetaDataEntityList MetaData
		{
			// Metadata is looked up again on every access rather than stored on the list.
			get { return new MetadataCache().Get("RequestDemandEntity"); }
		}

		/// <summary>
		/// This method searches and returns Request Demand information from the collection, specified by a unique key.
		/// </summary>
		/// <param name="id">Specifies the key to search by.</param>
		public RequestDemandEntity GetRequestDemand(Guid id)
		{
			// Returns null when no entry has this id.
			return this.FirstOrDefault(x => x.RequestDemandId == id);
		}


		/// <summary>
		/// This method adds a new requestdemand information value to the collection.
		/// </summary>
		public RequestDemandEntity NewRequestDemandItem()
		{
			// The new child gets the parent request as its creation criteria, so Parent must
			// already be a RequestEntity or the cast throws.
			RequestDemandEntity newRequestdemand = DataPortal.CreateChild<RequestDemandEntity>(new SingleCriteria<RequestDemandEntity, RequestEntity>((RequestEntity)Parent));
			Add(newRequestdemand);
			return newRequestdemand;
		}

		// Remove request demands where there's a matching request id
		public void RemoveRequestDemand(Guid id)
		{
			// we just leverage CPUtilities.CreateDatabase() and CPUtilities.GetSqlStringCommand() instead of cp db access classes
			// that way, we keep the code to a single db trip
			
			// create the db object
			SqlDatabase db = CPUtilities.CreateDatabase();
			// The delete is keyed on the parent request id, so it removes every demand row of that
			// request in one round trip, not a single demand.
			const string deleteSql = @"DELETE FROM [RequestDemand] WHERE  RequestId = @RequestId;";

			using (var getCommand = CPUtilities.GetSqlStringCommand(db, deleteSql))
			{
				db.AddInParameter(getCommand, "@RequestId", DbType.Guid, id);
				db.ExecuteNonQuery(getCommand);
			}

			// Notifications come from the in-memory list, not from the rows deleted; an empty list
			// publishes nothing even if the delete removed rows. The list itself is not cleared
			// here.
			if (!this.Any()) return;
			// The buffer is a field, so it is cleared first to keep ids from an earlier call from
			// being published again.
			_demandChanges.Clear();
			foreach (var entity in this)
			{
				_demandChanges.Add(new DemandChange(ChangeType.Delete, entity.RequestDemandId));
			}
			PublishDemandChanges();
		}

		/// <summary>
		/// This method retrieves request demand values from the database and fills the collection (list) of request demand values.
		/// </summary>
		/// <remarks>
		/// It reads each row from the data reader, creating a request demand
		/// object for it and adding it to the collection.
		/// </remarks>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// List-changed events are suppressed while loading so bulk fetched rows do not raise
			// one event per add; they are turned back on afterwards.
			RaiseListChangedEvents = false;
			while (reader.Read())
			{
				Add(RequestDemandEntity.GetRequestDemandEntity(reader));
			}
			RaiseListChangedEvents = true;
		}

		#region Internal Factory Methods

		/// <summary>
		/// This method is a factory for adding a new data reader object (DataReader) to the collection of request demand values.
		/// </summary>
		/// <returns>Returns a list of request demand values.</returns>
		internal static RequestDemandEntityList GetRequestDemandEntityList(Csla.Data.SafeDataReader reader)
		{
			return DataPortal.FetchChild<RequestDemandEntityList>(reader);
		}

		/// <summary>
		/// This method is a factory for adding a new object instance to the collection of request demand values.
		/// </summary>
		/// <returns>Returns a list of new request demand values.</returns>
		internal static RequestDemandEntityList NewRequestDemandEntityList()
		{
			return new RequestDemandEntityList();
		}
		#endregion
	}
}

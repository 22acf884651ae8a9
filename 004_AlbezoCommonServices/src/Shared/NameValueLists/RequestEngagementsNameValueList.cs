/*
 * Loads the engagements linked to one request, as seen by one resource, into a read-only list
 * keyed by engagement id. GetRequestEngagements wraps both Guids in a criteria object, and the
 * data portal passes it to DataPortal_Fetch. That method runs GetEngagementsInfoByRequest and maps
 * each row into a RequestEngagementsResult. The list is unlocked, and its change events muted,
 * only while rows are added.
 */
using System;
using System.Data;
using System.Data.Common;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable()]
	public class RequestEngagementsNameValueList : CPNameValueListBase<string, RequestEngagementsNameValueList.RequestEngagementsResult>
	{
		#region Factory Methods
		public static RequestEngagementsNameValueList GetRequestEngagements(Guid resourceId, Guid requestId)
		{
			return DataPortal.Fetch<RequestEngagementsNameValueList>(new CriteriaGetRequestEngagements(resourceId, requestId));
		}
		#endregion

		#region Data Access
		/// <summary>
		/// Serializable criteria whose two Guids are kept in registered CSLA properties so they
		/// survive the trip through the data portal. The empty constructor is for the formatter.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetRequestEngagements : CPCriteriaBase<CriteriaGetRequestEngagements>
		{
			#region Business Methods
			internal Guid ResourceId
			{
				get { return ReadProperty<Guid>(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			internal Guid RequestId
			{
				get { return ReadProperty<Guid>(RequestIdProperty); }
				set { LoadProperty(RequestIdProperty, value); }
			}
			#endregion

			#region Factory Methods
			internal CriteriaGetRequestEngagements()
			{
				// required by MobileFormatter
			}

			internal CriteriaGetRequestEngagements(Guid resourceId, Guid requestId)
			{
				ResourceId = resourceId;
				RequestId = requestId;
			}

			#endregion

			#region Property Declarations
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
			#endregion
		}

		/// <summary>
		/// Each row becomes one entry, in the order the procedure returns them. No rows give an
		/// empty list, which is still locked read-only at the end.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetRequestEngagements criteria)
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			var db = CPUtilities.CreateDatabase();
			using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetEngagementsInfoByRequest"))
			{
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(cmd, "@RequestId", DbType.Guid, criteria.RequestId);
				using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// The key is the engagementId Guid as text, while the value also keeps it
						// as a Guid in EngagementId.
						this.Add(new NameValuePair(dr.GetGuid("engagementId").ToString(),
													new RequestEngagementsResult(
													dr.GetInt32("availableToUser") == 1,
													dr.GetString("cName"),
													dr.GetString("cAltName"),
													dr.GetString("Name"),
													dr.GetString("engalt"),
													dr.GetGuid("engagementId"),
													dr.GetString("Manager"),
													dr.GetString("mgralt"),
													dr.GetString("Status"),
													dr.GetGuid("resourceId"),
                                                    dr.GetString("HelpDesk")
													)));
					}
				}
			}
			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}
		#endregion

		/// <summary>
		/// Plain serializable holder for one row, with no validation or change tracking. Its
		/// setters are public, so a caller can change an item's fields even though the list itself
		/// is read-only.
		/// </summary>
		[Serializable()]
		public class RequestEngagementsResult
		{
			public bool AvailableToUser 
			{ 
				get; 
				set; 
			}
			
			public string CustomerName 
			{ 
				get; 
				set; 
			}
			
			public string CustomerAlternateName 
			{ 
				get; 
				set; 
			}
			
			public string Name 
			{
				get; 
				set; 
			}
			
			public string AlternateName
			{ 
				get; 
				set; 
			}
			
			public Guid EngagementId 
			{
				get; 
				set; 
			}
			
			public string Manager 
			{
				get; 
				set; 
			}
			
			public string ManagerAlternateName 
			{
				get; 
				set; 
			}
			
			public string Status 
			{
				get; 
				set; 
			}
			
			public Guid ResourceId 
			{
				get; 
				set; 
			}

            public string HelpDesk
            {
                get;
                set;
            }

            /// <summary>
            /// Parameter order must stay in step with the positional call in DataPortal_Fetch. Many
            /// adjacent parameters share the type string, so a swap there would still compile.
            /// </summary>
            public RequestEngagementsResult(
                bool availableToUser,
                string customerName,
                string customerAlternateName,
                string name,
                string alternateName,
                Guid engagementId,
                string manager,
                string managerAlternateName,
                string status,
                Guid resourceId,
                string helpDesk
                )
            {
                AvailableToUser = availableToUser;
                CustomerName = customerName;
                CustomerAlternateName = customerAlternateName;
                Name = name;
                AlternateName = alternateName;
                EngagementId = engagementId;
                Manager = manager;
                ManagerAlternateName = managerAlternateName;
                Status = status;
                ResourceId = resourceId;
                HelpDesk = helpDesk;
            }
		}
	}
}

/*
 * Loads, through the CSLA data portal, a read-only list of attachment records for one entity as
 * seen by one resource, keyed by attachment id. Either factory method packs its arguments into a
 * criteria object and calls DataPortal.Fetch, which routes to DataPortal_Fetch. That method runs
 * the GetAttachmentsForProfile stored procedure and turns each row into a KnowledgeItemResult.
 * After the fetch the list is locked read-only, so callers cannot add or remove items.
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
	public class KnowledgeItemNameValueList : CPNameValueListBase<string, KnowledgeItemNameValueList.KnowledgeItemResult>
	{
		#region Factory Methods
		/// <summary>
		/// Same as the four-argument overload with isClientPortal false, because the three-argument
		/// criteria constructor sets that flag to false.
		/// </summary>
		public static KnowledgeItemNameValueList GetKnowledgeItems(Guid resourceId, Guid entityId, string entity)
		{
			return DataPortal.Fetch<KnowledgeItemNameValueList>(new CriteriaGetKnowledgeItems(resourceId, entityId, entity));
		}

        public static KnowledgeItemNameValueList GetKnowledgeItems(Guid resourceId, Guid entityId, string entity, bool isClientPortal)
        {
            return DataPortal.Fetch<KnowledgeItemNameValueList>(new CriteriaGetKnowledgeItems(resourceId, entityId, entity, isClientPortal));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Carries the fetch arguments across the data portal. Its values live in registered CSLA
        /// properties rather than plain fields so that CSLA's formatters can serialize the
        /// criteria, and the parameterless constructor is there for the same reason.
        /// </summary>
        [Serializable()]
		protected internal class CriteriaGetKnowledgeItems : CPCriteriaBase<CriteriaGetKnowledgeItems>
		{
			#region Business Methods
			internal Guid ResourceId
			{
				get { return ReadProperty<Guid>(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			internal Guid EntityId
			{
				get { return ReadProperty<Guid>(EntityIdProperty); }
				set { LoadProperty(EntityIdProperty, value); }
			}

			internal string Entity
			{
				get { return ReadProperty<string>(EntityProperty); }
				set { LoadProperty(EntityProperty, value); }
			}

            internal bool IsClientPortal
            {
                get { return ReadProperty<bool>(IsClientPortalProperty); }
                set { LoadProperty(IsClientPortalProperty, value); }
            }
			#endregion

			#region Factory Methods
			internal CriteriaGetKnowledgeItems()
			{
				// required by MobileFormatter
			}

			internal CriteriaGetKnowledgeItems(Guid resourceId, Guid entityId, string entity)
			{
				ResourceId = resourceId;
				EntityId = entityId;
				Entity = entity;
                IsClientPortal = false;
            }

            internal CriteriaGetKnowledgeItems(Guid resourceId, Guid entityId, string entity, bool isClientPortal)
            {
                ResourceId = resourceId;
                EntityId = entityId;
                Entity = entity;
                IsClientPortal = isClientPortal;
            }



            #endregion

            #region Property Declarations
            /// <summary>
            /// Each registration names its property through a lambda, and the getters and setters
            /// above read and write only through these PropertyInfo objects.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			public static readonly PropertyInfo<Guid> EntityIdProperty = RegisterProperty<Guid>(c => c.EntityId);
			public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
            public static readonly PropertyInfo<bool> IsClientPortalProperty = RegisterProperty<bool>(c => c.IsClientPortal);
            #endregion
        }

		/// <summary>
		/// The data portal calls this for this criteria type. It clears read-only and suppresses
		/// list-changed events while rows are added, then restores both, so bound UI sees one
		/// finished list instead of one event per row.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetKnowledgeItems criteria)
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();

			using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetAttachmentsForProfile"))
			{
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(cmd, "@Type", DbType.String, criteria.Entity);
				db.AddInParameter(cmd, "@Id", DbType.Guid, criteria.EntityId);
                db.AddInParameter(cmd, "@IsClientPortal", DbType.Byte, criteria.IsClientPortal);
                // Rows are added in the order the procedure returns them. An empty result leaves
                // an empty list that is still locked read-only at the end.
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// The key is the attachment Guid as text in its default hyphenated form,
						// and the same Guid is stored again inside the value object, so callers
						// look up by string and still get the typed id.
						this.Add(new NameValuePair(dr.GetGuid("attachmentid").ToString(),
													new KnowledgeItemResult(
													dr.GetGuid("attachmentid"),
													dr.GetString("filedescription"),
													dr.GetString("filename"),
													dr.GetString("title"),
													dr.GetGuid("createdby"),
													dr.GetString("name"),
													dr.GetString("alternatename"),
													dr.GetSmartDate("createdon"),
													dr.GetGuid("wfstepid"),
													dr.GetBoolean("IDType"),
													dr.GetBoolean("showlink"),
													dr.GetString("WebLink")
													)));
					}
				}
			}

			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}
		#endregion

		/// <summary>
		/// Plain serializable holder for one attachment row. Each column reaches its property only
		/// by argument position in the DataPortal_Fetch call, e.g. the name column lands in
		/// CreatedByName and alternatename in CreatedByAlternateName. The constructor's parameter
		/// order must therefore stay matched to that call.
		/// </summary>
		[Serializable()]
		public class KnowledgeItemResult
		{

			public Guid AttachmentId
			{
				get;
				set;
			}
			public string FileDescription
			{
				get;
				set;
			}
			public string FileName
			{
				get;
				set;
			}
			public string Title
			{
				get;
				set;
			}
			public Guid CreatedBy 
			{ 
				get; 
				set; 
			}
			
			public string CreatedByName 
			{ 
				get; 
				set; 
			}
			
			public string CreatedByAlternateName 
			{ 
				get; 
				set; 
			}
			
			public SmartDate CreatedOn 
			{ 
				get; 
				set; 
			}
			
			public Guid WFStepId 
			{ 
				get; 
				set; 
			}

            public bool IDType
            {
                get;
                set;
            }

            public bool ShowLink
            {
                get;
                set;
            }

            public string WebLink
            {
                get;
                set;
            }


            public KnowledgeItemResult (
            Guid attachmentId,
            string fileDescription,
            string fileName,
            string title,
            Guid createdBy,
            string createdByName,
            string createdByAlternateName,
            SmartDate createdOn,
            Guid wfStepId,
            bool idType,
            bool showLink,
            string webLink
            )
            {
				AttachmentId = attachmentId;
				FileDescription = fileDescription;
				FileName = fileName;
				Title = title;
                CreatedBy = createdBy;
                CreatedByName = createdByName;
                CreatedByAlternateName = createdByAlternateName;
                CreatedOn = createdOn;
                WFStepId = wfStepId;
                IDType = idType;
                ShowLink = showLink;
                WebLink = webLink;
            }


        }
    }
}

/*
 * Loads a read-only list of attachment records for a resource from the GetAttachmentsForProfile
 * stored procedure, keyed by attachment id. GetKnowledge packs its arguments into a
 * CriteriaGetKnowledgeItems and hands it to the CSLA data portal, which calls DataPortal_Fetch
 * with that criteria. The fetch turns each returned row into a Result and adds it under its
 * AttachmentId, unlocking the list only while it fills. Result holds one row's values, set once
 * through its constructor.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable]
	public class ResourceRequestKnowledgeNameValueList : CPNameValueListBase<Guid, ResourceRequestKnowledgeNameValueList.Result>
	{
		/// <summary>
		/// The criteria constructor takes the request id before the resource id, so the arguments
		/// are passed in that order; ItemType becomes the criteria's Type.
		/// </summary>
		public static ResourceRequestKnowledgeNameValueList GetKnowledge(Guid ResourceId, Guid ResourceRequestId, string ItemType, bool itd)
		{
			return (Csla.DataPortal.Fetch<ResourceRequestKnowledgeNameValueList>(new CriteriaGetKnowledgeItems(ResourceRequestId, ResourceId, ItemType, itd)));
		}

		/// <summary>
		/// Loads this object from the DataPortal.
		/// </summary>
		/// <param name="criteria"></param>
		protected void DataPortal_Fetch(CriteriaGetKnowledgeItems criteria)
		{
			// Turning change events off while filling keeps bound listeners from getting one
			// notification per added row; they are turned back on at the end.
			RaiseListChangedEvents = false;

			// The list is read-only outside this method, so it is unlocked here to let Add be
			// called.
			IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();

			using (var command = CPUtilities.GetStoredProcCommand(db, "GetAttachmentsForProfile"))
			{
				db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(command, "@Type", DbType.String, criteria.Type);
				// @Id receives the resource request id and @Type the item type string passed to
				// GetKnowledge.
				db.AddInParameter(command, "@Id", DbType.Guid, criteria.ResourceRequestId);
				using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
				{
					while (reader.Read())
					{
						// The attachment id is read twice, once as the pair's key and once inside
						// the Result, so a lookup by key and the value it returns agree. Rows are
						// added in the order the procedure returns them.
						Add(new NameValuePair(reader.GetGuid("AttachmentId"), new Result(
							reader.GetGuid("AttachmentId"),
							reader.GetString("Title"),
							reader.GetString("FileDescription"),
							reader.GetGuid("CreatedBy"),
							reader.GetString("Name"),
							reader.GetString("AlternateName"),
							reader.GetSmartDate("CreatedOn"))));
					}
				}
			}

			// Relocking before events come back means listeners only ever see the finished,
			// read-only list.
			IsReadOnly = true;

			RaiseListChangedEvents = true;
		}

		[Serializable()]
		protected internal class CriteriaGetKnowledgeItems : CPCriteriaBase<CriteriaGetKnowledgeItems>
		{

			/// <summary>
			/// ReadProperty and LoadProperty skip CSLA's authorization checks, so the criteria's
			/// values can be set and read as plain data.
			/// </summary>
			public static readonly PropertyInfo<Guid> ResourceRequestIdProperty = RegisterProperty<Guid>(c => c.ResourceRequestId);
			internal Guid ResourceRequestId
			{
				get { return ReadProperty(ResourceRequestIdProperty); }
				set { LoadProperty(ResourceRequestIdProperty, value); }
			}


			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
			internal string Type
			{
				get { return ReadProperty(TypeProperty); }
				set { LoadProperty(TypeProperty, value); }
			}

			public static readonly PropertyInfo<bool> ItdProperty = RegisterProperty<bool>(c => c.Itd);
			internal bool Itd
			{
				get { return ReadProperty(ItdProperty); }
				set { LoadProperty(ItdProperty, value); }
			}

			/// <summary>
			/// Initialise the Criteria Get with an empty constructor to ensure that it is serializable
			/// </summary>
			internal CriteriaGetKnowledgeItems()
			{	/* Required by child objects */
			}

			/// <summary>
			/// The parameter names match the property names, so each assignment needs this to reach
			/// the property.
			/// </summary>
			internal CriteriaGetKnowledgeItems(Guid ResourceRequestId, Guid ResourceId, string Type, bool Itd)
			{
				this.ResourceRequestId = ResourceRequestId;
				this.ResourceId = ResourceId;
				this.Type = Type;
				this.Itd = Itd;
			}
		}


		[Serializable()]
		public class Result : CPReadOnlyBase<Result>
		{
			/// <summary>
			/// GetProperty applies CSLA's read authorization, and the private setters mean callers
			/// cannot change a Result once it is built.
			/// </summary>
			public static readonly PropertyInfo<Guid> AttachmentIdProperty = RegisterProperty<Guid>(c => c.AttachmentId);
			public Guid AttachmentId
			{
				get { return GetProperty(AttachmentIdProperty); }
				private set { LoadProperty(AttachmentIdProperty, value); }
			}

			public static readonly PropertyInfo<string> TitleProperty = RegisterProperty<string>(c => c.Title);
			public string Title
			{
				get { return GetProperty(TitleProperty); }
				private set { LoadProperty(TitleProperty, value); }
			}

			public static readonly PropertyInfo<string> FileDescriptionProperty = RegisterProperty<string>(c => c.FileDescription);
			public string FileDescription
			{
				get { return GetProperty(FileDescriptionProperty); }
				private set { LoadProperty(FileDescriptionProperty, value); }
			}

			public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
			public Guid CreatedBy
			{
				get { return GetProperty(CreatedByProperty); }
				private set { LoadProperty(CreatedByProperty, value); }
			}

			public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
			public string Name
			{
				get { return GetProperty(NameProperty); }
				private set { LoadProperty(NameProperty, value); }
			}

			public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(c => c.AlternateName);
			public string AlternateName
			{
				get { return GetProperty(AlternateNameProperty); }
				private set { LoadProperty(AlternateNameProperty, value); }
			}

			public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
			public SmartDate CreatedOn
			{
				get { return GetProperty(CreatedOnProperty); }
				private set { LoadProperty(CreatedOnProperty, value); }
			}

			/// <summary>
			/// Leaves every property at its default; only the other constructor fills in a row's
			/// values.
			/// </summary>
			public Result()
			{ }

			public Result(Guid attachmentId, string title, string fileDescription, Guid createdBy, string name, string alternateName, SmartDate createdOn)
			{
				AttachmentId = attachmentId;
				Title = title;
				FileDescription = fileDescription;
				CreatedBy = createdBy;
				Name = name;
				AlternateName = alternateName;
				CreatedOn = createdOn;
			}
		}

	}

}

/*
 * Wraps one row of an archive-check result as a read-only CSLA object holding a pending count and
 * three strings. The list class calls GetItem once per row; the child data portal routes that call
 * to Child_Fetch and then Fetch. The reader must therefore already be positioned on a row.
 */
using System;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data;
using System.Linq.Expressions;

namespace Albezo.BusinessServices.Engagement
{
	[Serializable()]
	public class EngagementAndParentArchived : CPReadOnlyBase<EngagementAndParentArchived>
	{
		#region Properties
		public static readonly PropertyInfo<int> PendingArchiveProperty = RegisterProperty<int>(p => p.pendingArchive);
		public int pendingArchive
		{
			get { return GetProperty(PendingArchiveProperty); }
		}

		public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(p => p.entityType);
		public string entityType
		{
			get { return GetProperty(EntityTypeProperty); }
		}

		public static readonly PropertyInfo<string> ValidationStatusProperty = RegisterProperty<string>(p => p.validationStatus);
		public string validationStatus
		{
			get { return GetProperty(ValidationStatusProperty); }
		}

		public static readonly PropertyInfo<string> RejectionReasonProperty = RegisterProperty<string>(p => p.rejectionReason);
		public string rejectionReason
		{
			get { return GetProperty(RejectionReasonProperty); }
		}

		#endregion

		#region Factory Methods
		/// <summary>
		/// Reads only the current row and never advances the reader, so the caller's Read loop
		/// controls which rows are loaded.
		/// </summary>
		internal static EngagementAndParentArchived GetItem(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<EngagementAndParentArchived>(reader);
		}


		#endregion

		#region Child Data Access
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			Fetch(reader);
		}
	
		/// <summary>
		/// Copies columns into the properties by name with LoadProperty. The properties have only
		/// getters, so this is the one place they receive values.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			LoadProperty<int>(PendingArchiveProperty, reader.GetInt32("pendingArchive"));
			LoadProperty<string>(EntityTypeProperty, reader.GetString("entityType"));
			LoadProperty<string>(ValidationStatusProperty, reader.GetString("validationStatus"));
			LoadProperty<string>(RejectionReasonProperty, reader.GetString("rejectionReason"));
		}
		#endregion
	}
}

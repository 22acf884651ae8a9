/*
 * Holds one read-only row that describes an entity's pending-archive state: a pending flag stored
 * as an integer, the entity's type and id, and a validation status with a rejection reason. A
 * caller with a CPSafeDataReader already on a row calls GetItem. GetItem asks the CSLA data portal
 * to create a child object and run Child_Fetch against that same reader. The properties have
 * getters only, so their values are set once, inside Child_Fetch.
 */
using System;
using System.Data;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using System.Data.Common;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Represents a ProjectAndParentArchived business object.
    /// </summary>
    [Serializable()]
    public class ProjectAndParentArchived : CPReadOnlyBase<ProjectAndParentArchived>
    {
        #region Business Properties and Methods

        /// <summary>
        /// Registering through a lambda lets CSLA tie the property metadata to the pendingArchive
        /// getter by name; the other four properties follow the same pattern.
        /// </summary>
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

        public static readonly PropertyInfo<Guid> EntityIdProperty = RegisterProperty<Guid>(p => p.entityId);
        public Guid entityId
        {
            get { return GetProperty(EntityIdProperty); }
        }

        #endregion

        #region Factory Methods

        internal static ProjectAndParentArchived GetItem(CPSafeDataReader reader)
        {
            // FetchChild runs Child_Fetch on a new instance against the reader's current row, and
            // neither method calls Read, so the caller must position the reader first.
            return DataPortal.FetchChild<ProjectAndParentArchived>(reader);
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // LoadProperty stores each value directly, without authorization or rule checks, which
            // is how an object with getter-only properties receives its data.
            LoadProperty(PendingArchiveProperty, reader.GetInt32("pendingArchive"));
            LoadProperty(EntityTypeProperty, reader.GetString("entityType"));
            LoadProperty(ValidationStatusProperty, reader.GetString("validationStatus"));
            LoadProperty(RejectionReasonProperty, reader.GetString("rejectionReason"));
            LoadProperty(EntityIdProperty, reader.GetGuid("entityId"));
        }
        #endregion
    }
}

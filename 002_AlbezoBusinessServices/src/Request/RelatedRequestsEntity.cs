/*
 * Represents one dependency link from a request to a parent request, kept as a child object and
 * stored as a row of RequestDependencies keyed by the pair of request ids. Child_Create builds a
 * new link from the owning RequestEntity, and Child_Fetch fills a link from the current row of a
 * reader. Child_Insert writes the row and Child_DeleteSelf removes it. Apart from ParentRequestId,
 * the parent details are read-only values that only the fetch loads.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using System.Text;
using Albezo.CommonServices.BO.Rules;
using Csla.Core;

namespace Albezo.BusinessServices.Request
{
    [Serializable]
    public class RelatedRequestsEntity: CPBusinessBase<RelatedRequestsEntity>
    {
        #region Properties
        /// <summary>
        /// Id of the request that owns this link; the list's copy helper reassigns it through the
        /// internal setter.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
        public Guid RequestId
        {
            get { return GetProperty(RequestIdProperty); }
            internal set { SetProperty(RequestIdProperty, value); }
        }

        /// <summary>
        /// The request this one depends on; its Id is what is written as ParentRequestId on insert
        /// and matched on delete.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ParentRequestIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ParentRequestId);
        public IdentityField<Guid> ParentRequestId
        {
            get { return GetProperty(ParentRequestIdProperty); }
            set { SetProperty(ParentRequestIdProperty, value); }
        }

        /// <summary>
        /// The parent details from here on have getters only, so only LoadProperty during fetch
        /// fills them, and they are never written back to the database.
        /// </summary>
        public static readonly PropertyInfo<string> ParentRequestDescriptionProperty = RegisterProperty<string>(c => c.ParentRequestDescription);
        public string ParentRequestDescription
        {
            get { return GetProperty(ParentRequestDescriptionProperty); }
        }

        public static readonly PropertyInfo<IdentityField<string>> ParentRequestTypeProperty = RegisterProperty<IdentityField<string>>(c => c.ParentRequestType);
        public IdentityField<string> ParentRequestType
        {
            get { return GetProperty(ParentRequestTypeProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> ParentRequestPriorityProperty = RegisterProperty<IdentityField<Guid>>(c => c.ParentRequestPriority);
        public IdentityField<Guid> ParentRequestPriority
        {
            get { return GetProperty(ParentRequestPriorityProperty); }
        }

        public static readonly PropertyInfo<IdentityField<string>> ParentRequestStatusProperty = RegisterProperty<IdentityField<string>>(c => c.ParentRequestStatus);
        public IdentityField<string> ParentRequestStatus
        {
            get { return GetProperty(ParentRequestStatusProperty); }
        }

        public static readonly PropertyInfo<SmartDate> ParentRequestCreatedOnProperty = RegisterProperty<SmartDate>(c => c.ParentRequestCreatedOn);
        public SmartDate ParentRequestCreatedOn
        {
            get { return GetProperty(ParentRequestCreatedOnProperty); }
        }


        public static readonly PropertyInfo<IdentityField<Guid?>> ParentRequestAssigneeProperty = RegisterProperty<IdentityField<Guid?>>(c => c.ParentRequestAssignee);
        public IdentityField<Guid?> ParentRequestAssignee
        {
            get { return GetProperty(ParentRequestAssigneeProperty); }
        }

        #endregion
        #region Factory Methods
        /// <summary>
        /// MarkAsChild makes the object a child, so it is saved through its parent list rather than
        /// on its own; DisableIEditableObject switches off CSLA's data-binding edit-level handling.
        /// </summary>
        public RelatedRequestsEntity()
        {
            MarkAsChild();
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Gives each identity-field property a non-null empty value, so reading them on a newly
        /// created link yields an empty field rather than null; Child_Fetch calls it first and then
        /// overwrites the values from the row.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            LoadProperty(ParentRequestIdProperty, new IdentityField<Guid>(Guid.Empty));
            LoadProperty(ParentRequestTypeProperty,new IdentityField<string>(string.Empty));
            LoadProperty(ParentRequestPriorityProperty, new IdentityField<Guid>(Guid.Empty));
            LoadProperty(ParentRequestStatusProperty, new IdentityField<string>(String.Empty));
            LoadProperty(ParentRequestPriorityProperty, new IdentityField<Guid>(Guid.Empty));
            LoadProperty(ParentRequestAssigneeProperty, new IdentityField<Guid?>(Guid.Empty,true));
        }

        /// <summary>
        /// criteria.Value is the owning RequestEntity, passed in by the list's
        /// NewRelatedRequestItem, so a new link starts with the owner's RequestId and an empty
        /// ParentRequestId for the caller to set.
        /// </summary>
        protected new void Child_Create(SingleCriteria<RelatedRequestsEntity, RequestEntity> criteria)
        {
            InitializeReferenceTypeProperties();
            LoadProperty(RequestIdProperty, criteria.Value.RequestId);
            // Rules are checked after the values are loaded so the broken-rule state matches the
            // new object.
            BusinessRules.CheckRules();
        }

        internal static RelatedRequestsEntity GetRelatedRequestsEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<RelatedRequestsEntity>(reader);
        }

        /// <summary>
        /// Reads only the current row; the list's Child_Fetch advances the reader and calls this
        /// once per row. Code and description columns are paired into IdentityField values, e.g.
        /// ParentRequestTypeCode and ParentRequestTypeDescription together form ParentRequestType.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();
            LoadProperty(RequestIdProperty, reader.GetGuid("RequestId"));
            LoadProperty(ParentRequestIdProperty, reader.GetIdentityField("ParentRequestId", "ParentRequestNum"));
            LoadProperty(ParentRequestDescriptionProperty, reader.GetString("ParentRequestDescription"));
            LoadProperty(ParentRequestTypeProperty, new IdentityField<string>(reader.GetString("ParentRequestTypeCode"), reader.GetString("ParentRequestTypeDescription")));
            LoadProperty(ParentRequestPriorityProperty, reader.GetIdentityField("ParentRequestPriorityCode", "ParentRequestPriorityDescription"));
            LoadProperty(ParentRequestStatusProperty, new IdentityField<string>(reader.GetString("ParentRequestStatusCode"),reader.GetString("ParentRequestStatusDescription")));
            LoadProperty(ParentRequestCreatedOnProperty, reader.GetSmartDate("ParentRequestCreatedOn"));
            LoadProperty(ParentRequestAssigneeProperty, reader.GetNullableIdentityField("ParentRequestAssigneeCode", "ParentRequestAssigneeName", "ParentRequestAssigneeAltName"));
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Runs on the connection supplied by the parent's save, so the insert shares that
        /// connection with the rest of the update. Both ids are bound as parameters, with the
        /// parent id taken from ParentRequestId.Id.
        /// </summary>
        protected void Child_Insert(System.Data.SqlClient.SqlConnection connection)
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("INSERT INTO RequestDependencies ");
            sb.Append("           (RequestId, ");
            sb.Append("            ParentRequestId) ");
            sb.Append("VALUES     (@RequestId,@ParentRequestId)");
            using (var cmd = db.GetSqlStringCommand(sb.ToString()))
            {
                cmd.Connection = connection;
                db.AddInParameter(cmd, "@RequestId", System.Data.DbType.Guid, ReadProperty(RequestIdProperty));
                db.AddInParameter(cmd, "@ParentRequestId", System.Data.DbType.Guid, ReadProperty(ParentRequestIdProperty).Id);
                cmd.ExecuteNonQuery();
            }
        }

        private void Child_Update(System.Data.SqlClient.SqlConnection connection)
        {
            // this method intentionally left blank
        }

        /// <summary>
        /// Removes the single RequestDependencies row whose RequestId and ParentRequestId both
        /// match this link.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.SqlClient.SqlConnection connection)
        {
            var db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("DELETE FROM RequestDependencies ");
            sb.Append("WHERE       RequestId = @RequestId ");
            sb.Append("AND         ParentRequestId = @ParentRequestId");
            using (var cmd = db.GetSqlStringCommand(sb.ToString()))
            {
                db.AddInParameter(cmd, "@RequestId", System.Data.DbType.Guid, ReadProperty(RequestIdProperty));
                db.AddInParameter(cmd, "@ParentRequestId", System.Data.DbType.Guid, ReadProperty(ParentRequestIdProperty).Id);
                db.ExecuteNonQuery(cmd);
            }
        }
        #endregion
    }
}

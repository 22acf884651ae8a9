/*
 * Represents one link between an opportunity, a customer and a resource as a CSLA child object
 * that inserts and deletes its row in the OpportunitySalesTeam table. A parent creates it through
 * one of the two Child_Create overloads or loads it from a data reader through GetItem. Each of
 * those paths ends by running the business rules that AddBusinessRules builds from cached metadata
 * and page content. Insert and delete run on the parent's transaction, and Child_Update writes no
 * columns of its own.
 */
using System;
using System.Data;
using System.Text;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Sales Team Entity
    /// </summary>
    /// <remarks>
    /// Each OpportunitySalesTeamEntity ties an one opportunity with one resource, customerid is added as part of the identity/primary key
    /// to provide more integrity so the association cannot span multiple clients.
    /// </remarks>
    [Serializable]
    public class SalesTeamEntity : CPBusinessBase<SalesTeamEntity>
    {
        #region Properties

        /// <summary>
        /// CustomerId
        /// </summary>
        public Guid CustomerId
        {
            // GetProperty and SetProperty go through CSLA authorization and rule checks, unlike
            // the LoadProperty calls used while creating and fetching.
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// OpportunityId
        /// </summary>
        public Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }

        /// <summary>
        /// ResourceId
        /// </summary>
        public IdentityField<Guid> ResourceId
        {
            // Only the Id of this IdentityField is written to the database; the rest of its value
            // comes from the reader in Fetch.
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }
        #region Property Initializations

        /// <summary>
        /// CustomerId
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

        /// <summary>
        /// OpportunityId
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);

        /// <summary>
        /// ResourceId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);

        #endregion

        #endregion

        #region Business Rules

        /// <summary>
        /// Base rules are added first, then rules built from the metadata and page content that
        /// BusinessRulesLoaderCommand returns.
        /// </summary>
        protected override void AddBusinessRules()
        {
            //do any rule bypass here
            base.AddBusinessRules();

            // These keys are passed to BusinessRulesLoaderCommand.Execute as its cancel list; the
            // result supplies the PageContent and MetaData used below.
            var cancelList = new MobileList<string> { "SecurableItem.99999", "SecurableItem.99998" };

            //load the metadata and page content required
            var cachedDataLoad = BusinessRulesLoaderCommand.Execute(cancelList);

            AddRules(cachedDataLoad.PageContent, cachedDataLoad.MetaData);
        }

        /// <summary>
        /// Either source may be null, and its rules are then skipped: with no page content, the
        /// three required-Guid rules are not added, so empty CustomerId, OpportunityId or
        /// ResourceId values are not caught by them.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            if (pc != null)
            {
                // Each rule takes its message text from page content under that field's key; the
                // remaining arguments are passed to GuidRequiredRule as they stand.
                BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, pc.GetPageContentValue("X-CustomerId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(ResourceIdProperty, pc.GetPageContentValue("X-ResourceId"), "60055", -9));
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes the object.
        /// </summary>
        public SalesTeamEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and EndEdit
            // calls do not start or commit edit levels on this child.
            DisableIEditableObject = true;
        }
        #endregion

        #region Data Access

        internal static SalesTeamEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild creates the object and routes to Child_Fetch with the same reader, so the
            // reader must already be positioned on the row to load.
            return DataPortal.FetchChild<SalesTeamEntity>(reader);
        }

        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Called when the object is created, object-state relationships are initialized here.
        /// </summary>
        /// <param name="criteria"></param>
        [RunLocal]
        protected void Child_Create(Csla.SingleCriteria<SalesTeamEntity, OpportunityEntity> criteria)
        {
            // Used when the parent passes the opportunity itself: OpportunityId and the customer's
            // Id are copied from it, while ResourceId keeps whatever InitializeIdentityFields
            // gives it.
            InitializeIdentityFields();
            InitializeLists();
            // LoadProperty stores values without running rules or marking fields as changed, which
            // is why the rules are checked explicitly afterwards.
            LoadProperty(OpportunityIdProperty, criteria.Value.OpportunityId);
            LoadProperty(CustomerIdProperty, criteria.Value.CustomerId.Id);

            // force revalidation to
            // update broken rules state
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Overload for callers that already know all three keys; unlike the other overload, it
        /// also sets ResourceId.
        /// </summary>
        protected void Child_Create(CriteriaCreateSalesTeamEntity criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(ResourceIdProperty, criteria.ResourceId);

            // force revalidation to
            // update broken rules state
            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            // copy the loaded data onto
            // the object
            Fetch(reader);

            // force revalidation to
            // update broken rules state
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// The reader's result set must contain each column named here; ResourceId's IdentityField
        /// is read from the ResourceId, Name and AlternateName columns.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty<IdentityField<Guid>>(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
        }

        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            // The command is built from a new Database object, but it is attached to the
            // transaction's connection below, so the insert commits or rolls back with the rest of
            // the parent's save.
            var db = CPUtilities.CreateDatabase();
            var selectStatement = new StringBuilder();
            selectStatement.Append("INSERT INTO  [OpportunitySalesTeam] (");
            selectStatement.Append("             CustomerId ");
            selectStatement.Append("            ,OpportunityId ");
            selectStatement.Append("            ,ResourceId ");
            selectStatement.Append(") VALUES (");
            selectStatement.Append("             @CustomerId ");
            selectStatement.Append("            ,@OpportunityId ");
            selectStatement.Append("            ,@ResourceId ");
            selectStatement.Append(")");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, selectStatement.ToString()))
            {
                // Both Connection and Transaction must be set; providers such as SqlClient reject
                // a command that runs on a connection with a pending transaction without being
                // enlisted in it.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                // Only the Guid inside the IdentityField is stored.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).Id);

                cmd.ExecuteNonQuery();
            }
            // Forwards the same transaction to any children held by the field manager, after this
            // row exists.
            FieldManager.UpdateChildren(new object[] { tx });
        }

        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // The row holds only key columns, so an update has nothing to write and only passes
            // the transaction on to children.
            FieldManager.UpdateChildren(new object[] { tx });
        }

        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            // Deletes by the current OpportunityId and the Guid inside ResourceId; CustomerId is
            // not in the WHERE clause, so every row with that opportunity and resource pair is
            // removed.
            Child_Delete(tx, new CriteriaDeleteSalesTeam(ReadProperty(OpportunityIdProperty), ReadProperty(ResourceIdProperty).Id));
        }

        protected void Child_Delete(System.Data.Common.DbTransaction tx, CriteriaDeleteSalesTeam criteria)
        {
            //now delete the record
            var db = CPUtilities.CreateDatabase();
            var selectStatement = new StringBuilder();
            selectStatement.Append("DELETE FROM OpportunitySalesTeam ");
            selectStatement.Append("WHERE  OpportunityId = @OpportunityId ");
            selectStatement.Append("       AND ResourceId = @ResourceId ");
            // Keys come from the criteria rather than from the object's fields, and the command
            // joins the caller's transaction in the same way as the insert.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, selectStatement.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);

                cmd.ExecuteNonQuery();
            }
        }
        #endregion

        #region Criteria

        /// <summary>
        /// Criteria for creating a Sales Team entity
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateSalesTeamEntity : CPCriteriaBase<CriteriaCreateSalesTeamEntity>
        {
            #region Properties

            /// <summary>
            /// Registered properties let these values travel with the criteria through the child
            /// data portal.
            /// </summary>
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            #region Property Definitions

            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

            #endregion

            #endregion

            #region Constructors

            internal CriteriaCreateSalesTeamEntity()
            {
                /* Required by Child DataPortal */
            }

            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal IdentityField<Guid> ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// The three keys are stored without checks; validation happens in the entity's
            /// Child_Create after they are loaded.
            /// </summary>
            internal CriteriaCreateSalesTeamEntity(Guid opportunityId, Guid customerId, IdentityField<Guid> resourceId)
            {
                OpportunityId = opportunityId;
                CustomerId = customerId;
                ResourceId = resourceId;
            }
            #region Property Definitions

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

            public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.ResourceId);
            #endregion

            #endregion
        }


        /// <summary>
        /// Criteria for deleting a Sales Team Entity
        /// </summary>
        [Serializable]
        protected internal class CriteriaDeleteSalesTeam : CPCriteriaBase<CriteriaDeleteSalesTeam>
        {

            #region Properties

            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            /// <summary>
            /// A plain Guid rather than an IdentityField, since the delete needs only the Id.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            #region Property Definitions

            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            #endregion

            #endregion

            #region Constructors

            internal CriteriaDeleteSalesTeam()
            {
                /* Required by Child DataPortal */
            }

            internal CriteriaDeleteSalesTeam(Guid opportunityId, Guid resourceId)
            {
                OpportunityId = opportunityId;
                ResourceId = resourceId;
            }

            #endregion
        }

        #endregion
    }
}

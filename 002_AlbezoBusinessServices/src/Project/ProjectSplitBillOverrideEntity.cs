/*
 * Models one split-bill override: a percentage tied to a project, its main engagement and a split
 * engagement, plus customer, main contact and audit fields. The object is a CSLA child that the
 * owning list either creates through Child_Create with NewSplitBillProject criteria or loads row
 * by row through GetItem and Child_Fetch. It is saved by Child_Insert, Child_Update or
 * Child_DeleteSelf, each inside a transaction handed down by the parent. AddBusinessRules loads
 * metadata and page text for the split-bill module and builds the required and range rules from
 * them. Every write stamps the user id held in ApplicationContext.GlobalContext.
 */
using System;
using System.Data;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using System.Data.Common;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Represents a ProjectSplitBillOverrideEntity business object.
    /// Based on table pcProjectSplitBillOverrides.
    /// </summary>
    [Serializable()]
    public class ProjectSplitBillOverrideEntity : CPBusinessBase<ProjectSplitBillOverrideEntity>
    {

        #region Business Properties and Methods


        /// <summary>
        /// IdentityField pairs an id with name columns read alongside it in Fetch; Child_Insert
        /// sends its DBValue rather than the wrapper.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
        public IdentityField<Guid> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> MainContactIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.MainContactId);
        public IdentityField<Guid> MainContactId
        {
            get { return GetProperty(MainContactIdProperty); }
            set { SetProperty(MainContactIdProperty, value); }
        }

        /// <summary>
        /// Set from the parent project's engagement when the list creates the item, and sent to the
        /// database only on insert.
        /// </summary>
        public static readonly PropertyInfo<Guid> MainEngagementIdProperty = RegisterProperty<Guid>(p => p.MainEngagementId);
        public Guid MainEngagementId
        {
            get { return GetProperty(MainEngagementIdProperty); }
            set { SetProperty(MainEngagementIdProperty, value); }
        }

        public static readonly PropertyInfo<string> MainEngagementNameProperty = RegisterProperty<string>(p => p.MainEngagementName);
        public string MainEngagementName
        {
            get { return GetProperty(MainEngagementNameProperty); }
            set { SetProperty(MainEngagementNameProperty, value); }
        }

        public static readonly PropertyInfo<string> MainEngagementAlternateNameProperty = RegisterProperty<string>(p => p.MainEngagementAlternateName);
        public string MainEngagementAlternateName
        {
            get { return GetProperty(MainEngagementAlternateNameProperty); }
            set { SetProperty(MainEngagementAlternateNameProperty, value); }
        }

        /// <summary>
        /// Together with ProjectId, this is the only identifying value passed to the update and
        /// delete procedures; FindItem and RemoveItems in the list also match on it.
        /// </summary>
        public static readonly PropertyInfo<Guid> SplitEngagementIdProperty = RegisterProperty<Guid>(p => p.SplitEngagementId);
        public Guid SplitEngagementId
        {
            get { return GetProperty(SplitEngagementIdProperty); }
            set { SetProperty(SplitEngagementIdProperty, value); }
        }

        public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(p => p.ProjectId);
        public Guid ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        /// <summary>
        /// Bounded by the min 0 and max 100 rules in AddRules when page content has loaded;
        /// SetProperty reruns those rules on each assignment, so setting 150 shows a broken rule at
        /// once rather than at save.
        /// </summary>
        public static readonly PropertyInfo<decimal> PercentageProperty = RegisterProperty<decimal>(p => p.Percentage);
        public decimal Percentage
        {
            get { return GetProperty(PercentageProperty); }
            set { SetProperty(PercentageProperty, value); }
        }

        /// <summary>
        /// Getter only: CreatedOn and UpdatedOn are filled solely by Fetch and are never sent to a
        /// stored procedure.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// Guid? lets the updater id be absent; Fetch reads it with GetNullableIdentityField.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        #endregion

        #region Business Rules

        protected override void AddBusinessRules()
        {
            // Base rules are added first; BusinessRulesLoaderCommand then returns page content and
            // field metadata for the three page codes in a single result.
            base.AddBusinessRules();
            var pageCodes = new MobileList<string> { CommonPageCodes_Enums.Customer_MainContactId, CommonPageCodes_Enums.Generic_Percentage, CommonPageCodes_Enums.Generic_PercentageRange };
            var metaBsl = BusinessRulesLoaderCommand.Execute(pageCodes, ModuleName.ProjectSplitBill);
            AddRules(metaBsl.PageContent, metaBsl.MetaData);


        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Either argument may be null: without metadata only the hand-written rules apply, and
            // without page content only the metadata rules apply, so the required and range rules
            // below depend on page content having loaded.
            if (metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager);

            // The customer caption comes from a separate description lookup rather than from page
            // content, so the CustomerId rule has its own label source.
            GetDescriptionCommand cmdCustomerCaption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer");

            if (pc != null)
            {
                // Both identity fields get a GuidRequiredRule with the same message code and
                // trailing argument, each labelled with its own caption.
                BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, cmdCustomerCaption.Description, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(MainContactIdProperty, pc.GetPageContentValue("62305"), "60055", -9));
                // Both percentage rules share one caption; the lower bound is 0 and the upper
                // bound is 100, and the upper rule has its own message code.
                BusinessRules.AddRule(new MinValueRule<decimal>(PercentageProperty, pc.GetPageContentValue("96054"), 0));
                BusinessRules.AddRule(new MaxValueRule<decimal>(PercentageProperty, pc.GetPageContentValue("96054"), "90814", 100));
            }
        }

        #endregion

        #region Factory Methods

        /// <summary>
        /// DisableIEditableObject turns off CSLA's IEditableObject support, so data-binding calls
        /// to BeginEdit, CancelEdit and EndEdit take no undo snapshots of this child.
        /// </summary>
        public ProjectSplitBillOverrideEntity()
        {
            //This solves the thread abort exception
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Called by the list's Child_Fetch once per row; the data portal runs Child_Fetch below
        /// against the reader's current row.
        /// </summary>
        internal static ProjectSplitBillOverrideEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectSplitBillOverrideEntity>(reader);
        }

        protected void InitializeLists()
        {
            // This is where the child collections get instantiated
        }

        /// <summary>
        /// RunLocal keeps creation on the calling side, since this method only copies ids from the
        /// criteria and makes no database call.
        /// </summary>
        [RunLocal]
        protected void Child_Create(NewSplitBillProject criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            // Only the three ids come from the criteria; customer, contact and percentage are not
            // loaded here, and the CheckRules call that follows gives the new item its broken-rule
            // state from the start.
            LoadProperty(MainEngagementIdProperty, criteria.MainEngagementId);
            LoadProperty(SplitEngagementIdProperty, criteria.SplitEngagementId);
            LoadProperty(ProjectIdProperty, criteria.ProjectId);

            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Identity fields are initialized before Fetch loads over them, and rules are checked
            // afterwards, so the validity state reflects the stored values.
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }
        private void Fetch(CPSafeDataReader reader)
        {
            // Each identity field is built from its id column plus name columns; CreatedBy and
            // UpdatedBy also read a full-name column, and UpdatedBy is read as nullable.
            LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
            LoadProperty(MainEngagementIdProperty, reader.GetGuid("MainEngagementId"));
            LoadProperty(MainEngagementNameProperty, reader.GetString("MainEngagementName"));
            LoadProperty(MainEngagementAlternateNameProperty, reader.GetString("MainEngagementAlternateName"));
            LoadProperty(SplitEngagementIdProperty, reader.GetGuid("SplitEngagementId"));
            LoadProperty(ProjectIdProperty, reader.GetGuid("ProjectId"));
            LoadProperty(PercentageProperty, reader.GetDecimal("Percentage"));
            LoadProperty(MainContactIdProperty, reader.GetIdentityField("MainContactId", "MainContactName"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName", "CreatedByFullName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName", "UpdatedByFullName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
        }
        #endregion

        #region Saving

        protected void Child_Insert(DbTransaction tx)
        {
            // Binding the command to the transaction's connection and transaction makes the insert
            // commit or roll back together with the rest of the parent's save.
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daProjectSplitBillOverride_Insert"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@MainEngagementId", DbType.Guid, ReadProperty(MainEngagementIdProperty));
                db.AddInParameter(cmd, "@SplitEngagementId", DbType.Guid, ReadProperty(SplitEngagementIdProperty));
                // CustomerId and MainContactId are sent as DBValue, the database form of the
                // identity field, not as the wrapper object.
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).DBValue);
                db.AddInParameter(cmd, "@MainContactId", DbType.Guid, ReadProperty(MainContactIdProperty).DBValue);
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(cmd, "@Percentage", DbType.Decimal, ReadProperty(PercentageProperty));
                // The user id is parsed from the GlobalContext entry: a missing entry throws on
                // ToString, and a non-guid string throws FormatException, so the save fails before
                // the command runs.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cmd.ExecuteNonQuery();
            }

            // Child objects are saved after this row, within the same transaction.
            FieldManager.UpdateChildren(tx);
        }

        protected void Child_Update(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daProjectSplitBillOverride_Update"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                // Unlike the insert, the update passes neither the main engagement, the customer
                // nor the main contact.
                db.AddInParameter(cmd, "@SplitEngagementId", DbType.Guid, ReadProperty(SplitEngagementIdProperty));
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(cmd, "@Percentage", DbType.Decimal, ReadProperty(PercentageProperty));
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cmd.ExecuteNonQuery();
            }

            FieldManager.UpdateChildren(tx);
        }

        protected void Child_DeleteSelf(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daProjectSplitBillOverride_Delete"))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                // Delete passes the same split engagement and project pair as the update, along
                // with the user id.
                db.AddInParameter(cmd, "@SplitEngagementId", DbType.Guid, ReadProperty(SplitEngagementIdProperty));
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cmd.ExecuteNonQuery();
            }
        }
        #endregion


        #region Nested Classes
        /// <summary>
        /// Criteria for Child_Create that carry the three ids a new override needs; the list builds
        /// it from its parent project and the chosen split engagement.
        /// </summary>
        [Serializable()]
        protected internal class NewSplitBillProject : CPCriteriaBase<NewSplitBillProject>
        {
            #region Business Methods

            /// <summary>
            /// These properties use ReadProperty and LoadProperty, so values are stored without
            /// authorization or rule checks; they are internal and are set through the constructor
            /// or by other code in this assembly.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> MainEngagementIdProperty = RegisterProperty<Guid>(c => c.MainEngagementId);
            internal Guid MainEngagementId
            {
                get { return ReadProperty(MainEngagementIdProperty); }
                set { LoadProperty(MainEngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> SplitEngagementIdProperty = RegisterProperty<Guid>(c => c.SplitEngagementId);
            internal Guid SplitEngagementId
            {
                get { return ReadProperty(SplitEngagementIdProperty); }
                set { LoadProperty(SplitEngagementIdProperty, value); }
            }

            #endregion

            #region Factory Methods

            internal NewSplitBillProject() { }
            /// <summary>
            /// Assigns through the internal setters, which load the values directly.
            /// </summary>
            public NewSplitBillProject(Guid projectId, Guid mainEngagementId, Guid splitEngagementId)
            {
                ProjectId = projectId;
                MainEngagementId = mainEngagementId;
                SplitEngagementId = splitEngagementId;
            }

            #endregion
        }
        #endregion

    }
}

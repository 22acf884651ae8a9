/*
 * Represents one row of the CompetitorCategoryLink table, which pairs a category id with a
 * competitor id, along with descriptive and audit fields about the competitor read from joined
 * tables. The owning list creates instances in one of two ways. Child_Create seeds the competitor
 * from the parent CompetitorEntity, and Child_Fetch reads the reader's current row. On save, only
 * insert and delete reach the database, both on the caller's transaction, and an update is
 * refused.
 */
using System;
using System.Text;
using System.Data.SqlClient;
using Csla;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices;
using Csla.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.BusinessServices.Competitor;

namespace Albezo.BusinessServices.Competitor
{
    /// <summary>
    /// Business object.
    /// </summary>
    [Serializable]
    public class CompetitorCategoryLinkEntity : CPBusinessBase<CompetitorCategoryLinkEntity>
    {
        #region Properties
        public static readonly PropertyInfo<IdentityField<Guid>> CategoryIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CategoryId);
        public IdentityField<Guid> CategoryId
        {
            get { return GetProperty(CategoryIdProperty); }
            set { SetProperty(CategoryIdProperty, value); }
        }

        public static readonly PropertyInfo<string> CategoryDescriptionProperty = RegisterProperty<string>(p => p.CategoryDescription);
        public string CategoryDescription
        {
            get { return GetProperty(CategoryDescriptionProperty); }
            set { SetProperty(CategoryDescriptionProperty, value); }
        }

        /// <summary>
        /// The competitor half of the link key. Child_Create sets it from the parent competitor's
        /// id and name, and Fetch sets it from the CompetitorId and CompetitorName columns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CompetitorIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CompetitorId);
        public IdentityField<Guid> CompetitorId
        {
            get { return GetProperty(CompetitorIdProperty); }
            set { SetProperty(CompetitorIdProperty, value); }
        }

        public static readonly PropertyInfo<string> CompetitorDescriptionProperty = RegisterProperty<string>(p => p.CompetitorDescription);
        public string CompetitorDescription
        {
            get { return GetProperty(CompetitorDescriptionProperty); }
            set { SetProperty(CompetitorDescriptionProperty, value); }
        }


        /// <summary>
        /// The audit properties from here down have getters only. They change solely through
        /// LoadProperty in Fetch, and Child_Insert never writes them back.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CompetitorCreatedOnProperty = RegisterProperty<SmartDate>(p => p.CompetitorCreatedOn);
        public SmartDate CompetitorCreatedOn
        {
            get { return GetProperty(CompetitorCreatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> CompetitorCreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CompetitorCreatedBy);
        public IdentityField<Guid> CompetitorCreatedBy
        {
            get { return GetProperty(CompetitorCreatedByProperty); }
        }

        /// <summary>
        /// Declared nullable, but Fetch always wraps the reader's SmartDate, so after a fetch it
        /// holds a value.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> CompetitorUpdatedOnProperty = RegisterProperty<SmartDate?>(p => p.CompetitorUpdatedOn);
        public SmartDate? CompetitorUpdatedOn
        {
            get { return GetProperty(CompetitorUpdatedOnProperty); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> CompetitorUpdatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CompetitorUpdatedBy);
        public IdentityField<Guid> CompetitorUpdatedBy
        {
            get { return GetProperty(CompetitorUpdatedByProperty); }
        }
        #endregion

        #region Validation Rules and Factory methods

        ///<summary>
        /// Constructor
        ///</summary>
        public CompetitorCategoryLinkEntity()
        {
            // Turns off CSLA's IEditableObject support, so data-binding BeginEdit and CancelEdit
            // calls do not snapshot or roll back this object.
            DisableIEditableObject = true;
        }

        internal static CompetitorCategoryLinkEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild builds a new instance and routes to Child_Fetch(CPSafeDataReader), which
            // reads the row the reader currently points at.
            return DataPortal.FetchChild<CompetitorCategoryLinkEntity>(reader);
        }

        protected void InitializeLists()
        {

        }
        #endregion

        #region Data Access

        protected void Child_Create(SingleCriteria<CompetitorCategoryLinkEntity, CompetitorEntity> criteria)
        {
            base.InitializeIdentityFields();
            InitializeLists();

            // Only the competitor side is seeded, using the parent CompetitorEntity's CompetitorId
            // and Name. The category id keeps whatever InitializeIdentityFields gave it, so the
            // caller sets it before Child_Insert binds it.
            LoadProperty(
                CompetitorIdProperty, new IdentityField<Guid>(criteria.Value.CompetitorId, criteria.Value.Name));

            // Rules are checked after the load, so the broken-rule state reflects the seeded
            // competitor.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Load all of the data from the reader object into the properties of this instance
        /// of read object. Usually called from the DataPortal Fetch/Create methods.
        /// </summary>
        /// <param name="reader">Open data reader object that is located just before the record.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Fetch fills every registered property from the current row, and the rules run last
            // so they see the loaded values.
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <param name="reader">Open data reader object that is located just before the record.</param>
        protected void Fetch(CPSafeDataReader reader)
        {
            // These column names must match the aliases of the SELECT in
            // CompetitorCategoryLinkEntityList. The created-by and updated-by fields each take an
            // id, a name and an alternate-name column.
            LoadProperty(CategoryIdProperty, reader.GetIdentityField("CategoryId", "CategoryName"));
            LoadProperty(CompetitorIdProperty, reader.GetIdentityField("CompetitorId", "CompetitorName"));
            LoadProperty(CategoryDescriptionProperty, reader.GetString("CategoryDescription"));
            LoadProperty(CompetitorDescriptionProperty, reader.GetString("CompetitorDescription"));
            LoadProperty(CompetitorCreatedOnProperty, reader.GetSmartDate("CompetitorCreatedOn"));
            LoadProperty(CompetitorCreatedByProperty, reader.GetIdentityField("CompetitorCreatedById", "CompetitorCreatedByName", "CompetitorCreatedByAltName"));
            LoadProperty(CompetitorUpdatedOnProperty, new SmartDate?(reader.GetSmartDate("CompetitorUpdatedOn")));
            LoadProperty(CompetitorUpdatedByProperty, reader.GetIdentityField("CompetitorUpdatedById", "CompetitorUpdatedByName", "CompetitorUpdatedByAltName"));
        }


        /// <summary>
        /// code to handle inserts.
        /// </summary>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            var cmdTxt = new StringBuilder();
            cmdTxt.Append("INSERT INTO  [CompetitorCategoryLink] (");
            cmdTxt.Append("             CategoryId ");
            cmdTxt.Append("            ,CompetitorId ");
            cmdTxt.Append(") VALUES (");
            cmdTxt.Append("             @CategoryId ");
            cmdTxt.Append("            ,@CompetitorId ");
            cmdTxt.Append(")");

            // Assigning the caller's connection and transaction makes the insert commit or roll
            // back together with the rest of the save.
            using (var command = CPUtilities.GetSqlStringCommand(db, cmdTxt.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                db.AddInParameter(command, "@CategoryId", System.Data.DbType.Guid, this.ReadProperty(CategoryIdProperty).DBValue);
                db.AddInParameter(command, "@CompetitorId", System.Data.DbType.Guid, this.ReadProperty(CompetitorIdProperty).DBValue);

                command.ExecuteNonQuery();
            }


            // Passes the same transaction on to any child fields of this object.
            FieldManager.UpdateChildren(tx);
        }


        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            // A link row is only ever inserted or deleted here, so a save that reaches update on
            // an existing item throws.
            throw new NotSupportedException("The Child_Update operation is not valid for this object");
        }

        /// <summary>
        /// Code to handle deletes
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            var cmdTxt = new StringBuilder();
            // Both ids are matched because together they identify one link row. If the pair is
            // absent, the statement deletes nothing and raises no error.
            cmdTxt.Append("DELETE CompetitorCategoryLink ");
            cmdTxt.Append("WHERE  CategoryId = @CategoryId ");
            cmdTxt.Append("       AND CompetitorId = @CompetitorId ");

            using (var command = CPUtilities.GetSqlStringCommand(db, cmdTxt.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                db.AddInParameter(command, "@CategoryId", System.Data.DbType.Guid, this.ReadProperty(CategoryIdProperty).DBValue);
                db.AddInParameter(command, "@CompetitorId", System.Data.DbType.Guid, this.ReadProperty(CompetitorIdProperty).DBValue);

                command.ExecuteNonQuery();
            }
        }
        #endregion
    }
}

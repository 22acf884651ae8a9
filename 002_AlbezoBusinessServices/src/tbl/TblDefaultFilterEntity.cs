/*
 * Stores one default filter per entity type for the logged-in user in tblDefaultFilter.
 * NewTblDefaultFilter leads to DataPortal_Create, which loads the given entity and filter id.
 * Saving that new object runs DataPortal_Insert, which writes the row inside a transaction with
 * the current user as owner and creator. GetTblDefaultFilter and DeleteTblDefaultFilter both match
 * rows on entity and user only, so the filter id in NewFilterCriteria matters only when creating.
 * The user id always comes from CSLA's GlobalContext["LoggedInUser"], which must hold a Guid
 * string.
 */
using System;
using System.Transactions;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.tbl
{
    [Serializable()]
    public class TblDefaultFilterEntity : CPBusinessBase<TblDefaultFilterEntity>
    {
        #region Business Methods

        public Guid FilterId
        {
            get { return GetProperty(FilterIdProperty); }
            set { SetProperty(FilterIdProperty, value); }
        }
        public AlbezoEntity Entity
        {
            get { return GetProperty(EntityProperty); }
            set { SetProperty(EntityProperty, value); }
        }
        public Guid ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }
        /// <summary>
        /// Read-only, and it is neither selected nor loaded by Fetch, so after a fetch it keeps its
        /// initial value.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
        }

        #endregion

        #region Factory Methods

        public TblDefaultFilterEntity()
        {
            // The object is not marked as a child, so it is saved as a root through the data
            // portal; IEditableObject support is switched off for data binding.
            DisableIEditableObject = true;
        }

        #region Create Method
        /// <summary>
        /// Creates a new instance of the object
        /// </summary>
        /// <param name="Entity">Entity type the filter applies to</param>
        /// <param name="FilterId">Filter identifier</param>
        public static TblDefaultFilterEntity NewTblDefaultFilter(AlbezoEntity Entity, Guid FilterId)
        {
            return DataPortal.Create<TblDefaultFilterEntity>(new NewFilterCriteria(Entity, FilterId));
        }
        #endregion
        #region Get Method
        /// <summary>
        /// Gets the current user's default filter for the entity type
        /// </summary>
        /// <param name="Entity">Entity type the filter applies to</param>
        /// <returns></returns>
        public static TblDefaultFilterEntity GetTblDefaultFilter(AlbezoEntity Entity)
        {
            // Guid.Empty fills the unused filter id, because the fetch selects by entity and user
            // alone.
            return DataPortal.Fetch<TblDefaultFilterEntity>(new NewFilterCriteria(Entity, Guid.Empty));
        }
        #endregion
        #region Delete Method
        /// <summary>
        /// Deletes the current user's default filter for the entity type from storage
        /// </summary>
        /// <param name="Entity">Entity type the filter applies to</param>
        public static void DeleteTblDefaultFilter(AlbezoEntity Entity)
        {
            // Removes every row for this entity and the current user, whatever its filter id.
            DataPortal.Delete<TblDefaultFilterEntity>(new NewFilterCriteria(Entity, Guid.Empty));
        }
        #endregion

        #endregion
        #region DataPortal Hooks

        protected void InitializeLists()
        {
            // Gives Entity a fallback of tblExpense; Create overwrites it right away, but a fetch
            // that finds no row leaves it in place.
            LoadProperty(EntityProperty, AlbezoEntity.tblExpense);
        }
        #endregion
        #region CSLA Methods

        /// <summary>
        /// Initializes a new instance with default values and the given criteria
        /// </summary>
        protected void DataPortal_Create(NewFilterCriteria criteria)
        {
            // Initialize the business object to default values
            InitializeIdentityFields();
            // Runs before the criteria values are loaded, so the tblExpense fallback does not
            // survive a create.
            InitializeLists();
            LoadProperty(EntityProperty, criteria.Entity);
            LoadProperty(FilterIdProperty, criteria.FilterId);
            // Runs the business rules against the new values.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// This method is used by the CSLA Data Portal to get an instance of the business object
        /// </summary>
        protected void DataPortal_Fetch(NewFilterCriteria criteria)
        {
            // Initialize the business object to default values
            InitializeIdentityFields();
            InitializeLists();
            //Create the database object
            Database db = CPUtilities.CreateDatabase();

            // NOLOCK lets the read skip waiting for row locks, so it can see rows from uncommitted
            // transactions.
            const string fetchSql =
                "SELECT Entity, FilterId, ResourceId FROM tblDefaultFilter WITH (NOLOCK) WHERE Entity=@Entity AND ResourceId=@ResourceId ";
            
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, fetchSql))
            {
                // The enum is stored by its name; for example AlbezoEntity.tblExpense is written
                // and matched as the string "tblExpense".
                db.AddInParameter(cmd, "@Entity", DbType.String, criteria.Entity.ToString());
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                //Retrieve the result
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is read; if none matches, the object keeps its defaults
                    // (Entity tblExpense, with the other fields at their initialized values).
                    if (dr.Read())
                    {
                        Fetch(dr);
                    }
                }
            }
        }

        /// <summary>
        /// Loads the business object from the current row of the reader
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            // Turns the stored name back into the enum; a name that is not an AlbezoEntity member
            // makes Enum.Parse throw ArgumentException.
            LoadProperty(EntityProperty, (AlbezoEntity)Enum.Parse(typeof(AlbezoEntity), reader.GetString("Entity")));
            LoadProperty(FilterIdProperty, reader.GetGuid("FilterId"));
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
        }


        /// <summary>
        /// Saves a new instance of the object to storage.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            Database db = CPUtilities.CreateDatabase();
            // The cast requires a SQL Server database; any other provider's connection throws
            // InvalidCastException here.
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                DbTransaction tr = cn.BeginTransaction();
                try
                {
                    var sb = new System.Text.StringBuilder(512);
                    sb.Append("INSERT tblDefaultFilter (Entity, FilterId, ResourceId, CreatedBy, CreatedOn) ");
                    sb.Append("VALUES (@Entity, @FilterId, @ResourceId, @CreatedBy, getDate())");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        // The command is bound to this connection and transaction, so the insert
                        // commits or rolls back with them.
                        cmd.Connection = cn;
                        cmd.Transaction = tr;
                        db.AddInParameter(cmd, "@Entity", DbType.String, Entity.ToString());
                        // Reads the field directly, without property authorization checks.
                        db.AddInParameter(cmd, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty));
                        // The stored ResourceId is always the logged-in user; the object's
                        // ResourceId property is not used.
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                        cmd.ExecuteNonQuery();
                    }

                    tr.Commit();
                }
                catch (Exception)
                {
                    // Undoes the partial insert and rethrows, so the caller still sees the
                    // original error.
                    tr.Rollback();
                    throw;
                }
                
                cn.Close();
            }
        }


        protected override void DataPortal_DeleteSelf()
        {
            // Builds the criteria from the object's own Entity and FilterId, but the delete still
            // matches only on entity and current user.
            DataPortal_Delete(new NewFilterCriteria(Entity, FilterId));
        }


        protected void DataPortal_Delete(NewFilterCriteria criteria)
        {
            Database db = CPUtilities.CreateDatabase();
            using (SqlConnection cn = (SqlConnection)db.CreateConnection())
            {
                cn.Open();
                DbTransaction tr = cn.BeginTransaction();
                try
                {
                    var sb = new System.Text.StringBuilder(512);
                    // Deletes every row for this entity and user, so duplicate defaults are
                    // removed together.
                    sb.Append("DELETE tblDefaultFilter WHERE Entity=@Entity AND ResourceId=@ResourceId ");
                    
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                    {
                        cmd.Connection = cn;
                        cmd.Transaction = tr;
                        db.AddInParameter(cmd, "@Entity", DbType.String, criteria.Entity.ToString());
                        db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                        cmd.ExecuteNonQuery();
                    }

                    tr.Commit();
                }
                catch (Exception)
                {
                    tr.Rollback();
                    throw;
                }

                cn.Close();
            }
        }

        #endregion


        #region Properties

        public static readonly PropertyInfo<Guid> FilterIdProperty = RegisterProperty<Guid>(p => p.FilterId);
        /// <summary>
        /// Entity uses an enum type, which the SQL above converts to and from its name as a string.
        /// </summary>
        public static readonly PropertyInfo<AlbezoEntity> EntityProperty = RegisterProperty<AlbezoEntity>(c => c.Entity);
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

        /// <summary>
        /// Carries the entity and a filter id through the data portal; Create uses both values,
        /// while Fetch and Delete read only Entity.
        /// </summary>
        [Serializable()]
        protected internal class NewFilterCriteria : CPCriteriaBase<NewFilterCriteria>
        {
            /// <summary>
            /// These are the criteria's own registrations, separate from the entity's fields with
            /// the same names.
            /// </summary>
            internal static PropertyInfo<AlbezoEntity> EntityProperty = RegisterProperty<AlbezoEntity>(c => c.Entity);
            internal static PropertyInfo<Guid> FilterIdProperty = RegisterProperty<Guid>(c => c.FilterId);
            
            internal AlbezoEntity Entity
            {
                get { return ReadProperty(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }
            internal Guid FilterId
            {
                get { return ReadProperty(FilterIdProperty); }
                set { LoadProperty(FilterIdProperty, value); }
            }

            internal NewFilterCriteria()
            {
            }

            internal NewFilterCriteria(AlbezoEntity entity, Guid gFilterId)
            {
                Entity = entity;
                FilterId = gFilterId;
            }
        }
        #endregion
    }
}

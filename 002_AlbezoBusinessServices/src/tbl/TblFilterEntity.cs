/*
 * Represents one saved table filter as a CSLA editable business object, holding its owner
 * resource, name, shared and default flags, audit fields and a child list of filter criteria. The
 * static factory methods go through the CSLA DataPortal, which calls the matching DataPortal_
 * method. DataPortal_Create fills defaults, DataPortal_Fetch reads a stored procedure that returns
 * two result sets, and insert, update and delete each run inside their own connection and
 * transaction. Many steps read the logged-in user's id from ApplicationContext.GlobalContext, and
 * the fetch also reads the language and company profile, so those entries must be set before any
 * database call. The Name rules take their messages from page content loaded when the rules are
 * built.
 */
using System;
using System.Text;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq.Expressions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;

namespace Albezo.BusinessServices.tbl
{
    /// <summary>
    /// CSLA keeps the values in the field manager, so the public setters run rules and mark the
    /// object dirty, while LoadProperty calls in the data methods set values without doing either.
    /// </summary>
    [Serializable]
    public class TblFilterEntity : CPBusinessBase<TblFilterEntity>
    {
        #region Business Methods

        public static readonly PropertyInfo<Guid> FilterIdProperty = RegisterProperty<Guid>(p => p.FilterId);//Primary Key
        public Guid FilterId
        {
            get { return GetProperty(FilterIdProperty); }
            set { SetProperty(FilterIdProperty, value); }
        }

        /// <summary>
        /// Persisted as the enum member's name: insert writes Entity.ToString() and Fetch parses
        /// that text back, so the member names are the stored format.
        /// </summary>
        public static readonly PropertyInfo<AlbezoEntity> EntityProperty = RegisterProperty<AlbezoEntity>(c => c.Entity);
        public AlbezoEntity Entity
        {
            get { return GetProperty(EntityProperty); }
            set { SetProperty(EntityProperty, value); }
        }

        /// <summary>
        /// Owner of the filter; insert writes only its DBValue, and the update statement never
        /// changes it.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceProperty = RegisterProperty<IdentityField<Guid>>(c => c.Resource);
        public IdentityField<Guid> Resource
        {
            get { return GetProperty(ResourceProperty); }
            set { SetProperty(ResourceProperty, value); }
        }

        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
        public string Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }
        /// <summary>
        /// Switching this from true to false and saving also removes other resources'
        /// default-filter rows that point at this filter (see DataPortal_Update).
        /// </summary>
        public static readonly PropertyInfo<bool> SharedProperty = RegisterProperty<bool>(c => c.Shared);
        public bool Shared
        {
            get { return GetProperty(SharedProperty); }
            set { SetProperty(SharedProperty, value); }
        }

        /// <summary>
        /// Set to false on create and loaded on fetch; neither the insert nor the update statement
        /// writes it.
        /// </summary>
        public static readonly PropertyInfo<bool> DefaultFilterProperty = RegisterProperty<bool>(c => c.DefaultFilter);
        public bool DefaultFilter
        {
            get { return GetProperty(DefaultFilterProperty); }
            set { SetProperty(DefaultFilterProperty, value); }
        }

        /// <summary>
        /// The audit properties have no setter and are filled only through LoadProperty; the stored
        /// dates come from the server's GetDate() and are not read back after a save.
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
        }
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// Nullable because Fetch reads it with GetNullableIdentityField; insert, update and delete
        /// overwrite it locally with the logged-in user.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<System.Guid?>>(p => p.UpdatedBy);
        public IdentityField<System.Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        /// <summary>
        /// Child list filled from the second result set of the fetch procedure; insert and update
        /// save it through FieldManager.UpdateChildren in the parent's transaction.
        /// </summary>
        public static readonly PropertyInfo<TblFilterCriteriaEntityList> CriteriaListProperty = RegisterProperty<TblFilterCriteriaEntityList>(c => c.CriteriaList);
        public TblFilterCriteriaEntityList CriteriaList
        {
            get
            {
                return GetProperty(CriteriaListProperty);
            }
            set
            {
                SetProperty(CriteriaListProperty, value);
            }
        }
        #endregion

        #region Business Rules
        /// <summary>
        /// Fetches the messages for three page content keys through BusinessRulesLoaderCommand and
        /// hands them to AddRules; no metadata is passed here.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            // These keys must match the ones read with GetPageContentValue in AddRules.
            var pageIndexes = new Csla.Core.MobileList<string>() { "80297", "96211", "91982"};
            var pc = BusinessRulesLoaderCommand.Execute(pageIndexes, "TblFitlerEntity");
            this.AddRules(pc.PageContent, null);
        }
        #endregion
        #region Rules
        /// <summary>
        /// Defines the business rules taking into account the passed in meta data and translation objects
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Metadata rules are added before the Name rules, and only when metadata is supplied.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            // Without page content no Name rules are added at all, not even the required check.
            if (pc != null)
            {
                // Content-specific rules. 
                BusinessRules.AddRule(new StringRequiredRule(NameProperty, NameProperty.Name));
                BusinessRules.AddRule(new ValidateSpecialCharRule(NameProperty, pc.GetPageContentValue("80297"), pc.GetPageContentValue("96211"), -1));
                // Caps Name at 255 characters, with the message taken from key 91982.
                BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("91982"), 255));


            }
        }
        #endregion

        #region Factory Methods

        public TblFilterEntity()
        {
            // Stops data binding's IEditableObject calls such as BeginEdit and EndEdit from
            // driving n-level undo on this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// To create a new TblFilter
        /// </summary>
        /// <returns></returns>
        public static TblFilterEntity NewTblFilter()
        {
            // Each call generates a new random id, which DataPortal_Create loads as FilterId.
            return DataPortal.Create<TblFilterEntity>(new SingleCriteria<TblFilterEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// To create a new TblFilter with Guid
        /// </summary>
        /// <param name="newTblFilterEntityId"></param>
        /// <returns></returns>
        public static TblFilterEntity NewTblFilter(Guid newTblFilterEntityId)
        {
            // Same as the overload above, but the caller chooses the FilterId.
            return DataPortal.Create<TblFilterEntity>(new SingleCriteria<TblFilterEntity, Guid>(newTblFilterEntityId));
        }

        /// <summary>
        /// To Get TblFilter 
        /// </summary>
        /// <param name="id"></param>
        /// <param name="pndUnit">Current Pnd Unit type</param>
        /// <returns></returns>
        public static TblFilterEntity GetTblFilter(Guid id, string pndUnit = "H")
        {
            // pndUnit reaches the fetch procedure as @PNDUnit; GetFilterCriteria also turns an
            // empty value into "H".
            return DataPortal.Fetch<TblFilterEntity>(new GetFilterCriteria(id, pndUnit));
        }

        public static TblFilterEntity GetTblDefaultFilter(AlbezoEntity strEntity)
        {
            // GetDefault runs its own query first to resolve the logged-in user's default filter
            // id, so this costs two database round trips.
            return DataPortal.Fetch<TblFilterEntity>(new SingleCriteria<TblFilterEntity, Guid>(GetDefault(strEntity)));
        }


        /// <summary>
        /// Deletes the specified tbl filter.
        /// </summary>
        /// <param name="id">The id.</param>
        public static void DeleteTblFilter(Guid id)
        {
            // Deletes by id through DataPortal_Delete without loading the object first.
            DataPortal.Delete<TblFilterEntity>(new SingleCriteria<TblFilterEntity, Guid>(id));
        }

        protected void InitializeLists()
        {
        }

        #region DataPortal

        protected void DataPortal_Create(SingleCriteria<TblFilterEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // LoadProperty sets the initial values without marking them changed or running rules.
            this.LoadProperty(FilterIdProperty, criteria.Value);
            this.LoadProperty(DefaultFilterProperty, false);
            this.LoadProperty(SharedProperty, false);
            // Rules are checked immediately, so a new filter with an empty Name already reports
            // the required rule as broken.
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Fetch(GetFilterCriteria criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            Database database = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "daTblFilterEdit_GetPK"))
            {
                database.AddInParameter(dbCommand, "@FilterId", DbType.Guid, criteria.FilterId);
                // LoggedInUser must hold GUID text: a missing entry throws NullReferenceException
                // and malformed text throws FormatException, both before the procedure runs.
                database.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                database.AddInParameter(dbCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // True only when CompanyProfile, upper-cased, equals ITD exactly; for example
                // "itd" gives true and "ITD2" gives false.
                database.AddInParameter(dbCommand, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
                database.AddInParameter(dbCommand, "@PNDUnit", DbType.String, criteria.PNDUnit);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // Only the first row of the first result set is used; when no row comes back,
                    // RecordNotFoundException is thrown.
                    if (dataReader.Read())
                    {
                        Fetch(dataReader);
                        // The procedure returns the filter row first and its criteria rows second;
                        // NextResult moves the same reader on to the criteria, which GetList
                        // reads.
                        dataReader.NextResult();
                        LoadProperty(CriteriaListProperty, TblFilterCriteriaEntityList.GetList(dataReader));
                    }
                    else
                        throw new Albezo.CommonServices.BO.RecordNotFoundException();
                }
            }
            // Rules run after loading because LoadProperty does not trigger them.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps one row onto the properties; the column names must match what daTblFilterEdit_GetPK
        /// returns.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            this.LoadProperty(FilterIdProperty, reader.GetGuid("FilterId"));
            // The stored Entity text must match a AlbezoEntity member name exactly, or
            // Enum.Parse throws.
            this.LoadProperty(EntityProperty, (AlbezoEntity) Enum.Parse(typeof(AlbezoEntity), reader.GetString("Entity")));
            // Each identity field is built from an id column plus a name and an alternate-name
            // column.
            this.LoadProperty(ResourceProperty, reader.GetIdentityField("ResourceId", "ResName", "ResAlternateName"));
            this.LoadProperty(NameProperty, reader.GetString("Name"));
            this.LoadProperty(DefaultFilterProperty, reader.GetBoolean("DefaultFilter"));
            this.LoadProperty(SharedProperty, reader.GetBoolean("Shared"));
            this.LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            this.LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            this.LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            this.LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
        }

        protected override void DataPortal_Insert()
        {
            // Creator and updater are both set to the logged-in user before the SQL runs, because
            // the parameters below read them back through ReadProperty.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<System.Guid?>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            Database database = CPUtilities.CreateDatabase();
            // The statement is fixed text and every value goes in as a parameter; CreatedOn and
            // UpdatedOn are stamped by GetDate() on the server.
            StringBuilder sbQuery = new StringBuilder(512);
            sbQuery.Append("INSERT INTO   dbo.TblFilter (");
            sbQuery.Append("             FilterId ");
            sbQuery.Append("            ,Entity ");
            sbQuery.Append("            ,ResourceId ");
            sbQuery.Append("            ,Name ");
            sbQuery.Append("            ,Shared ");
            sbQuery.Append("            ,CreatedOn ");
            sbQuery.Append("            ,CreatedBy ");
            sbQuery.Append("            ,UpdatedOn ");
            sbQuery.Append("            ,UpdatedBy ");
            sbQuery.Append(") VALUES (");
            sbQuery.Append("             @FilterId ");
            sbQuery.Append("            ,@Entity ");
            sbQuery.Append("            ,@ResourceId ");
            sbQuery.Append("            ,@Name ");
            sbQuery.Append("            ,@Shared ");
            sbQuery.Append("            ,GetDate() ");
            sbQuery.Append("            ,@CreatedBy ");
            sbQuery.Append("            ,GetDate() ");
            sbQuery.Append("            ,@UpdatedBy ");
            sbQuery.Append(")");
            using (SqlConnection connection = (SqlConnection) database.CreateConnection())
            {
                connection.Open();
                // One transaction covers the parent insert and the child saves, so a failure in
                // either rolls back both.
                DbTransaction tran = connection.BeginTransaction();
                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sbQuery.ToString()))
                    {
                        // The command must be attached to this open connection and transaction for
                        // ExecuteNonQuery to run inside the transaction.
                        dbCommand.Connection = connection;
                        dbCommand.Transaction = tran;
                        database.AddInParameter(dbCommand, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty));
                        // Written as the enum name, the same form Fetch parses.
                        database.AddInParameter(dbCommand, "@Entity", DbType.String, Entity.ToString());
                        database.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(ResourceProperty).DBValue);
                        database.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                        database.AddInParameter(dbCommand, "@Shared", DbType.Boolean, ReadProperty(SharedProperty));
                        database.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        dbCommand.ExecuteNonQuery();
                    }
                    // Children are saved after the parent row exists, inside the same transaction.
                    FieldManager.UpdateChildren(tran);
                    tran.Commit();
                }
                catch (Exception)
                {
                    tran.Rollback();
                    // The bare throw rethrows the original exception with its stack trace after
                    // the rollback.
                    throw;
                }
                connection.Close();
            }
        }

        protected override void DataPortal_Update()
        {
            // Only the updater is refreshed; the creator fields keep their loaded values.
            LoadProperty(UpdatedByProperty, new IdentityField<System.Guid?>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            Database database = CPUtilities.CreateDatabase();
            // When this save turns Shared off for a filter that is still shared in the table, the
            // default-filter rows of every other resource pointing at it are deleted first, in
            // line with GetDefault, which honours a default on another user's filter only while
            // that filter is shared. Example: filter F is shared and both its owner U1 and user U2
            // have it as their default; U1 saves with Shared false, so U2's row is deleted and
            // U1's row stays. Only Name, Shared and the update audit columns change.
            string cmdText = @"IF @Shared = 0x0 AND EXISTS(SELECT TOP 1 1 FROM dbo.TblFilter WITH (NOLOCK) WHERE Shared = 0x1 AND FilterId = @FilterId)
BEGIN
	DELETE TblDefaultFilter WHERE FilterId = @FilterId AND ResourceId <> @UpdatedBy
END
UPDATE   dbo.TblFilter 
SET     Name = @Name
        ,Shared = @Shared 
        ,UpdatedOn = GetDate() 
        ,UpdatedBy = @UpdatedBy 
WHERE   FilterId = @FilterId";
            using (SqlConnection connection = (SqlConnection) database.CreateConnection())
            {
                connection.Open();
                DbTransaction tran = connection.BeginTransaction();
                try
                {
                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, cmdText))
                    {
                        dbCommand.Connection = connection;
                        dbCommand.Transaction = tran;
                        database.AddInParameter(dbCommand, "@Name", DbType.String, ReadProperty(NameProperty));
                        database.AddInParameter(dbCommand, "@Shared", DbType.Boolean, ReadProperty(SharedProperty));
                        database.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(dbCommand, "@FilterId", DbType.Guid, ReadProperty(FilterIdProperty));
                        dbCommand.ExecuteNonQuery();
                    }
                    // Child criteria are saved in the same transaction as the parent update.
                    FieldManager.UpdateChildren(tran);
                    tran.Commit();
                }
                catch (Exception)
                {
                    tran.Rollback();
                    throw;
                }
                connection.Close();
            }
        }

        protected override void DataPortal_DeleteSelf()
        {
            // Deleting a loaded object reuses the criteria-based delete with the object's own
            // FilterId.
            DataPortal_Delete(new SingleCriteria<TblFilterEntity, Guid>(ReadProperty(FilterIdProperty)));
        }

        protected void DataPortal_Delete(SingleCriteria<TblFilterEntity, Guid> criteria)
        {
            // UpdatedBy is only set locally; the procedure receives the user as @LoggedInUserId.
            LoadProperty(UpdatedByProperty, new IdentityField<System.Guid?>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            Database database = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection) database.CreateConnection())
            {
                connection.Open();
                DbTransaction tran = connection.BeginTransaction();
                try
                {
                    // Unlike insert and update, no FieldManager.UpdateChildren call happens here;
                    // only the procedure runs inside the transaction.
                    using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "daTblFilterDelete"))
                    {
                        dbCommand.Connection = connection;
                        dbCommand.Transaction = tran;
                        database.AddInParameter(dbCommand, "@FilterId", DbType.Guid, criteria.Value);
                        database.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        dbCommand.ExecuteNonQuery();
                    }
                    tran.Commit();
                }
                catch (Exception)
                {
                    tran.Rollback();
                    throw;
                }
                connection.Close();
            }
        }
        #endregion

        /// <summary>
        /// Gets the id of the logged in user's default filter for the specified entity.
        /// </summary>
        /// <param name="strEntity">The entity.</param>
        /// <returns></returns>
        public static Guid GetDefault(AlbezoEntity strEntity)
        {
            // Ranks candidate defaults for the user and entity: rank 1 is a default row on one of
            // the user's own filters, rank 2 is a default row on any shared filter, and rank 3 is
            // a constant fallback row. ORDER BY 1 puts the best rank first. Example: the user owns
            // default filter A and has also marked shared filter B as default, so the rows come
            // back as (1,A), (2,B), (3,fallback) and A is returned. The query does not order rows
            // that share a rank.
            String sSQL = @"SELECT 1, tdf.FilterId FROM tblDefaultFilter tdf WITH (NOLOCK)
            INNER JOIN tblFilter tf WITH (NOLOCK) on tdf.FilterId=tf.FilterId AND tdf.ResourceId=tf.ResourceId WHERE tdf.Entity=@Entity AND tf.ResourceId=@ResourceId 
            UNION 
            SELECT 2, tdf.FilterId FROM tblDefaultFilter tdf WITH (NOLOCK)
            INNER JOIN tblFilter tf WITH (NOLOCK) on tdf.FilterId=tf.FilterId WHERE tdf.Entity=@Entity AND tdf.ResourceId=@ResourceId AND tf.Shared=1
            UNION 
            SELECT 3, '00000000-0000-0000-0000-000000000000'
            ORDER BY 1";
            Database database = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sSQL))
            {
                // Matched against the Entity column by the enum member's name.
                database.AddInParameter(dbCommand, "@Entity", DbType.String, strEntity.ToString());
                database.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // The third branch of the union always yields a row, so the read normally
                    // succeeds and returns the fallback id when the user has no default; the else
                    // branch runs only if no row comes back at all.
                    if (dataReader.Read())
                    {
                        // Only the first row, the one with the lowest rank, is used.
                        return dataReader.GetGuid("FilterId");
                    }
                    else
                    {
                        return Guid.Empty;
                    }
                }
            }
        }

        /// <summary>
        /// Looks up the description of a user-defined code.
        /// </summary>
        /// <param name="oEntity">The O entity.</param>
        /// <param name="strLookupColumn">The STR lookup column.</param>
        /// <param name="gId">The code detail id.</param>
        /// <returns></returns>
        public static String LookupUDFDesc(AlbezoEntity oEntity, string strLookupColumn, Guid gId)
        {
            // Returned when no row's CodeDetail matches gId.
            string sResult = "Not Found";

            Database database = CPUtilities.CreateDatabase();
            // The match on gId is not done by the procedure; the loop below scans the returned
            // rows in order.
            DbCommand dbCommand = CPUtilities.GetStoredProcCommand(database, "CP2009UDF_SearchUdfCodes");
            database.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            database.AddInParameter(dbCommand, "@CodeTypes", DbType.String, strLookupColumn);
            database.AddInParameter(dbCommand, "@Entity", DbType.String, oEntity.ToString());
            using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
            {
                while (dataReader.Read())
                {
                    if (dataReader.GetGuid("CodeDetail") == gId)
                    {
                        // The first matching row wins; returning from inside the using block still
                        // disposes the reader.
                        return dataReader.GetString("Description");
                    }
                }
            }
            return sResult;

        }
        #endregion

        #region Criteria

        /// <summary>
        /// Fetch criteria pairing the filter id with the unit; it is serializable so the data
        /// portal can send it across its boundary.
        /// </summary>
        [Serializable]
        protected internal class GetFilterCriteria : CPCriteriaBase<GetFilterCriteria>
        {
            internal static PropertyInfo<Guid> FilterIdProperty = RegisterProperty<Guid>(c => c.FilterId);
            internal Guid FilterId
            {
                get { return ReadProperty(FilterIdProperty); }
                set { LoadProperty(FilterIdProperty, value); }
            }

            internal static PropertyInfo<string> PNDUnitProperty = RegisterProperty<string>(c => c.PNDUnit);
            internal string PNDUnit
            {
                get { return ReadProperty(PNDUnitProperty); }
                set { LoadProperty(PNDUnitProperty, value); }
            }

            internal GetFilterCriteria(Guid filterId, string pndUnit)
            {
                FilterId = filterId;
                // An empty unit becomes "H", the same default GetTblFilter uses; null is passed
                // through unchanged.
                PNDUnit = pndUnit == string.Empty ? "H" : pndUnit;
            }
        }

        #endregion
    }
}

/*
 * Maps one knowledge-base entry to the KnowledgeBase table and its KBAttachment rows through the
 * CSLA data portal. The static factories pass a criteria object to DataPortal, and CSLA routes it
 * to the DataPortal_ method whose parameter type matches that criteria. A new entry can start
 * blank, as a copy of another entry, or from the text of a Request row. Fetch loads the entry and
 * then the attachments the current user may see. Insert, update and delete each open their own
 * connection. Every write and the attachment read take the current user from
 * ApplicationContext.GlobalContext["LoggedInUser"], which must hold a Guid string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Linq.Expressions;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.ComponentModel;
using System.Data.SqlClient;

namespace Albezo.BusinessServices.SupportKnowledge
{
    /// <summary>
    /// Editable CSLA business object for a knowledge entry; its fields are stored in registered
    /// properties, so they are read and written through GetProperty/SetProperty and
    /// LoadProperty/ReadProperty and not through plain backing fields.
    /// </summary>
    [Serializable()]
    public class SupportKnowledgeEntity : CPBusinessBase<SupportKnowledgeEntity>
    {
        #region Fields

        /// <summary>
        /// Shows the entry by its KBId Guid, so two entries with the same title still print
        /// differently.
        /// </summary>
        public override string ToString() { return this.KBId.ToString(); }
        #endregion

        #region Props

        public Guid KBId
        {
            get { return this.GetProperty(KBIdProperty); }
            set { this.SetProperty(KBIdProperty, value); }
        }

        /// <summary>
        /// Holds the type code as Id together with its description; fetch fills the description
        /// from the KBType table, while insert and update write only the Id.
        /// </summary>
        public IdentityField<string> KBType
        {
            get { return GetProperty(KBTypeProperty); }
            set { SetProperty(KBTypeProperty, value); }
        }

        public string Title
        {
            get { return GetProperty(TitleProperty); }
            set { SetProperty(TitleProperty, value); }
        }
        public string Keywords
        {
            get { return GetProperty(KeywordsProperty); }
            set { SetProperty(KeywordsProperty, value); }
        }
        public bool IsPublic
        {
            get { return GetProperty(IsPublicProperty); }
            set { SetProperty(IsPublicProperty, value); }
        }
        public bool GuestAccess
        {
            get { return GetProperty(GuestAccessProperty); }
            set { SetProperty(GuestAccessProperty, value); }
        }
        public string ProblemDescription
        {
            get { return GetProperty(ProblemDescriptionProperty); }
            set { SetProperty(ProblemDescriptionProperty, value); }
        }
        public string Resolution
        {
            get { return GetProperty(ResolutionProperty); }
            set { SetProperty(ResolutionProperty, value); }
        }
        public bool Approved
        {
            get { return GetProperty(ApprovedProperty); }
            set { SetProperty(ApprovedProperty, value); }
        }
        /// <summary>
        /// A SmartDate, so an entry that was never approved keeps an empty date and not
        /// DateTime.MinValue.
        /// </summary>
        public SmartDate ApprovedOn
        {
            get { return GetProperty(ApprovedOnProperty); }
            set { SetProperty(ApprovedOnProperty, value); }
        }
        /// <summary>
        /// Stores the approver's resource Guid together with their name and alternate name, which
        /// fetch reads from the Resources join.
        /// </summary>
        public IdentityField<Guid?> ApprovedBy
        {
            get { return GetProperty(ApprovedByProperty); }
            set { SetProperty(ApprovedByProperty, value); }
        }
        /// <summary>
        /// Links the entry to a Request: Id is the RequestId Guid and the name part is the
        /// RequestNum, filled both on fetch and when the entry is created from a request.
        /// </summary>
        public IdentityField<Guid?> RequestId
        {
            get { return GetProperty(RequestIdProperty); }
            set { SetProperty(RequestIdProperty, value); }
        }
        public string Reference
        {
            get { return GetProperty(ReferenceProperty); }
            set { SetProperty(ReferenceProperty, value); }
        }
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }
        public IdentityField<Guid?> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }
        /// <summary>
        /// Read-only to callers; it is set only on create (empty) and fetch, and the database sets
        /// its own value with Getdate() on insert and update.
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }

        #region References
        /// <summary>
        /// Read-only list; create loads an empty list and fetch replaces it with the shared
        /// attachments plus those the current user created.
        /// </summary>
        public SupportKnowledgeAttachmentEntityList Attachments
        {
            get { return GetProperty(AttachmentsProperty); }
        }

        #endregion
        #endregion
        #region Ctors

        /// <summary>
        /// With DisableIEditableObject set, CSLA's IEditableObject calls from data binding do
        /// nothing, so binding does not start or cancel edit levels on this object.
        /// </summary>
        public SupportKnowledgeEntity()
        {
            this.DisableIEditableObject = true;
        }
        #endregion

        #region factory methods

        /// <summary>
        /// Routes to the parameterless DataPortal_Create, giving a blank entry with a fresh KBId
        /// and defaults.
        /// </summary>
        public static SupportKnowledgeEntity NewSupportKnowledge()
        {
            return DataPortal.Create<SupportKnowledgeEntity>();
        }

        /// <summary>
        /// Throws through RecordNotFoundException when no undeleted row has this KBId.
        /// </summary>
        public static SupportKnowledgeEntity GetSupportKnowledge(Guid id)
        {
            return DataPortal.Fetch<SupportKnowledgeEntity>(
                new SingleCriteria<SupportKnowledgeEntity, Guid>(id));
        }


        /// <summary>
        /// Routes to DataPortal_Delete(SingleCriteria), which removes the KnowledgeBase row without
        /// loading the object first.
        /// </summary>
        public static void DeleteSupportKnowledge(Guid id)
        {
            DataPortal.Delete<SupportKnowledgeEntity>(new SingleCriteria<SupportKnowledgeEntity, Guid>(id));
        }


        /// <summary>
        /// Routes to DataPortal_Create(CriteriaCreateFromRequest); the returned entry is new and
        /// unsaved, so nothing is written until it is saved.
        /// </summary>
        public static SupportKnowledgeEntity CreateSupportKnowledgeFromRequest(Guid requestId)
        {
            return DataPortal.Create<SupportKnowledgeEntity>(new CriteriaCreateFromRequest(requestId));
        }


        /// <summary>
        /// Routes to the attachment-delete overload because the criteria type differs from the one
        /// used by DeleteSupportKnowledge.
        /// </summary>
        public static void DeleteSupportKnowledgeAttachments(Guid id, Guid[] attachments)
        {
            DataPortal.Delete<SupportKnowledgeEntity>(new CriteriaDeleteSupportKnowledgeAttachments(id, attachments));
        }

        #endregion

        #region DataPortal methods

        /// <summary>
        /// Sets the defaults shared by every create path; each call makes a new Guid, so every new
        /// entry gets its own KBId before any other data is copied in.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
            LoadProperty(KBIdProperty, Guid.NewGuid());
            LoadProperty(ApprovedProperty, false);
            // The DateTime? null is loaded into the SmartDate properties, so both dates read as
            // empty until the database supplies values.
            LoadProperty(ApprovedOnProperty, (DateTime?)null);
            LoadProperty(UpdatedOnProperty, (DateTime?)null);
            LoadProperty(DeletedProperty, false);
            // An empty list and not null, so Attachments can be enumerated on a new entry.
            LoadProperty(AttachmentsProperty, new SupportKnowledgeAttachmentEntityList());
        }

        /// <summary>
        /// Runs the business rules after the defaults so broken rules show on the blank entry at
        /// once.
        /// </summary>
        protected override void DataPortal_Create()
        {
            this.InitializeReferenceTypeProperties();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Builds a new entry that copies the title, problem, resolution and request link from an
        /// existing one; the KBId stays the fresh one from the initializer, so saving inserts a
        /// second row.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<SupportKnowledgeEntity, Guid> criteria)
        {
            this.InitializeReferenceTypeProperties();
            // A nested fetch; it throws if the source entry is missing or marked deleted, and then
            // no new entry is returned.
            SupportKnowledgeEntity fetched = DataPortal.Fetch<SupportKnowledgeEntity>(criteria);

            LoadProperty(TitleProperty, fetched.Title);
            LoadProperty(ProblemDescriptionProperty, fetched.ProblemDescription);
            LoadProperty(ResolutionProperty, fetched.Resolution);
            // A new IdentityField is built from the source's Id and Name, so the two objects do
            // not share one instance.
            LoadProperty(RequestIdProperty, new IdentityField<Guid?>(fetched.RequestId.Id, fetched.RequestId.Name));

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fills a new entry from a Request row: Description becomes the title, Details the problem
        /// text, and Cause and Solution are joined into the resolution.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromRequest criteria)
        {
            this.InitializeReferenceTypeProperties();

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT RequestId, RequestNum, Description, Details, Cause, Solution ");
            sql.Append("FROM Request WITH (NOLOCK) WHERE RequestId=@RequestId");
            using (DbCommand command =
                CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // The request Guid is passed as a parameter and never placed into the SQL text.
                db.AddInParameter(command, "@RequestId", DbType.Guid, criteria.RequestId);
                using (CPSafeDataReader reader =
                    new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    if (reader.Read())
                    {
                        // For Cause "Disk full" and Solution "Freed space" the resolution is "Disk
                        // full", an empty line, then "Freed space", each line ended with
                        // Environment.NewLine.
                        StringBuilder resolution = new StringBuilder();
                        resolution.AppendLine(reader.GetString("Cause"));
                        resolution.AppendLine("");
                        resolution.AppendLine(reader.GetString("Solution"));

                        LoadProperty(TitleProperty, reader.GetString("Description"));
                        LoadProperty(ProblemDescriptionProperty, reader.GetString("Details"));
                        LoadProperty(ResolutionProperty, resolution.ToString());
                        // RequestNum becomes the name part, so the link displays the request
                        // number while storing the Guid.
                        LoadProperty(RequestIdProperty, reader.GetNullableIdentityField("RequestId", "RequestNum"));
                    }
                    else
                    {
                        // signal that no record was found
                        throw new RecordNotFoundException();
                    }
                }
            }
        }


        /// <summary>
        /// Loads the entry in two queries on the same database object: the KnowledgeBase row with
        /// its display names from the joins, then its attachment list.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<SupportKnowledgeEntity, Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            // The joins are all outer, so a missing request, type or resource still returns the
            // row, with those name columns null.
            sql.Append("SELECT kb.*, r.RequestNum, kt.Description, ");
            sql.Append("cb.Name CreatedByName, cb.AlternateName CreatedByAlternateName, ");
            sql.Append("ub.Name UpdatedByName, ub.AlternateName UpdatedByAlternateName, ");
            sql.Append("ab.Name ApprovedByName, ab.AlternateName ApprovedByAlternateName ");
            sql.Append("FROM KnowledgeBase kb WITH (NOLOCK) ");
            sql.Append("LEFT OUTER JOIN Request r WITH (NOLOCK) ON kb.RequestId = r.RequestId ");
            sql.Append("LEFT OUTER JOIN KBType kt WITH (NOLOCK) ON kt.Code = kb.KBType ");
            sql.Append("LEFT OUTER JOIN Resources cb WITH (NOLOCK) ON kb.CreatedBy = cb.ResourceId ");
            sql.Append("LEFT OUTER JOIN Resources ub WITH (NOLOCK) ON kb.UpdatedBy = ub.ResourceId ");
            sql.Append("LEFT OUTER JOIN Resources ab WITH (NOLOCK) ON kb.ApprovedBy = ab.ResourceId ");
            // Only rows whose Deleted bit is 0 match, so a row marked deleted is reported as not
            // found.
            sql.Append("WHERE kb.KBId = @KBId and kb.deleted = 0x0");
            using (DbCommand command =
                CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(command, "@kBId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader =
                    new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    if (reader.Read())
                    {
                        LoadProperty(KBIdProperty, reader.GetGuid("KBId"));
                        // The type code and its description from KBType form one identity field.
                        LoadProperty(KBTypeProperty, reader.GetCodeField("KBType", "Description"));
                        LoadProperty(TitleProperty, reader.GetString("Title"));
                        LoadProperty(KeywordsProperty, reader.GetString("Keywords"));
                        LoadProperty(IsPublicProperty, reader.GetBoolean("IsPublic"));
                        LoadProperty(GuestAccessProperty, reader.GetBoolean("GuestAccess"));
                        LoadProperty(ProblemDescriptionProperty, reader.GetString("ProblemDescription"));
                        LoadProperty(ResolutionProperty, reader.GetString("Resolution"));
                        LoadProperty(ApprovedProperty, reader.GetBoolean("Approved"));
                        LoadProperty(ApprovedOnProperty, reader.GetSmartDate("ApprovedOn"));
                        LoadProperty(ApprovedByProperty, reader.GetNullableIdentityField("ApprovedBy", "ApprovedByName", "ApprovedByAlternateName"));
                        LoadProperty(RequestIdProperty, reader.GetNullableIdentityField("RequestId", "RequestNum"));
                        LoadProperty(ReferenceProperty, reader.GetString("Reference"));
                        LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
                        LoadProperty(CreatedByProperty, reader.GetNullableIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
                        LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
                        LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
                        // This query only returns rows with Deleted false, so this loads false in
                        // every case that gets here.
                        LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
                    }
                    else
                    {
                        // signal that no record was found
                        throw new RecordNotFoundException();
                    }
                }
            }
            // The builder is cleared and reused for the attachment query; this runs only after the
            // main row was found, since a missing row has already thrown.
            sql.Remove(0, sql.Length);
            sql.Append("SELECT kba.KBId, ");
            sql.Append("       kba.AttachmentId, ");
            sql.Append("       kba.Name, ");
            sql.Append("       kba.Description, ");
            sql.Append("       kba.Shared, ");
            sql.Append("       kba.FileName, ");
            sql.Append("       kba.Attachment, ");
            sql.Append("       kba.CreatedOn, ");
            sql.Append("       kba.CreatedBy, ");
            sql.Append("       kba.UpdatedOn, ");
            sql.Append("       kba.UpdatedBy, ");
            sql.Append("       kba.UpdatedBy, ");
            sql.Append("       kba.FileExtension, ");
            sql.Append("       res_cb.Name AS CreatedByName, res_cb.AlternateName as CreatedByAlternateName, ");
            sql.Append("       res_ub.Name AS UpdatedByName,res_ub.AlternateName as UpdatedByAlternateName ");
            sql.Append("FROM KBAttachment kba WITH (NOLOCK) ");
            sql.Append("LEFT OUTER JOIN Resources res_cb WITH (NOLOCK) ON kba.CreatedBy = res_cb.ResourceId ");
            sql.Append("LEFT OUTER JOIN Resources res_ub WITH (NOLOCK) ON kba.UpdatedBy = res_ub.ResourceId ");
            // An attachment is listed when it is shared or when the current user created it;
            // others' private attachments are left out of the list.
            sql.Append("WHERE (kba.Shared = 1 OR kba.CreatedBy = @CreatedBy) ");
            sql.Append("AND kba.KBId = @KBId");
            using (DbCommand command =
                CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // The user Guid comes from the CSLA global context; if the value is not a Guid
                // string, new Guid throws and the fetch fails after the main row was loaded.
                db.AddInParameter(command, "@CreatedBy", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(command, "@kBId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader =
                    new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // The open reader is handed to the list's factory, which must read all rows
                    // before the using block disposes the reader.
                    LoadProperty(AttachmentsProperty, SupportKnowledgeAttachmentEntityList.GetSupportKnowledgeAttachmentEntityList(reader));
                }
            }
        }

        /// <summary>
        /// Writes a new row; the creator and updater are both set to the current user before the
        /// parameters are read, so the object and the row agree.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            LoadProperty(CreatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("INSERT INTO [KnowledgeBase] ");
            sql.Append("           (KBId, ");
            sql.Append("            KBType, ");
            sql.Append("            Title, ");
            sql.Append("            Keywords, ");
            sql.Append("            IsPublic, ");
            sql.Append("            GuestAccess, ");
            sql.Append("            ProblemDescription, ");
            sql.Append("            Resolution, ");
            sql.Append("            RequestId, ");
            sql.Append("            Reference, ");
            sql.Append("            CreatedOn, ");
            sql.Append("            CreatedBy, ");
            sql.Append("            UpdatedOn, ");
            sql.Append("            UpdatedBy, ");
            sql.Append("            Deleted) ");
            sql.Append("VALUES     (@KBId,@KBType,@Title,@Keywords,@IsPublic,@GuestAccess,@ProblemDescription,@Resolution,@RequestId,@Reference,") ;
            // CreatedOn and UpdatedOn come from the server clock with Getdate() and not from the
            // object's properties.
            sql.Append("Getdate(),@CreatedBy,Getdate(),@UpdatedBy,@Deleted)");
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                using (DbCommand command =
                        CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                {
                    // The command is bound to a connection opened here, so the insert runs on that
                    // connection and not on one the database object would open itself.
                    command.Connection = conn;
                    db.AddInParameter(command, "@KBId", DbType.Guid, ReadProperty(KBIdProperty));
                    // AnsiString sends the type code as a non-Unicode string; a null KBType here
                    // throws before the insert runs.
                    db.AddInParameter(command, "@KBType", DbType.AnsiString, ReadProperty(KBTypeProperty).Id);
                    db.AddInParameter(command, "@Title", DbType.String, ReadProperty(TitleProperty));
                    db.AddInParameter(command, "@Keywords", DbType.String, ReadProperty(KeywordsProperty));
                    db.AddInParameter(command, "@IsPublic", DbType.Boolean, ReadProperty(IsPublicProperty));
                    db.AddInParameter(command, "@GuestAccess", DbType.Boolean, ReadProperty(GuestAccessProperty));
                    db.AddInParameter(command, "@ProblemDescription", DbType.String, ReadProperty(ProblemDescriptionProperty));
                    db.AddInParameter(command, "@Resolution", DbType.String, ReadProperty(ResolutionProperty));
                    // The Guid? Id passes null when no request is linked, and the provider sends
                    // it as a database null.
                    db.AddInParameter(command, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty).Id);
                    // An empty Reference is stored as NULL, so the column holds either text or
                    // nothing, never an empty string.
                    db.AddInParameter(command, "@Reference", DbType.String, ReadProperty(ReferenceProperty) == string.Empty ? null : ReadProperty(ReferenceProperty));
                    db.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                    db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                    db.AddInParameter(command, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
                    command.ExecuteNonQuery();
                }
                conn.Close();
            }
        }

        #region Update Support Knowledge

        /// <summary>
        /// Writes every editable column of the existing row matched by KBId, and stamps the current
        /// user as updater first.
        /// </summary>
        protected override void DataPortal_Update()
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE [KnowledgeBase] ");
            sql.Append("SET    KBId = @KBId, ");
            sql.Append("       KBType = @KBType, ");
            sql.Append("       Title = @Title, ");
            sql.Append("       Keywords = @Keywords, ");
            sql.Append("       IsPublic = @IsPublic, ");
            sql.Append("       GuestAccess = @GuestAccess, ");
            sql.Append("       ProblemDescription = @ProblemDescription, ");
            sql.Append("       Resolution = @Resolution, ");
            sql.Append("       RequestId = @RequestId, ");
            sql.Append("       Reference = @Reference, ");
            // The row's update time comes from Getdate(); the object's UpdatedOn keeps its earlier
            // value until the entry is fetched again.
            sql.Append("       UpdatedOn = Getdate(), ");
            sql.Append("       UpdatedBy = @UpdatedBy, ");
            sql.Append("       Deleted = @Deleted ");
            // KBId is both set and matched, so the key itself does not change; if no row has this
            // KBId, nothing is updated and no error is raised.
            sql.Append("WHERE  KBId = @KBId");
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                using (DbCommand command =
                        CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                {
                    command.Connection = conn;
                    db.AddInParameter(command, "@KBId", DbType.Guid, ReadProperty(KBIdProperty));
                    db.AddInParameter(command, "@KBType", DbType.AnsiString, ReadProperty(KBTypeProperty).Id);
                    db.AddInParameter(command, "@Title", DbType.String, ReadProperty(TitleProperty));
                    db.AddInParameter(command, "@Keywords", DbType.String, ReadProperty(KeywordsProperty));
                    db.AddInParameter(command, "@IsPublic", DbType.Boolean, ReadProperty(IsPublicProperty));
                    db.AddInParameter(command, "@GuestAccess", DbType.Boolean, ReadProperty(GuestAccessProperty));
                    db.AddInParameter(command, "@ProblemDescription", DbType.String, ReadProperty(ProblemDescriptionProperty));
                    db.AddInParameter(command, "@Resolution", DbType.String, ReadProperty(ResolutionProperty));
                    db.AddInParameter(command, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty).Id);
                    db.AddInParameter(command, "@Reference", DbType.String, ReadProperty(ReferenceProperty));
                    // UpdatedOn.DBValue turns an empty SmartDate into a database null; the SQL
                    // text sets the column with Getdate() instead of this parameter.
                    db.AddInParameter(command, "@UpdatedOn", DbType.DateTime, UpdatedOn.DBValue);
                    db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                    db.AddInParameter(command, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
                    command.ExecuteNonQuery();
                }
                conn.Close();
            }
        }

        #endregion   
        #region Delete Support Knowledge

        /// <summary>
        /// Called when an object marked for deletion is saved; it deletes by the object's current
        /// KBId through the criteria overload.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<SupportKnowledgeEntity, Guid>(ReadProperty(KBIdProperty)));
        }

        /// <summary>
        /// Removes the KnowledgeBase row outright; the Deleted flag is not used here, and an
        /// unknown KBId deletes nothing without error.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<SupportKnowledgeEntity, Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder();
            sql.Append("DELETE FROM [KnowledgeBase] ");
            sql.Append("WHERE       KBId = @KBId");
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                using (DbCommand command =
                        CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                {
                    command.Connection = conn;
                    db.AddInParameter(command, "@KBId", DbType.Guid, criteria.Value);
                    command.ExecuteNonQuery();
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Deletes attachment rows by their own AttachmentId values in one statement with one
        /// parameter per id; the entry's Guid in the criteria is not part of the WHERE clause.
        /// </summary>
        protected void DataPortal_Delete(CriteriaDeleteSupportKnowledgeAttachments criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sc = new StringBuilder(512);
            int index = 0;
            foreach (Guid id in criteria.Attachments)
            {
                // Three ids give "@AttachmentId0,@AttachmentId1,@AttachmentId2," before the
                // trailing comma is removed below.
                sc.AppendFormat("@AttachmentId{0},", index++);
            }
            //if there are no attachments exit - do not run the below statement
            if (sc.Length == 0) { return; }
            // Removes the last comma so the IN list is valid SQL.
            sc.Remove(sc.Length - 1, 1);

            StringBuilder sql = new StringBuilder();
            sql.Append("DELETE FROM [KBAttachment] ");
            sql.AppendFormat("WHERE       AttachmentId IN ({0})", sc.ToString());

            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                using (DbCommand command =
                        CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                {
                    command.Connection = conn;
                    // The counter restarts at 0 so the parameter names match the placeholders
                    // built in the first loop, in the same order; a mismatch would leave a
                    // placeholder without a value.
                    index = 0;
                    foreach (Guid id in criteria.Attachments)
                    {
                        db.AddInParameter(command, "@AttachmentId" + index++, DbType.Guid, id);
                    }

                    command.ExecuteNonQuery();
                }
                conn.Close();
            }
        }

        #endregion
        #endregion

        #region criteria definitions

        /// <summary>
        /// Serializable criteria carrying the entry Guid and the attachment ids; both are
        /// registered properties so CSLA serializes them when the data portal moves the criteria.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteSupportKnowledgeAttachments : CPCriteriaBase<CriteriaDeleteSupportKnowledgeAttachments>
        {
            #region fields

            public static readonly PropertyInfo<Guid> SupportKnowledgeIdProperty =
                RegisterProperty<Guid>(c => c.SupportKnowledgeId);

            /// <summary>
            /// A MobileList so the Guid list can be serialized by CSLA along with the criteria.
            /// </summary>
            public static readonly PropertyInfo<MobileList<Guid>> AttachmentsProperty =
                RegisterProperty<MobileList<Guid>>(c => c.Attachments);

            internal Guid SupportKnowledgeId
            {
                get { return this.ReadProperty<Guid>(SupportKnowledgeIdProperty); }
                set { this.LoadProperty<Guid>(SupportKnowledgeIdProperty, value); }
            }

            internal MobileList<Guid> Attachments
            {
                get { return this.ReadProperty(AttachmentsProperty); }
                set { this.LoadProperty<MobileList<Guid>>(AttachmentsProperty, value); }
            }
            #endregion

            #region ctors

            /// <summary>
            /// Parameterless constructor for CSLA to use when it rebuilds the criteria during
            /// serialization.
            /// </summary>
            internal CriteriaDeleteSupportKnowledgeAttachments() { }
            internal CriteriaDeleteSupportKnowledgeAttachments(Guid supportKnowledgeId, Guid[] attachments)
            {
                this.SupportKnowledgeId = supportKnowledgeId;
                // The array is copied into a MobileList, so later changes to the caller's array do
                // not reach the criteria.
                this.Attachments = new MobileList<Guid>(attachments);
            }
            #endregion
        }

        /// <summary>
        /// Serializable criteria whose type selects the create-from-request overload; it carries
        /// only the Request Guid.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateFromRequest : CPCriteriaBase<CriteriaCreateFromRequest>
        {
            #region Declares
            public static readonly PropertyInfo<Guid> RequestIdProperty =
                RegisterProperty<Guid>(c => c.RequestId);
            internal Guid RequestId
            {
                get { return this.ReadProperty(RequestIdProperty); }
                set { this.LoadProperty(RequestIdProperty, value); }
            }
            #endregion

            #region Factory Methods
            /// <summary>
            /// Parameterless constructor for CSLA to use when it rebuilds the criteria during
            /// serialization.
            /// </summary>
            internal CriteriaCreateFromRequest() { }
            internal CriteriaCreateFromRequest(Guid requestId)
            {
                this.RequestId = requestId;
            }
            #endregion
        }

        #endregion


        #region PropertyInfo Definitions

        /// <summary>
        /// Static property registrations that the getters, setters and data methods use as keys;
        /// some pass explicit names and others use lambdas, and both register the property under
        /// its name.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> KBIdProperty = RegisterProperty<System.Guid>(new PropertyInfo<System.Guid>("KBId", "KBId"));
        public static readonly PropertyInfo<IdentityField<String>> KBTypeProperty = RegisterProperty<IdentityField<String>>(p => p.KBType);
        public static readonly PropertyInfo<System.String> TitleProperty = RegisterProperty<System.String>(new PropertyInfo<System.String>("Title", "Title"));
        public static readonly PropertyInfo<System.String> KeywordsProperty = RegisterProperty<System.String>(new PropertyInfo<System.String>("Keywords", "Keywords"));
        public static readonly PropertyInfo<System.Boolean> IsPublicProperty = RegisterProperty<System.Boolean>(new PropertyInfo<System.Boolean>("IsPublic", "IsPublic"));
        public static readonly PropertyInfo<System.Boolean> GuestAccessProperty = RegisterProperty<System.Boolean>(new PropertyInfo<System.Boolean>("GuestAccess", "GuestAccess"));
        public static readonly PropertyInfo<System.String> ProblemDescriptionProperty = RegisterProperty<System.String>(new PropertyInfo<System.String>("ProblemDescription", "ProblemDescription"));
        public static readonly PropertyInfo<System.String> ResolutionProperty = RegisterProperty<System.String>(new PropertyInfo<System.String>("Resolution", "Resolution"));
        public static readonly PropertyInfo<System.Boolean> ApprovedProperty = RegisterProperty<System.Boolean>(new PropertyInfo<System.Boolean>("Approved", "Approved"));
        public static readonly PropertyInfo<SmartDate> ApprovedOnProperty = RegisterProperty<SmartDate>(new PropertyInfo<SmartDate>("ApprovedOn", "ApprovedOn"));
        public static readonly PropertyInfo<IdentityField<Guid?>> ApprovedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ApprovedBy);
        public static readonly PropertyInfo<IdentityField<Guid?>> RequestIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.RequestId);
        public static readonly PropertyInfo<System.String> ReferenceProperty = RegisterProperty<System.String>(new PropertyInfo<System.String>("Reference", "Reference"));
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(new PropertyInfo<SmartDate>("CreatedOn", "CreatedOn"));
        public static readonly PropertyInfo<IdentityField<Guid?>> CreatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(new PropertyInfo<SmartDate>("UpdatedOn", "UpdatedOn"));
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<System.Boolean> DeletedProperty = RegisterProperty<System.Boolean>(new PropertyInfo<System.Boolean>("Deleted", "Deleted"));
        /// <summary>
        /// Registered like the others, so the attachment list is stored and serialized as a child
        /// of this object.
        /// </summary>
        public static readonly PropertyInfo<SupportKnowledgeAttachmentEntityList> AttachmentsProperty = RegisterProperty<SupportKnowledgeAttachmentEntityList>(p => p.Attachments);

        #endregion
    }
}

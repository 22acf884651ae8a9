#region using
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
#endregion

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// This class contains information about the hide/show setting for the request templates and UDF sections
    /// </summary>
	[Serializable]
    public class RequestTemplateSettingUDFSectionEntity : CPBusinessBase<RequestTemplateSettingUDFSectionEntity>
    {
        #region property registrations
        /// <summary>
        /// Only a plain Guid is kept for the template, with no name, because the parent template
        /// supplies the context.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestTemplateIdProperty = RegisterProperty<Guid>(p => p.RequestTemplateId);
        public static readonly PropertyInfo<IdentityField<Guid>> UdfSectionProperty = RegisterProperty<IdentityField<Guid>>(p => p.UDFSection);
        public static readonly PropertyInfo<bool> HideSectionProperty = RegisterProperty<bool>(p => p.HideSection);
        #endregion

        #region properties
        /// <summary>
        /// Gets the id of the request template for that the setting is applied
        /// </summary>
        public Guid RequestTemplateId
        {
            get { return GetProperty<Guid>(RequestTemplateIdProperty); }
        }

        /// <summary>
        /// Gets the id of the UDF section for that the setting is applied
        /// </summary>
        public IdentityField<Guid> UDFSection
        {
            get { return GetProperty<IdentityField<Guid>>(UdfSectionProperty); }
        }

        /// <summary>
        /// Gets or sets the flag of the hide/show UDF section in the request template definition
        /// </summary>
        public bool HideSection
        {
            get { return GetProperty<bool>(HideSectionProperty); }
            set { SetProperty<bool>(HideSectionProperty, value); }
        }
        #endregion

        #region constructors
        /// <summary>
        /// Creates a new RequestTemplateSettingUDFSectionEntity child object.
        /// </summary>
        public RequestTemplateSettingUDFSectionEntity()
        {
            // The object is a child, so it is saved only through its parent list and never saved
            // on its own.
            MarkAsChild();
            // IEditableObject is turned off, so grid edits do not start or cancel an edit level on
            // this object.
            DisableIEditableObject = true;
        }
        #endregion

        #region create
        /// <summary>
        /// This method is called when a new RequestTemplateSettingUDFSectionEntity child object is being created.
        /// </summary>
        /// <param name="criteria">A <see cref="SingleCriteria{RequestTemplateSettingUDFSectionEntity,RequestTemplateSettingEntity}" /> criteria object containing the criteria required for retrieving the data for this new child object.</param>
        protected void Child_Create(SingleCriteria<RequestTemplateSettingUDFSectionEntity, RequestTemplateSettingEntity> criteria)
        {
            // A new section setting takes its template id from the parent passed in the criteria,
            // so it must be created through the parent list.
            LoadProperty(RequestTemplateIdProperty, criteria.Value.RequestTemplateId);

            BusinessRules.CheckRules();
        }
        #endregion

        #region fetch
        /// <summary>
        /// This internal method created to Fetch a new object with this child and related UDF sections
        /// </summary>
        /// <param name="reader">The <see cref="CPSafeDataReader"/> containing the information about the state of the object</param>
        /// <returns>An object representing the <see cref="RequestTemplateSettingUDFSectionEntity"/></returns>
        internal static RequestTemplateSettingUDFSectionEntity GetRequestTemplateUDFSection(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<RequestTemplateSettingUDFSectionEntity>(reader);
        }

        /// <summary>
        /// This method loads a new RequestTemplateSettingUDFSectionEntity child object.
        /// </summary>
        /// <param name="reader">The <see cref="CPSafeDataReader"/> containing the information about the state of the object</param>
        /// <remarks>This method fetches a UDF sections setting for the request template</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            LoadProperty(RequestTemplateIdProperty, reader.GetGuid("RequestTemplateId"));
            // The section identity pairs SectionId with SectionName from the same row.
            LoadProperty(UdfSectionProperty, reader.GetIdentityField("SectionId", "SectionName"));
            LoadProperty(HideSectionProperty, reader.GetBoolean("HideSection"));
            BusinessRules.CheckRules();
        }
        #endregion

        #region insert
        /// <summary>
        /// This method add new object to the database when saving all data in a new RequestTemplateSettingUDFSectionEntity child object.
        /// </summary>
        /// <param name="connection">The <see cref="SqlConnection"/> object to use to talk to the database with</param>
        protected void Child_Insert(SqlConnection connection)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder();
            commandText.Append("INSERT INTO RequestTemplateUDFSections ");
            commandText.Append("           (SectionId, ");
            commandText.Append("            RequestTemplateId, ");
            commandText.Append("            HideSection) ");
            commandText.Append("VALUES     (@SectionId, @RequestTemplateId, @HideSection)");

            using (SqlCommand command = (SqlCommand)CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                command.Connection = connection;
                // Only the Id of the section identity is written; the name in the identity is only
                // used for display.
                database.AddInParameter(command, "@SectionId", DbType.Guid, ReadProperty(UdfSectionProperty).Id);
                database.AddInParameter(command, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
                database.AddInParameter(command, "@HideSection", DbType.Boolean, ReadProperty(HideSectionProperty));
                command.ExecuteNonQuery();
            }
        }
        #endregion

        #region update
        /// <summary>
        /// This method update the physical entity in the RequestTemplateSettingUDFSectionEntity child object.
        /// </summary>
        /// <param name="connection">The <see cref="SqlConnection"/> object to use to talk to the database with</param>
        protected void Child_Update(SqlConnection connection)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder();

            // The update path changes the hide flag of the row already stored for this section
            // and template pair.
            commandText.Append("UPDATE RequestTemplateUDFSections ");
            commandText.Append("SET    HideSection = @HideSection ");
            commandText.Append("WHERE  SectionId = @SectionId ");
            commandText.Append("       AND RequestTemplateId = @RequestTemplateId ");

            using (SqlCommand command = (SqlCommand)CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                command.Connection = connection;
                database.AddInParameter(command, "@SectionId", DbType.Guid, ReadProperty(UdfSectionProperty).Id);
                database.AddInParameter(command, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
                database.AddInParameter(command, "@HideSection", DbType.Boolean, ReadProperty(HideSectionProperty));
                command.ExecuteNonQuery();
            }
        }
        #endregion

        #region delete
        /// <summary>
        /// This method is called when the deleting a new RequestTemplateSettingUDFSectionEntity child object.
        /// </summary>
        protected void Child_DeleteSelf()
        {
            // Unlike insert and update, delete opens its own database and runs without the
            // connection given to the other child methods.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder();

            commandText.Append("DELETE FROM [RequestTemplateUDFSections] ");
            // The row is found by its section and template pair, so all rows with that pair are
            // removed together.
            commandText.Append("WHERE  SectionId = @SectionId ");
            commandText.Append("       AND RequestTemplateId = @RequestTemplateId ");

            using (SqlCommand command = (SqlCommand)CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                database.AddInParameter(command, "@SectionId", DbType.Guid, ReadProperty(UdfSectionProperty).Id);
                database.AddInParameter(command, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
                database.ExecuteNonQuery(command);
            }
        }
        #endregion
    }
}

#region using
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Security;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
#endregion

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// This class contains the templates that are defined for the current resource/user
    /// </summary>
    [Serializable]
    public class UserRequestTemplates : CPBusinessBase<UserRequestTemplates>
    {
        #region property registrations
        public static readonly PropertyInfo<Guid> TemplatesUserIdProperty = RegisterProperty<Guid>(p => p.TemplatesUserId);
        public static readonly PropertyInfo<string> PriorityXmlProperty = RegisterProperty<string>(p => p.PriorityXML);
        public static readonly PropertyInfo<RequestTemplateSettingInfoList> RequestTemplatesProperty = RegisterProperty<RequestTemplateSettingInfoList>(p => p.RequestTemplates);
        #endregion

        #region properties
        /// <summary>
        /// Gets the id of the users that request templates are applied for
        /// </summary>
        public Guid TemplatesUserId
        {
            get { return GetProperty<Guid>(TemplatesUserIdProperty); }
        }

        /// <summary>
        /// Gets the ordered priority of the templates saved as a xml string
        /// </summary>
        public string PriorityXML
        {
            get { return GetProperty<string>(PriorityXmlProperty); }
            set { SetProperty<string>(PriorityXmlProperty, value); }
        }

        /// <summary>
        /// Gets a list of the request templates that are applied for the current resource/user
        /// </summary>
        public RequestTemplateSettingInfoList RequestTemplates
        {
            get { return GetProperty<RequestTemplateSettingInfoList>(RequestTemplatesProperty); }
        }
        #endregion

        #region factory methods
        /// <summary>
        /// Factory method. Loads a <see cref="UserRequestTemplates"/> object, based on given parameters.
        /// </summary>
        /// <param name="loadAdminTemplates">Load only administrator templates</param>
        /// <param name="loadFor">Load templates for specific object CREATE/EDIT/PROJECTACCOUNT</param>
        /// <returns>A reference to the fetched <see cref="UserRequestTemplates"/> information.</returns>
        public static UserRequestTemplates GetUserRequestTemplates(bool loadAdminTemplates, string loadFor)
        {
            return DataPortal.Fetch<UserRequestTemplates>(new CriteriaGetUserRequestTemplates(loadAdminTemplates, loadFor));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="UserRequestTemplates"/> object, based on given parameters.
        /// </summary>
        /// <param name="loadAdminTemplates">Load only administrator templates</param>
        /// <param name="loadFor">Load templates for specific object CREATE/EDIT/PROJECTACCOUNT</param>
        /// <param name="targetUserId">Specified Target User Id </param>
        /// <returns>A reference to the fetched <see cref="UserRequestTemplates"/> information.</returns>
        public static UserRequestTemplates GetUserRequestTemplates(bool loadAdminTemplates, string loadFor, Guid targetUserId)
        {
            return DataPortal.Fetch<UserRequestTemplates>(new CriteriaGetUserRequestTemplates(loadAdminTemplates, loadFor, targetUserId));
        }
        #endregion

        #region data access
       
        /// <summary>
        /// Loads the request templates of the target user, or of the logged in user when no target user is given
        /// </summary>
        /// <param name="criteria">The fetch criteria containing the administrator flag, the load target and the target user</param>
        protected void DataPortal_Fetch(CriteriaGetUserRequestTemplates criteria)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            DbCommand command;
            // An empty target user means the logged-in user is used, so GlobalContext must hold a
            // LoggedInUser value that parses as a Guid.
            Guid targetUser = criteria.TargetUserId != Guid.Empty ? criteria.TargetUserId : new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());

            // Any LoadFor containing CLIENTPORTAL calls the client-portal procedure, which gets no
            // admin flag. The check is case-sensitive, and a null LoadFor throws.
            if (criteria.LoadFor.IndexOf("CLIENTPORTAL") > -1)
            {
                command = CPUtilities.GetStoredProcCommand(database, "daClientPortalUserRequestTemplates_Get");
            }
            else
            {
                command = CPUtilities.GetStoredProcCommand(database, "daUserRequestTemplates_Get");
                database.AddInParameter(command, "@IsAdminUser", DbType.Boolean, criteria.LoadAdminTemplates);
            }
            database.AddInParameter(command, "@LoggedInUserId", DbType.Guid, targetUser);
            database.AddInParameter(command, "@LoadFor", DbType.String, criteria.LoadFor);

            using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(command)))
            {
                // The user id is stored as the one that was actually resolved, so it holds the
                // fallback user when no target user was given.
                LoadProperty(TemplatesUserIdProperty, targetUser);
                LoadProperty(RequestTemplatesProperty, RequestTemplateSettingInfoList.GetRequestTemplateList(dataReader));
            }
        }

        /// <summary>
        /// Commits all data in a <see cref="UserRequestTemplates"/> object to the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Only XML longer than 10 characters is saved, so short or empty values are skipped
            // without any notice. A null value throws here.
            if (ReadProperty(PriorityXmlProperty).Length > 10)
            {
                SqlDatabase database = CPUtilities.CreateDatabase();
                using (SqlConnection connection = (SqlConnection)database.CreateConnection())
                {
                    connection.Open();
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "daRequestTemplatePriority_Update"))
                    {
                        command.Connection = connection;
                        database.AddInParameter(command, "@PriorityXML", DbType.String, ReadProperty(PriorityXmlProperty));
                        // The priority is always saved for the logged-in user, never for
                        // TemplatesUserId, even when the object was loaded for another user.
                        database.AddInParameter(command, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        command.ExecuteNonQuery();
                    }
                    connection.Close();
                }
            }
        }
        #endregion

        #region Criteria
        /// <summary>
        /// This criteria object carries the admin flag, LoadFor and an optional target user; a
        /// target user of Guid.Empty means none was given.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetUserRequestTemplates : CPCriteriaBase<CriteriaGetUserRequestTemplates>
        {
            public static readonly PropertyInfo<bool> LoadAdminTemplatesProperty = RegisterProperty<bool>(c => c.LoadAdminTemplates);
            /// <summary>
            /// Gets or sets LoadAdminTemplates.
            /// </summary>
            internal bool LoadAdminTemplates
            {
                get { return ReadProperty(LoadAdminTemplatesProperty); }
                set { LoadProperty(LoadAdminTemplatesProperty, value); }
            }

            public static readonly PropertyInfo<string> LoadForProperty = RegisterProperty<string>(c => c.LoadFor);
            /// <summary>
            /// Gets or sets LoadFor.
            /// </summary>
            internal string LoadFor
            {
                get { return ReadProperty(LoadForProperty); }
                set { LoadProperty(LoadForProperty, value); }
            }

            public static readonly PropertyInfo<Guid> TargetUserIdProperty = RegisterProperty<Guid>(c => c.TargetUserId);
            /// <summary>
            /// Gets or sets Target User Id
            /// </summary>
            internal Guid TargetUserId
            {
                get { return ReadProperty(TargetUserIdProperty); }
                set { LoadProperty(TargetUserIdProperty, value); }
            }

            internal CriteriaGetUserRequestTemplates()
            { }

            internal CriteriaGetUserRequestTemplates(bool loadAdminTemplates, string loadFor)
            {
                LoadAdminTemplates = loadAdminTemplates;
                LoadFor = loadFor;
            }
            internal CriteriaGetUserRequestTemplates(bool loadAdminTemplates, string loadFor, Guid targetUserId)
            {
                LoadAdminTemplates = loadAdminTemplates;
                LoadFor = loadFor;
                TargetUserId = targetUserId;
            }
        }
        #endregion
    }
}

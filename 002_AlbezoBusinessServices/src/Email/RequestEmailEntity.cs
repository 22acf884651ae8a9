/*
 * Gathers the details of an email notification about a request and passes them to the
 * EmailRequestNotification stored procedure when saved. It holds request and resource ids, a
 * request status, recipients, sender, subject, comment text with a public flag, and a string of
 * attachment ids. NewRequestEmail creates an instance through the data portal, which initializes
 * identity fields and checks rules. Saving a new instance runs DataPortal_Insert, which calls the
 * procedure on its own connection without a transaction. What gets stored or sent is therefore
 * decided by the procedure, not by this class.
 */
using System;
using System.Security;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data;
using System.Data.Common;
using Csla.Serialization;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Core;
using System.ComponentModel;
using Albezo.CommonServices.MetaDataV2;
using System.Net.Mail;
using MoreLinq;
using Albezo.CommonServices.BO.Globalization;
using Newtonsoft.Json.Linq;
using System.Net.Mime;

namespace Albezo.BusinessServices.Email
{
    #region " Code to Complete-Besides the obvious "

	#region  " Code required due to requirements"

	#region " Code attribuated to issues"
    #endregion " Code attribuated to issues "

    #endregion " Code required due to requirements"

    #endregion " Code to Complete-Besides the obvious "

    /// <summary>
    /// Business entity for RequestEmail.
    /// </summary>
    /// 
    [Serializable]
    public class RequestEmailEntity: CPBusinessBase<RequestEmailEntity>
    {

		public static readonly PropertyInfo<string> EmailAttachmentIDsProperty  = RegisterProperty<string> ( p=> p.EmailAttachmentIDs);
        public string EmailAttachmentIDs
        {
            get { return GetProperty(EmailAttachmentIDsProperty);}
            set { SetProperty(EmailAttachmentIDsProperty, value);}
        }

		/// <summary>
		/// Registered by string name rather than by a lambda, so renaming the property also means
		/// changing this string.
		/// </summary>
		public static readonly PropertyInfo<Guid> RequestIdProperty  = RegisterProperty<Guid> ( new PropertyInfo<Guid>("RequestId"));
        public Guid RequestId
        {
            get { return GetProperty(RequestIdProperty);}
            set { SetProperty(RequestIdProperty, value);}
        }

		public static readonly PropertyInfo<Guid> ResourceIdProperty  = RegisterProperty<Guid> ( new PropertyInfo<Guid>("ResourceId"));
        public Guid ResourceId
        {
            get { return GetProperty(ResourceIdProperty);}
            set { SetProperty(ResourceIdProperty, value);}
        }

		public static readonly PropertyInfo<IdentityField<string>> RequestStatusProperty  = RegisterProperty<IdentityField<string>> ( new PropertyInfo<IdentityField<string>>("RequestStatus"));
        public IdentityField<string> RequestStatus
        {
            get { return GetProperty(RequestStatusProperty);}
            set { SetProperty(RequestStatusProperty, value);}
        }

		public static readonly PropertyInfo<string> EmailToProperty  = RegisterProperty<string> ( new PropertyInfo<string>("EmailTo"));
        public string EmailTo
        {
            get { return GetProperty(EmailToProperty);}
            set { SetProperty(EmailToProperty, value);}
        }

		public static readonly PropertyInfo<string> EmailCcProperty  = RegisterProperty<string> ( new PropertyInfo<string>("EmailCc"));
        public string EmailCc
        {
            get { return GetProperty(EmailCcProperty);}
            set { SetProperty(EmailCcProperty, value);}
        }

		public static readonly PropertyInfo<string> EmailBccProperty  = RegisterProperty<string> ( new PropertyInfo<string>("EmailBcc"));
        public string EmailBcc
        {
            get { return GetProperty(EmailBccProperty);}
            set { SetProperty(EmailBccProperty, value);}
        }

		public static readonly PropertyInfo<string> EmailFromProperty  = RegisterProperty<string> ( new PropertyInfo<string>("EmailFrom"));
        public string EmailFrom
        {
            get { return GetProperty(EmailFromProperty);}
            set { SetProperty(EmailFromProperty, value);}
        }

		public static readonly PropertyInfo<string> EmailSubjectProperty  = RegisterProperty<string> ( new PropertyInfo<string>("EmailSubject"));
        public string EmailSubject
        {
            get { return GetProperty(EmailSubjectProperty);}
            set { SetProperty(EmailSubjectProperty, value);}
        }

		public static readonly PropertyInfo<string> EmailCommentProperty  = RegisterProperty<string> ( new PropertyInfo<string>("EmailComment"));
        public string EmailComment
        {
            get { return GetProperty(EmailCommentProperty);}
            set { SetProperty(EmailCommentProperty, value);}
        }

		public static readonly PropertyInfo<bool> EmailCommentPublicProperty  = RegisterProperty<bool> ( new PropertyInfo<bool>("EmailCommentPublic"));
        public bool EmailCommentPublic
        {
            get { return GetProperty(EmailCommentPublicProperty);}
            set { SetProperty(EmailCommentPublicProperty, value);}
        }

		
        #region " Original Values Property "

        /// <summary>
        /// Holds all the original values for this entity
        /// </summary>
        public MobileDictionary<string, Albezo.CommonServices.Shared.IDataField> OriginalValues = new MobileDictionary<string, Albezo.CommonServices.Shared.IDataField>();

        #endregion

        #region " Code not to Change "

		///<summary>
		/// Constructor that disables IEditableObject support.
		///</summary>
        public RequestEmailEntity()
		{
			// Turns off the IEditableObject edit handling that data binding would otherwise
			// trigger.
			DisableIEditableObject = true;
		}
		
		/// <summary>
		/// Creates a new instance of the <see cref="RequestEmailEntity">RequestEmail</see> object.
		/// </summary>
		/// <returns>A reference to the created <see cref="RequestEmailEntity">RequestEmail</see> object.</returns>
        public static RequestEmailEntity NewRequestEmail()
        {
            // Runs DataPortal_Create through the data portal; that method has no RunLocal
            // attribute, so the configured portal location applies.
            return DataPortal.Create < RequestEmailEntity>();
        }
        
        /// <summary>
        /// Places all Properties in an initialized state so no null reference issues.
        /// </summary>
		protected void InitializeReferenceTypeProperties()
		{
			
			// Sets up the identity fields, including RequestStatus, which DataPortal_Insert later
			// reads through its Id.
			InitializeIdentityFields();
        }
        
		protected override void DataPortal_Create()
		{
			InitializeReferenceTypeProperties();
			// Checks rules after initialization so the broken-rule state matches the starting
			// values.
			BusinessRules.CheckRules();
		}
        
        protected override void DataPortal_Insert()
        {
        	SqlDatabase database = CPUtilities.CreateDatabase();
                 
            // Opens its own connection and sets no transaction, so the procedure's work is
            // governed only by the procedure itself.
            using (var cn = (System.Data.SqlClient.SqlConnection)database.CreateConnection()) 
            {
                cn.Open();
                using (var cm = CPUtilities.GetStoredProcCommand(database, "EmailRequestNotification"))
                {
					cm.Connection = cn;
					 
					database.AddInParameter(cm, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
					database.AddInParameter(cm, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
					// The status Id, not its display value, is what the procedure receives.
					database.AddInParameter(cm, "@PreRequestStatus", DbType.String, ReadProperty(RequestStatusProperty).Id); 
					database.AddInParameter(cm, "@ToEmail", DbType.String, ReadProperty(EmailToProperty));
					database.AddInParameter(cm, "@CcEmail", DbType.String, ReadProperty(EmailCcProperty));
					// The procedure's parameter names differ from the property names here:
					// EmailBcc becomes @BccEmail, EmailSubject becomes @Subject and EmailComment
					// becomes @Comments.
					database.AddInParameter(cm, "@BccEmail", DbType.String, ReadProperty(EmailBccProperty));
					database.AddInParameter(cm, "@FromEmail", DbType.String, ReadProperty(EmailFromProperty));
					// Always false, whatever the entity holds.
					database.AddInParameter(cm, "@BCCToMe", DbType.Boolean, false);
					database.AddInParameter(cm, "@Subject", DbType.String, ReadProperty(EmailSubjectProperty));
					database.AddInParameter(cm, "@Comments", DbType.String, ReadProperty(EmailCommentProperty));
					database.AddInParameter(cm, "@Attachments", DbType.String, ReadProperty(EmailAttachmentIDsProperty));
					database.AddInParameter(cm, "@CommentPublic", DbType.Boolean, ReadProperty(EmailCommentPublicProperty));
					// Any SQL error propagates to the caller; the using blocks still dispose the
					// command and connection.
					cm.ExecuteNonQuery();
				}
				// Reached only on success; on an exception the using block still disposes the
				// connection.
				cn.Close();
			}
		}

        #endregion " Code not to Change "
    }
}

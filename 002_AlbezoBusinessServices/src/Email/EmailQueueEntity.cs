/*
 * Represents one queued outgoing email as a row of dbo.EmailQueue, holding an EMailId, the To, Cc,
 * Bcc and From addresses, and subject and body parameter strings. A new item gets a fresh
 * EmailQueueId locally and is validated by rules built from page content and metadata that
 * BusinessRulesLoaderCommand returns. It is saved in one of two ways. As a root, DataPortal_Insert
 * opens its own connection and transaction. As a child, Child_Insert runs inside the transaction
 * its parent passes in. Both paths send the same column list and then update child objects in that
 * same transaction, so the row and its children succeed or fail together.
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
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Linq;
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
    /// Business entity for EmailQueueEntity.
    /// </summary>
    /// 
    [Serializable]
    public class EmailQueueEntity: CPBusinessBase<EmailQueueEntity>
    {

		/// <summary>
		/// Read-only to callers; it is assigned once in DataPortal_Create with Guid.NewGuid and
		/// then sent as the row key by both insert paths.
		/// </summary>
		public static readonly PropertyInfo<Guid> m_emailQueueIdProperty  = RegisterProperty<Guid> ( p=> p.EmailQueueId);
        public Guid EmailQueueId
        {
            get { return GetProperty(m_emailQueueIdProperty);}
        }

        public static readonly PropertyInfo<Guid> m_eMailIdProperty  = RegisterProperty<Guid> ( p=> p.EMailId);
        public Guid EMailId
        {
            get { return GetProperty(m_eMailIdProperty);}
            set { SetProperty(m_eMailIdProperty, value);}
        }

        public static readonly PropertyInfo<string> m_toEmailProperty  = RegisterProperty<string> ( p=> p.ToEmail);
        public string ToEmail
        {
            get { return GetProperty(m_toEmailProperty);}
            set { SetProperty(m_toEmailProperty, value);}
        }

        public static readonly PropertyInfo<string> m_ccEmailProperty  = RegisterProperty<string> ( p=> p.CcEmail);
        public string CcEmail
        {
            get { return GetProperty(m_ccEmailProperty);}
            set { SetProperty(m_ccEmailProperty, value);}
        }

        public static readonly PropertyInfo<string> m_bcEmailProperty  = RegisterProperty<string> ( p=> p.BcEmail);
        public string BcEmail
        {
            get { return GetProperty(m_bcEmailProperty);}
            set { SetProperty(m_bcEmailProperty, value);}
        }

        /// <summary>
        /// Stored as one string; nothing here parses or checks its format.
        /// </summary>
        public static readonly PropertyInfo<string> m_subjectParametersProperty  = RegisterProperty<string> ( p=> p.SubjectParameters);
        public string SubjectParameters
        {
            get { return GetProperty(m_subjectParametersProperty);}
            set { SetProperty(m_subjectParametersProperty, value);}
        }

        public static readonly PropertyInfo<string> m_bodyParametersProperty  = RegisterProperty<string> ( p=> p.BodyParameters);
        public string BodyParameters
        {
            get { return GetProperty(m_bodyParametersProperty);}
            set { SetProperty(m_bodyParametersProperty, value);}
        }

        public static readonly PropertyInfo<string> m_fromEmailProperty  = RegisterProperty<string> ( p=> p.FromEmail);
        public string FromEmail
        {
            get { return GetProperty(m_fromEmailProperty);}
            set { SetProperty(m_fromEmailProperty, value);}
        }


        
        /// <summary>
        /// Base rules are added first, then the loader command is run with two page-content ids and
        /// an empty metadata entity name, and its PageContent and MetaData results supply the rules
        /// added in AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
			//Add Meta data and field manager
			MobileList<string> pageContentList = new MobileList<string>();
			pageContentList.Add("99999"); 
			pageContentList.Add("99998"); 
			// The command runs synchronously while rules are being registered, so the loading cost
			// falls on rule setup.
			BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(pageContentList, "");
			AddRules(command.PageContent, command.MetaData);
        }

        /// <summary>
        /// Each source is optional: a null metadata list adds no metadata rules, and null page
        /// content adds neither the ToEmail nor the FromEmail rule.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
			if(metaData!= null)
			{
				// Metadata rules are attached to this object's own BusinessRules and FieldManager.
				metaData.AddMetaDataRules(BusinessRules, FieldManager);
			}		
			if(pc != null)
			{
				// Makes ToEmail mandatory, passing the page-content value stored under "X-ToEmail"
				// to the rule.
				var toEmailRequired = new StringRequiredRule(m_toEmailProperty, pc.GetPageContentValue("X-ToEmail"));
				BusinessRules.AddRule(toEmailRequired);
				// Caps FromEmail at 255 characters: a 255-character address passes and a
				// 256-character one breaks the rule. The rule is given the page-content value
				// stored under "X-FromEmail".
				var x_FromEmailMaxLength = new StringMaxLengthRule(m_fromEmailProperty, pc.GetPageContentValue("X-FromEmail"), 255);
				BusinessRules.AddRule(x_FromEmailMaxLength);
			}
        }

        #region " Code not to Change "

		///<summary>
		/// Constructor that disables IEditableObject support.
		///</summary>
        public EmailQueueEntity()
		{
			// Turns off IEditableObject edit-level handling that data binding would otherwise
			// drive.
			DisableIEditableObject = true;
		}
		
		/// <summary>
		/// Creates a new instance of the <see cref="EmailQueueEntity">EmailQueue</see> object.
		/// </summary>
		/// <returns>A reference to the created <see cref="EmailQueueEntity">EmailQueue</see> object.</returns>
        public static EmailQueueEntity NewEmailQueueItem()
        {
            // The data portal runs DataPortal_Create, which is marked RunLocal, so a new item is
            // built without a server round trip.
            return DataPortal.Create < EmailQueueEntity>();
        }
        
        /// <summary>
        /// Places all Properties in an initialized state so no null reference issues.
        /// </summary>
		protected void InitializeReferenceTypeProperties()
		{
			InitializeIdentityFields();
        }
        
        /// <summary>
        /// Enumeration of all the lists on this object
        /// </summary>
		protected void InitializeLists()
        {
                    
        }

		/// <summary>
		/// RunLocal keeps creation on the calling machine, because nothing here needs the database.
		/// </summary>
		[RunLocal]
		protected override void DataPortal_Create()
		{
			InitializeReferenceTypeProperties();
        	InitializeLists();
			// The key is generated before any insert, so the id is known to callers and children
			// before saving.
			LoadProperty(m_emailQueueIdProperty , Guid.NewGuid());
			// Checking rules right away makes IsValid reflect the empty starting values; for
			// example, an unset ToEmail breaks the required rule whenever page content was loaded.
			BusinessRules.CheckRules();
		}

        protected override void DataPortal_Insert()
        {  
            // Used for both the connection and the command parameters of this root insert.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlOperation = new StringBuilder();
            sqlOperation.Append("INSERT INTO   dbo.EmailQueue ("); 
			sqlOperation.Append("             EmailQueueId ");
			sqlOperation.Append("            ,EMailId ");
			sqlOperation.Append("            ,ToEmail ");
			sqlOperation.Append("            ,CcEmail ");
			sqlOperation.Append("            ,BcEmail ");
			sqlOperation.Append("            ,SubjectParameters ");
			sqlOperation.Append("            ,BodyParameters ");
			sqlOperation.Append("            ,FromEmail ");
            sqlOperation.Append(") VALUES (");
			sqlOperation.Append("             @EmailQueueId ");
			sqlOperation.Append("            ,@EMailId ");
			sqlOperation.Append("            ,@ToEmail ");
			sqlOperation.Append("            ,@CcEmail ");
			sqlOperation.Append("            ,@BcEmail ");
			sqlOperation.Append("            ,@SubjectParameters ");
			sqlOperation.Append("            ,@BodyParameters ");
			sqlOperation.Append("            ,@FromEmail ");
            sqlOperation.Append(")");



            // SqlDatabase creates SQL Server connections, so the cast to SqlConnection holds; the
            // using block disposes the connection on every path.
            using (var cn = (System.Data.SqlClient.SqlConnection)database.CreateConnection())
            {
                cn.Open();
                // One local transaction covers the queue row and all child updates below.
                DbTransaction tx = cn.BeginTransaction();
                try
                {
                    using (var cm = CPUtilities.GetSqlStringCommand(database, sqlOperation.ToString()))
                    {
                        cm.Connection = cn;
                        cm.Transaction = tx;
						database.AddInParameter(cm, "@EmailQueueId", DbType.Guid, ReadProperty(m_emailQueueIdProperty));
						database.AddInParameter(cm, "@EMailId", DbType.Guid, ReadProperty(m_eMailIdProperty));
						database.AddInParameter(cm, "@ToEmail", DbType.String, ReadProperty(m_toEmailProperty));
						database.AddInParameter(cm, "@CcEmail", DbType.String, ReadProperty(m_ccEmailProperty));
						database.AddInParameter(cm, "@BcEmail", DbType.String, ReadProperty(m_bcEmailProperty));
						database.AddInParameter(cm, "@SubjectParameters", DbType.String, ReadProperty(m_subjectParametersProperty));
						database.AddInParameter(cm, "@BodyParameters", DbType.String, ReadProperty(m_bodyParametersProperty));
						// FromEmail is bound as AnsiString, a non-Unicode type, while the other
						// address fields use String.
						database.AddInParameter(cm, "@FromEmail", DbType.AnsiString, ReadProperty(m_fromEmailProperty));
                        cm.ExecuteNonQuery();
                    }
                    // update child objects
                    FieldManager.UpdateChildren(tx);
                    // Commits only after both the row insert and the child updates have succeeded.
                    tx.Commit();
                }
                catch (Exception)
                { 
                    // Any failure rolls back the row and any child changes, then rethrows the
                    // original exception with its stack intact.
                    tx.Rollback(); 
                    throw;
                }
                // Reached only on success; on the exception path the using block still disposes
                // the connection.
                cn.Close();
            }        
        }

        /// <summary>
        /// Used to support transactional acid testing.
        /// </summary>
		/// <param name="tx">A <see cref="DbTransaction">Db Transaction</see> that allows this child object to be saved in the context of its parents transaction.</param>
        protected void Child_Insert(DbTransaction tx)
        {
            // The same insert as DataPortal_Insert, but it opens no connection and never commits
            // or rolls back; the parent's transaction decides the outcome.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlOperation = new StringBuilder();
            sqlOperation.Append("INSERT INTO   dbo.EmailQueue ("); 
			sqlOperation.Append("             EmailQueueId ");
			sqlOperation.Append("            ,EMailId ");
			sqlOperation.Append("            ,ToEmail ");
			sqlOperation.Append("            ,CcEmail ");
			sqlOperation.Append("            ,BcEmail ");
			sqlOperation.Append("            ,SubjectParameters ");
			sqlOperation.Append("            ,BodyParameters ");
			sqlOperation.Append("            ,FromEmail ");
            sqlOperation.Append(") VALUES (");
			sqlOperation.Append("             @EmailQueueId ");
			sqlOperation.Append("            ,@EMailId ");
			sqlOperation.Append("            ,@ToEmail ");
			sqlOperation.Append("            ,@CcEmail ");
			sqlOperation.Append("            ,@BcEmail ");
			sqlOperation.Append("            ,@SubjectParameters ");
			sqlOperation.Append("            ,@BodyParameters ");
			sqlOperation.Append("            ,@FromEmail ");
            sqlOperation.Append(")");



            using (var cm = CPUtilities.GetSqlStringCommand(database, sqlOperation.ToString()))
            {
                // Runs on the parent's connection and transaction, which ADO.NET requires for a
                // command on a connection with a pending local transaction.
                cm.Connection = tx.Connection;
                cm.Transaction = tx; 
				database.AddInParameter(cm, "@EmailQueueId", DbType.Guid, ReadProperty(m_emailQueueIdProperty));
				database.AddInParameter(cm, "@EMailId", DbType.Guid, ReadProperty(m_eMailIdProperty));
				database.AddInParameter(cm, "@ToEmail", DbType.String, ReadProperty(m_toEmailProperty));
				database.AddInParameter(cm, "@CcEmail", DbType.String, ReadProperty(m_ccEmailProperty));
				database.AddInParameter(cm, "@BcEmail", DbType.String, ReadProperty(m_bcEmailProperty));
				database.AddInParameter(cm, "@SubjectParameters", DbType.String, ReadProperty(m_subjectParametersProperty));
				database.AddInParameter(cm, "@BodyParameters", DbType.String, ReadProperty(m_bodyParametersProperty));
				database.AddInParameter(cm, "@FromEmail", DbType.AnsiString, ReadProperty(m_fromEmailProperty));
                // Errors are not caught here and propagate to the parent, which owns the
                // transaction; child objects are then updated in that same transaction.
                cm.ExecuteNonQuery();
            }
                   
            // update child objects
            FieldManager.UpdateChildren(tx);
        }
        #endregion " Code not to Change "
    }

}

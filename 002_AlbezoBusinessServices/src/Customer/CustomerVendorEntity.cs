/*
 * Holds one customer's settings for the CustomerVendor table as a child business object: job
 * board, e-mail and HR-XML flags, a Guid in Email, two strings whose length is limited, comments
 * and an optional requisition id. A parent list creates an instance through Child_Create with the
 * owning CustomerEntity, or builds one from the current row of a shared reader through
 * Child_Fetch. Both paths load values without running rules and then check every rule once.
 * AddBusinessRules takes its rules from loaded metadata and page content. Insert, update and
 * delete each run one SQL statement on the caller's transaction, matched by CustomerId.
 */
using System;
using System.Data.Common;
using System.Linq.Expressions;
using System.Text;

using Csla;
using Csla.Core;
using Csla.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;

using Albezo.BusinessServices;


namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// The data portal must be able to serialize the object so it can move between client and
    /// server.
    /// </summary>
    [Serializable]
    public class CustomerVendorEntity : CPBusinessBase<CustomerVendorEntity>
    {
        #region "Properties"

        #region "Identity Properties"

        /// <summary>
        /// Read-only to callers; only LoadProperty in Child_Create and Child_Fetch sets it, and
        /// update and delete use it as their only match column.
        /// </summary>
        public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
        public Guid CustomerId => GetProperty(CustomerIdProperty);

        #endregion

        #region "Simple Properties"

        public static readonly PropertyInfo<Boolean> JobBoardProperty = RegisterProperty<Boolean>(p => p.JobBoard);
        public Boolean JobBoard
        {
            get { return GetProperty(JobBoardProperty); }
            set { SetProperty(JobBoardProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> UseEmailProperty = RegisterProperty<Boolean>(p => p.UseEmail);
        public Boolean UseEmail
        {
            get { return GetProperty(UseEmailProperty); }
            set { SetProperty(UseEmailProperty, value); }
        }

        /// <summary>
        /// A Guid rather than text; insert and update write it to the eMail column as DbType.Guid.
        /// </summary>
        public static readonly PropertyInfo<Guid> EmailProperty = RegisterProperty<Guid>(p => p.Email);
        public Guid Email
        {
            get { return GetProperty(EmailProperty); }
            set { SetProperty(EmailProperty, value); }
        }

        public static readonly PropertyInfo<Boolean> UseHrxmlProperty = RegisterProperty<Boolean>(p => p.UseHRXML);
        public Boolean UseHRXML
        {
            get { return GetProperty(UseHrxmlProperty); }
            set { SetProperty(UseHrxmlProperty, value); }
        }

        public static readonly PropertyInfo<String> WebServiceUrlProperty = RegisterProperty<String>(p => p.WebServiceURL);
        public String WebServiceURL
        {
            get { return GetProperty(WebServiceUrlProperty); }
            set { SetProperty(WebServiceUrlProperty, value); }
        }

        public static readonly PropertyInfo<String> HRxmlTransformFileProperty = RegisterProperty<String>(p => p.HRXMLTransformFile);
        public String HRXMLTransformFile
        {
            get { return GetProperty(HRxmlTransformFileProperty); }
            set { SetProperty(HRxmlTransformFileProperty, value); }
        }

        public static readonly PropertyInfo<String> CommentsProperty = RegisterProperty<String>(p => p.Comments);
        public String Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        /// <summary>
        /// Child_Fetch reads it from the "requisitionId" column with GetNullableGuid, so it holds a
        /// Guid or null.
        /// </summary>
        public static readonly PropertyInfo<Guid?> RequisitionIdProperty = RegisterProperty<Guid?>(p => p.RequisitionId);
        public Guid? RequisitionId
        {
            get { return GetProperty(RequisitionIdProperty); }
            set { SetProperty(RequisitionIdProperty, value); }
        }
        #endregion

        #endregion

        #region "Validation"

        /// <summary>
        /// Runs the base rules first, then adds rules built from page content and metadata fetched
        /// for the PurchasingModels and JobBoardSetup page keys.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            BusinessRulesLoaderCommand result = BusinessRulesLoaderCommand.Execute(new MobileList<string>
            {
                PageConstants.Other.PurchasingModels,
                PageConstants.Other.JobBoardSetup
            });
            AddRules(result.PageContent, result.MetaData);
        }

        /// <summary>
        /// Either argument may be null: metadata rules are added only when metadata exists, and the
        /// two length rules only when page content exists.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }
            if (pc != null)
            {
                // The limits are 255 characters for WebServiceURL and 1024 for HRXMLTransformFile;
                // a 256-character URL breaks the first rule.
                BusinessRules.AddRule(new StringMaxLengthRule(WebServiceUrlProperty, "X-WebServiceURL", 255));
                BusinessRules.AddRule(new StringMaxLengthRule(HRxmlTransformFileProperty, "X-HRXMLTransformFile", 1024));
            }
        }

        #endregion

        #region "Constructors"

        /// <summary>
        /// MarkAsChild means the object is saved through its parent list rather than on its own,
        /// and IEditableObject support is turned off.
        /// </summary>
        public CustomerVendorEntity()
        {
            MarkAsChild();
            DisableIEditableObject = true;
        }

        #endregion

        #region "Commands"

        /// <summary>
        /// Called first in both Child_Create and Child_Fetch, before any property is loaded.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }

        /// <summary>
        /// The criteria carries the parent CustomerEntity, whose CustomerId becomes this object's
        /// key.
        /// </summary>
        protected void Child_Create(SingleCriteria<CustomerVendorEntity, CustomerEntity> criteria)
        {
            InitializeReferenceTypeProperties();
            LoadProperty(CustomerIdProperty, criteria.Value.CustomerId);
            // Checking rules after loading means a new object reports any broken rules before the
            // user edits it.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Builds one instance from the row the reader is on now; it does not advance the reader,
        /// because the list's fetch loop calls Read.
        /// </summary>
        internal static CustomerVendorEntity GetCustomerVendorEntity(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerVendorEntity>(reader);
        }

        /// <summary>
        /// LoadProperty sets values without marking the object dirty or running rules, so rules are
        /// checked once at the end.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeReferenceTypeProperties();
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(JobBoardProperty, reader.GetBoolean("JobBoard"));
            LoadProperty(UseEmailProperty, reader.GetBoolean("UseEmail"));
            LoadProperty(EmailProperty, reader.GetGuid("Email"));
            LoadProperty(UseHrxmlProperty, reader.GetBoolean("UseHRXML"));
            LoadProperty(WebServiceUrlProperty, reader.GetString("WebServiceURL"));
            LoadProperty(HRxmlTransformFileProperty, reader.GetString("HRXMLTransformFile"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(RequisitionIdProperty, reader.GetNullableGuid("requisitionId"));
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Called by the parent's save for a new object; it writes every column except
        /// RequisitionId, which this statement does not name.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append("INSERT INTO CustomerVendor ");
            sqlCmd.Append("           (CustomerId, ");
            sqlCmd.Append("            JobBoard, ");
            sqlCmd.Append("            UseEmail, ");
            sqlCmd.Append("            eMail, ");
            sqlCmd.Append("            UseHRXML, ");
            sqlCmd.Append("            WebServiceURL, ");
            sqlCmd.Append("            HRXMLTransformFile, ");
            sqlCmd.Append("            Comments) ");
            sqlCmd.Append("VALUES     (@CustomerId,@JobBoard,@UseEmail,@eMail,@UseHRXML,@WebServiceURL,@HRXMLTransformFile,@Comments)");

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(database, sqlCmd.ToString()))
            {
                // Giving the command the caller's connection and transaction makes the insert
                // commit or roll back with the rest of the parent's save.
                cm.Connection = tx.Connection;
                cm.Transaction = tx;
                // ReadProperty reads the values directly, and each parameter name matches a
                // placeholder in the VALUES list.
                database.AddInParameter(cm, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                database.AddInParameter(cm, "@JobBoard", System.Data.DbType.Boolean, ReadProperty(JobBoardProperty));
                database.AddInParameter(cm, "@UseEmail", System.Data.DbType.Boolean, ReadProperty(UseEmailProperty));
                database.AddInParameter(cm, "@eMail", System.Data.DbType.Guid, ReadProperty(EmailProperty));
                database.AddInParameter(cm, "@UseHRXML", System.Data.DbType.Boolean, ReadProperty(UseHrxmlProperty));
                database.AddInParameter(cm, "@WebServiceURL", System.Data.DbType.String, ReadProperty(WebServiceUrlProperty));
                database.AddInParameter(cm, "@HRXMLTransformFile", System.Data.DbType.String, ReadProperty(HRxmlTransformFileProperty));
                database.AddInParameter(cm, "@Comments", System.Data.DbType.String, ReadProperty(CommentsProperty));

                // The row count is not checked.
                cm.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// The WHERE clause matches on CustomerId alone, so it updates every CustomerVendor row
        /// with that id.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sqlCmd = new StringBuilder();
            // CustomerId is not in the SET list, so an update never changes the key.
            sqlCmd.Append("UPDATE CustomerVendor SET");
            sqlCmd.Append("            JobBoard=@JobBoard, ");
            sqlCmd.Append("            UseEmail=@UseEmail, ");
            sqlCmd.Append("            email=@email, ");
            sqlCmd.Append("            UseHRXML=@UseHRXML, ");
            sqlCmd.Append("            WebServiceURL=@WebServiceURL, ");
            sqlCmd.Append("            HRXMLTransformFile=@HRXMLTransformFile, ");
            sqlCmd.Append("            comments=@comments ");
            sqlCmd.Append("WHERE       CustomerId=@CustomerId");

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(database, sqlCmd.ToString()))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;
                database.AddInParameter(cm, "@JobBoard", System.Data.DbType.Boolean, ReadProperty(JobBoardProperty));
                database.AddInParameter(cm, "@UseEmail", System.Data.DbType.Boolean, ReadProperty(UseEmailProperty));
                database.AddInParameter(cm, "@email", System.Data.DbType.Guid, ReadProperty(EmailProperty));
                database.AddInParameter(cm, "@UseHRXML", System.Data.DbType.Boolean, ReadProperty(UseHrxmlProperty));
                database.AddInParameter(cm, "@WebServiceURL", System.Data.DbType.String, ReadProperty(WebServiceUrlProperty));
                database.AddInParameter(cm, "@HRXMLTransformFile", System.Data.DbType.String, ReadProperty(HRxmlTransformFileProperty));
                database.AddInParameter(cm, "@Comments", System.Data.DbType.String, ReadProperty(CommentsProperty));
                // Parameters are matched by name, so adding the key last does not matter.
                database.AddInParameter(cm, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));

                cm.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Deletes every CustomerVendor row with this CustomerId, on the caller's transaction.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlCmd = new StringBuilder();
            sqlCmd.Append("DELETE FROM CustomerVendor ");
            sqlCmd.Append("WHERE CustomerId = @CustomerId");

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(database, sqlCmd.ToString()))
            {
                cm.Connection = tx.Connection;
                cm.Transaction = tx;
                database.AddInParameter(cm, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty));
                // If no row matches, nothing is deleted and no error is raised here.
                cm.ExecuteNonQuery();
            }
        }
        #endregion
    }
}

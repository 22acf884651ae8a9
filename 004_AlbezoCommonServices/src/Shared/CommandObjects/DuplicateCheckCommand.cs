/*
 * Asks the MD_CheckDuplicate stored procedure whether a matching record exists for a given entity,
 * field and value, and reports the answer through DuplicateFound. GetDuplicateCheck loads the
 * inputs, then calls BeforeServer, DataPortal_Execute and AfterServer directly, in that order,
 * within the same process. DataPortal_Execute sends every input as a parameter and sets
 * DuplicateFound only when the procedure returns at least one row.
 */
using System;
using System.Security;
using System.Data;
using System.Data.Common;
using Csla;
using Csla.Serialization;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
namespace Albezo.CommonServices.Shared.CommandObjects
{
	/// <summary>
	/// This command checks if a record of a specific entity contains the passed field value.  It also takes a flag indicating if it is a UDF in case the duplicate check is for a specific UDF
	/// </summary>
	[Serializable()]
	public class DuplicateCheckCommand : CPCommandBase<DuplicateCheckCommand>
	{
        /// <summary>
        /// The input properties have private accessors, so callers can set them only through
        /// GetDuplicateCheck; LoadProperty stores each value without running business or
        /// authorization rules.
        /// </summary>
        public static readonly PropertyInfo<string> m_entityProperty = RegisterProperty<string>(p => p.Entity);
        private string Entity
        {
            get { return ReadProperty(m_entityProperty); }
            set { LoadProperty(m_entityProperty, value); }
        }
        public static readonly PropertyInfo<string> m_fieldProperty = RegisterProperty<string>(p => p.Field);
        private string Field
        {
            get { return ReadProperty(m_fieldProperty); }
            set { LoadProperty(m_fieldProperty, value); }
        }
        public static readonly PropertyInfo<string> m_fieldValueProperty = RegisterProperty<string>(p => p.FieldValue);
        private string FieldValue
        {
            get { return ReadProperty(m_fieldValueProperty); }
            set { LoadProperty(m_fieldValueProperty, value); }
        }
        public static readonly PropertyInfo<Guid> m_entityIDProperty = RegisterProperty<Guid>(p => p.EntityID);
        private Guid EntityID
        {
            get { return ReadProperty(m_entityIDProperty); }
            set { LoadProperty(m_entityIDProperty, value); }
        }

        public static readonly PropertyInfo<bool> m_udfFlagProperty = RegisterProperty<bool>(p => p.UDFFlag);
        public bool UDFFlag
        {
            get { return ReadProperty(m_udfFlagProperty); }
            private set { LoadProperty(m_udfFlagProperty, value); }
        }

        /// <summary>
        /// Starts out false and is only ever set to true, so it stays false when the procedure
        /// returns no rows.
        /// </summary>
        public static readonly PropertyInfo<bool> m_duplicateFoundProperty = RegisterProperty<bool>(p => p.DuplicateFound);
        public bool DuplicateFound
        {
            get { return ReadProperty(m_duplicateFoundProperty); }
            private set { LoadProperty(m_duplicateFoundProperty, value); }
        }


        /// <summary>
        /// Returns true unconditionally, so the SecurityException branch in GetDuplicateCheck is
        /// never reached.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        private void BeforeServer()
        {
        }

        private void AfterServer()
        {
        }

        public static DuplicateCheckCommand GetDuplicateCheck(string entity, string field, string fieldValue, Guid entityId, bool udfFlag = false)
        {
            if (!DuplicateCheckCommand.CanExecuteCommand())
            {
                throw new SecurityException("Not authorized to execute command");
            }

            DuplicateCheckCommand result = new DuplicateCheckCommand();
            result.Entity = entity;
            result.Field = field;
            result.FieldValue = fieldValue;
            result.EntityID = entityId;
            result.UDFFlag = udfFlag;
            // The properties must be loaded before DataPortal_Execute runs, because it reads them
            // to build the procedure parameters.
            result.BeforeServer();
            result.DataPortal_Execute();
            result.AfterServer();

            return result;
        }

        /// <summary>
        /// there is no actual database table associated with this command.  The LoadProperty method is used to pass a status back.
        /// </summary>
        protected internal void DataPortal_Execute()
        {
            // there is no data object specific to these data so we're just using the Database object
            SqlDatabase db = CPUtilities.CreateDatabase();
            // The using block disposes the command once the reader has been read.
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "MD_CheckDuplicate"))
            {
                db.AddInParameter(dbCommand, "@Entity", DbType.String, Entity);
                db.AddInParameter(dbCommand, "@Field", DbType.String, Field);
                db.AddInParameter(dbCommand, "@FieldValue", DbType.String, FieldValue);
                db.AddInParameter(dbCommand, "@EntityId", DbType.Guid, EntityID);
                db.AddInParameter(dbCommand, "@UDFFlag", DbType.Boolean, UDFFlag);

                // Only the presence of a first row matters and no column is read; for example, one
                // or more rows gives DuplicateFound true, and zero rows leaves it false.
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    if (dr.Read())
                    {
                        DuplicateFound = true;
                    }
                }
            }
        }
	}
}

using System;
using System.Text;

using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Serialization.Mobile;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    /// DataPortal command object that checks whether any values exist for a UDF field.
    /// </summary>
    [Serializable]
    public class UDFValuesExistCommand<T> : CPCommandBase<T> where T : UDFValuesExistCommand<T>
    {
        #region attributes

        private string _entity;
        private string _field;
        /// <summary>
        /// Set only by DataPortal_Execute. It reaches the caller through the serialized state.
        /// </summary>
        private bool _udfValuesExist;

        #endregion

        #region constructors

        /// <summary>
        /// A parameterless constructor was required for serialization support
        /// </summary>
        public UDFValuesExistCommand() { }

        /// <summary>
        /// Initializes a new instance of the UDFValuesExistCommand class.
        /// </summary>
        /// <param name="entity">The UDF entity</param>
        public UDFValuesExistCommand(string entity, string field)
        {
            _entity = entity;
            _field = field;
        }

        #endregion

        #region Properties

        /// <summary>
        /// False until the command has been executed through the data portal.
        /// </summary>
        public bool ValuesExist
        {
            get { return _udfValuesExist; }
        }

        #endregion

        #region serialization

        /// <summary>
        /// Load all field values to the MobileFormatter serialization stream.
        /// </summary>
        protected override void OnGetState(SerializationInfo info, StateMode mode)
        {
            // The result is written along with the inputs so it survives the trip back from the
            // data portal. Key names must match OnSetState exactly.
            base.OnGetState(info, mode);
            info.AddValue("_entity", _entity);
            info.AddValue("_field", _field);
            info.AddValue("_udfValuesExist", _udfValuesExist);
        }

        /// <summary>
        /// Return all values and load them to their corresponding fields
        /// from the MobileFormatter serialization stream.
        /// </summary>
        protected override void OnSetState(SerializationInfo info, StateMode mode)
        {
            // Reads the same three keys written in OnGetState. Renaming a key on one side only
            // loses that value.
            _entity = info.GetValue<string>("_entity");
            _field = info.GetValue<string>("_field");
            _udfValuesExist = info.GetValue<bool>("_udfValuesExist");
            base.OnSetState(info, mode);
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Checks the UDF value tables and shared fields for any row of the field.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // Five lookups are combined with UNION. Only existence matters, so the columns just
            // need compatible types across branches.
            var database = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();
            sql.Append("SELECT EntityId ");
            sql.Append("FROM   UDFText WITH (NOLOCK) ");
            sql.Append("WHERE  ItemName = @ItemName1 ");
            sql.Append("UNION  ");
            sql.Append("SELECT EntityId ");
            sql.Append("FROM   UDFNumber WITH (NOLOCK) ");
            sql.Append("WHERE  ItemName = @ItemName2 ");
            sql.Append("UNION  ");
            sql.Append("SELECT EntityId ");
            sql.Append("FROM   UDFDate WITH (NOLOCK) ");
            sql.Append("WHERE  ItemName = @ItemName3 ");
            sql.Append("UNION  ");
            // A shared-field row counts when the name appears as either SharedItem or Item, and
            // only if the row is not deleted.
            sql.Append("SELECT UDFSharedFieldsID ");
            sql.Append("FROM   UDFSharedFields WITH (NOLOCK) ");
            sql.Append("WHERE  SharedItem = @ItemName4 ");
            sql.Append("       AND Deleted = 0 ");
            sql.Append("UNION  ");
            sql.Append("SELECT UDFSharedFieldsID ");
            sql.Append("FROM   UDFSharedFields WITH (NOLOCK) ");
            sql.Append("WHERE  Item = @ItemName5 ");
            sql.Append("       AND Deleted = 0");

            using (var cmd = CPUtilities.GetSqlStringCommand(database, sql.ToString()))
            {
                // The item name is the entity followed directly by the field. For example,
                // "Project" + "Budget" gives "ProjectBudget".
                string fieldInSql = _entity + _field;

                // Each placeholder gets its own parameter, all with the same value.
                database.AddInParameter(cmd, "@ItemName1", System.Data.DbType.String, fieldInSql);
                database.AddInParameter(cmd, "@ItemName2", System.Data.DbType.String, fieldInSql);
                database.AddInParameter(cmd, "@ItemName3", System.Data.DbType.String, fieldInSql);
                database.AddInParameter(cmd, "@ItemName4", System.Data.DbType.String, fieldInSql);
                database.AddInParameter(cmd, "@ItemName5", System.Data.DbType.String, fieldInSql);

                using (var dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    // True as soon as any branch returns a row. Only the first row is read.
                    _udfValuesExist = dr.Read();
                }
            }
        }

        #endregion
    }
}

/*
 * Looks up a resource's current workgroup membership, with its global workgroup and base currency,
 * and returns names alongside the ids. A caller uses the static Execute, which fills a new command
 * with the resource id and sends it through the CSLA DataPortal. DataPortal_Execute then
 * dispatches on CommandType to Execute_Execute, which runs one joined query and stores an
 * ExecuteResultObject in ExecuteResult. The caller must read ExecuteResult from the instance that
 * Execute returns, since that is the one the data portal filled.
 */
using System;
using System.Text;
using System.Security.Permissions;
using Csla;
using Albezo.CommonServices.BO;
using System.Security;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;

namespace Albezo.CommonServices.Shared.CommandObjects
{
    /// <summary>
    /// Get the Resource Info
    /// </summary>
    [Serializable()]
    public class GetResourceInfoCommand : CPCommandBase<GetResourceInfoCommand>
    {
        #region Command Contract

        /// <summary> 
        /// Determines whether the current principal is allowed to view the CreateCommand. 
        /// </summary> 
        /// <returns>true if the user can create a command; otherwise, false.</returns> 
        public static bool CanExecuteCommand()
        {
            // Returns true unconditionally, so the check in Execute passes for every caller.
            return true;
        }

        #endregion;


        #region Business Properties

        /// <summary>
        /// Has a single member; DataPortal_Execute switches on it to choose the work to run.
        /// </summary>
        public enum GetResourceWorkgroupInfoCommandType
        {
            Execute
        }
        
        /// <summary>
        /// CSLA managed property; ReadProperty and LoadProperty access the value without running
        /// authorization or business rules.
        /// </summary>
        public static readonly PropertyInfo<GetResourceWorkgroupInfoCommandType> CommandTypeProperty = RegisterProperty(c => c.CommandType);
        
        public GetResourceWorkgroupInfoCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }

        public static readonly PropertyInfo<Guid> resourceIdProperty = RegisterProperty(c => c.resourceId);

        public Guid resourceId
        {
            get { return ReadProperty(resourceIdProperty); }
            set { LoadProperty(resourceIdProperty, value); }
        }


        #endregion

        /// <summary>
        /// Set by Execute_Execute on the server side of the data portal; it is never assigned when
        /// the query returns no rows.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }

        /// <summary>
        /// Execute
        /// </summary>        
        public static GetResourceInfoCommand Execute(Guid resourceId)
        {
            if (!GetResourceInfoCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            GetResourceInfoCommand cmd = new GetResourceInfoCommand();
            cmd.CommandType = GetResourceWorkgroupInfoCommandType.Execute;
            cmd.resourceId = resourceId;
            // The data portal returns the command it executed, which may be a different instance
            // from the one passed in, so cmd is replaced to keep the filled ExecuteResult.
            cmd = DataPortal.Execute(cmd);
            return cmd;
        }



        #region DataPortal hooks

        protected override void DataPortal_Execute()
        {
            // A CommandType with no matching case does no work and leaves ExecuteResult unset.
            switch (this.CommandType)
            {
                case GetResourceWorkgroupInfoCommandType.Execute:
                    Execute_Execute();
                    break;
            }
        }


        /// <summary>
        /// Builds and runs the membership query; only the resource id is a parameter, and the rest
        /// of the SQL is fixed text.
        /// </summary>
        private void Execute_Execute()
        {
            StringBuilder stbSQL = null;
            var cmd = default(DbCommand);

            SqlDatabase db = CPUtilities.CreateDatabase();

            stbSQL = new StringBuilder(512);
            stbSQL.AppendLine("SELECT m.GlobalWorkgroupId, ");
            stbSQL.AppendLine("	gw.Name AS GlobalWorkgroupName, ");
            stbSQL.AppendLine("	m.WorkgroupId, ");
            stbSQL.AppendLine("	w.Name AS WorkgroupName, ");
            stbSQL.AppendLine("    r.BaseCurrency, ");
            stbSQL.AppendLine("    cd.Description AS BaseCurrencyName ");
            // Each table is read WITH (NOLOCK), so SQL Server takes no shared locks and can return
            // rows from uncommitted transactions.
            stbSQL.AppendLine("FROM WorkgroupMember m WITH (NOLOCK)  ");
            // LEFT JOINs keep the membership row even when the workgroup, resource or currency row
            // is missing, and those columns then come back as NULL.
            stbSQL.AppendLine("LEFT JOIN GlobalWorkgroup gw WITH (NOLOCK) ON m.GlobalWorkgroupId = gw.GlobalWorkgroupId ");
            stbSQL.AppendLine("LEFT JOIN Workgroup w WITH (NOLOCK) ON m.WorkgroupId = w.WorkgroupId ");
            stbSQL.AppendLine("LEFT JOIN Resources r WITH (NOLOCK) ON m.ResourceId = r.ResourceId ");
            stbSQL.AppendLine("LEFT JOIN CurrencyDescription cd WITH (NOLOCK) ON r.BaseCurrency = cd.Code ");
            // Historical=0x0 keeps only memberships whose Historical flag is cleared, so earlier
            // memberships of the same resource are excluded.
            stbSQL.AppendLine("WHERE m.ResourceId = @ResourceId AND m.Historical=0x0 ");


            cmd = CPUtilities.GetSqlStringCommand(db, stbSQL.ToString());
            // Passing the id as a typed Guid parameter keeps it out of the SQL text.
            db.AddInParameter(cmd, "@ResourceId", DbType.Guid, this.resourceId);


            // The using block disposes the reader even if reading a column throws.
            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
            {
                // Every row replaces ExecuteResult, so with several current memberships only the
                // last row read is kept; rows for workgroups A then B leave B's details.
                while (dr.Read())
                {
                    // Arguments follow the constructor's order: global workgroup id and name,
                    // workgroup id and name, then the BaseCurrency column, which becomes
                    // BaseCurrencyId, and its description.
                    ExecuteResult = new ExecuteResultObject(
                        dr.GetGuid("GlobalWorkgroupId"),
                        dr.GetString("GlobalWorkgroupName"),
                        dr.GetGuid("WorkgroupId"),
                        dr.GetString("WorkgroupName"),
                        dr.GetString("BaseCurrency"),
                        dr.GetString("BaseCurrencyName")
                    );
                }
            }
        }




        #endregion

        #region Child Classes

        /// <summary>
        /// The result object of this command
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {

            #region Business Properties

            public static readonly PropertyInfo<Guid> GlobalWorkgroupIdProperty = RegisterProperty(c => c.GlobalWorkgroupId);

            public Guid GlobalWorkgroupId
            {
                // GetProperty goes through CSLA's read authorization check, while the private
                // setters use LoadProperty so that only this class assigns values.
                get { return GetProperty(GlobalWorkgroupIdProperty); }
                private set { LoadProperty(GlobalWorkgroupIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty(c => c.WorkgroupId);

            public Guid WorkgroupId
            {
                get { return GetProperty(WorkgroupIdProperty); }
                private set { LoadProperty(WorkgroupIdProperty, value); }
            }


            public static readonly PropertyInfo<String> GlobalWorkgroupNameProperty = RegisterProperty(c => c.GlobalWorkgroupName);

            public String GlobalWorkgroupName
            {
                get { return GetProperty(GlobalWorkgroupNameProperty); }
                private set { LoadProperty(GlobalWorkgroupNameProperty, value); }
            }

            public static readonly PropertyInfo<String> WorkgroupNameProperty = RegisterProperty(c => c.WorkgroupName);

            public String WorkgroupName
            {
                get { return GetProperty(WorkgroupNameProperty); }
                private set { LoadProperty(WorkgroupNameProperty, value); }
            }

            public static readonly PropertyInfo<String> BaseCurrencyIdProperty = RegisterProperty(c => c.BaseCurrencyId);

            public String BaseCurrencyId
            {
                get { return GetProperty(BaseCurrencyIdProperty); }
                private set { LoadProperty(BaseCurrencyIdProperty, value); }
            }

            public static readonly PropertyInfo<String> BaseCurrencyNameProperty = RegisterProperty(c => c.BaseCurrencyName);

            public String BaseCurrencyName
            {
                get { return GetProperty(BaseCurrencyNameProperty); }
                private set { LoadProperty(BaseCurrencyNameProperty, value); }
            }
            #endregion

            public ExecuteResultObject()
            {
            }
            /// <summary>
            /// Fills every property once; nothing outside the class can change them afterwards
            /// because all setters are private.
            /// </summary>
            public ExecuteResultObject(Guid globalWorkgroupIdField, String globalWorkgroupNameField, Guid workgroupIdField, String workgroupNameField, String baseCurrencyIdField, String baseCurrencyNameField)
            {
                GlobalWorkgroupId = globalWorkgroupIdField;
                GlobalWorkgroupName = globalWorkgroupNameField;
                WorkgroupId = workgroupIdField;
                WorkgroupName = workgroupNameField;
                BaseCurrencyId = baseCurrencyIdField;
                BaseCurrencyName = baseCurrencyNameField;
            }
        }
        #endregion

    }
}

using System;
using System.Data;		 
using System.Data.SqlClient;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using System.Linq;
using System.Transactions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Request
{
	/// <summary>
	/// Encapsulate the logic between Request and Assignment
	/// </summary>
	[Serializable()]
	public class RequestTemplateAssignment : CPBusinessBase<RequestTemplateAssignment>
	{
		#region Static Fields

		/// <summary>
		/// The RequestTemplateId Property
		/// </summary>
		public static readonly PropertyInfo<Guid> RequestTemplateIdProperty = RegisterProperty<Guid>(p => p.RequestTemplateId);

		/// <summary>
		/// The AssignmentId Property
		/// </summary>
		public static readonly PropertyInfo<Guid> AssignmentIdProperty = RegisterProperty<Guid>(p => p.AssignmentId);

		/// <summary>
		/// The AssignmentType Property
		/// </summary>
		public static readonly PropertyInfo<string> AssignmentTypeProperty = RegisterProperty<string>(p => p.AssignmentType);

		#endregion
		/// <summary>
		/// Gets or sets the request template id
		/// </summary>
		/// <value>The RequestTemplateId</value>
		public Guid RequestTemplateId
		{
			get { return GetProperty(RequestTemplateIdProperty); }
			set { SetProperty(RequestTemplateIdProperty,value); }
		}


		/// <summary>
		/// Gets or sets the assignment id
		/// </summary>
		/// <value>The assignment id</value>
		public Guid AssignmentId
		{
			get { return GetProperty(AssignmentIdProperty); }
			set { SetProperty(AssignmentIdProperty,value); }
		}


		/// <summary>
		/// Gets or sets the assignment type
		/// </summary>
		/// <value>The Assignment Type</value>
		public string AssignmentType
		{
			get { return GetProperty(AssignmentTypeProperty); }
			set { SetProperty(AssignmentTypeProperty,value); }
		}

		#region Constructor

		/// <summary>
		/// Automatic CSLA Default constructor Overload
		/// </summary>
		public RequestTemplateAssignment()
		{
			// Child object: it is saved only through its parent list, never on its own.
			MarkAsChild();
			//We need this property true for the ChildList to not be dirty
			DisableIEditableObject = true;
		}

		#endregion

		#region Child Methods

		/// <summary>
		/// CSLA Default Child Create Method
		/// </summary>
		/// <param name="criteria"></param>
		protected void Child_Create(SingleCriteria<RequestTemplateAssignment, RequestTemplateSettingEntity> criteria)
		{
			//set property defaults
			LoadProperty(RequestTemplateIdProperty, criteria.Value.RequestTemplateId);
			//call business rules
			BusinessRules.CheckRules();
		}

        /// <summary>
        /// CSLA Default Child Get</br>
        /// Returns an object with default properties to be loaded later.
        /// </summary>
        internal static RequestTemplateAssignment GetRequestTemplateAssignment(CPSafeDataReader reader)
        {
            // Reads the current row only; the caller moves the reader forward.
            return DataPortal.FetchChild<RequestTemplateAssignment>(reader);
        }

		/// <summary>
		/// CSLA Default Child Data Fetch Method
		/// </summary>
		/// <param name="reader"></param>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			//fetch object properties
			LoadProperty(RequestTemplateIdProperty, reader.GetGuid("RequestTemplateId"));
			LoadProperty(AssignmentIdProperty, reader.GetGuid("AssignmentId"));
			// The type is kept as read; only the insert uppercases it.
			LoadProperty(AssignmentTypeProperty, reader.GetString("AssignmentType"));
			//call business rules
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// CSLA Default Data Insert Method
		/// </summary>
		protected void Child_Insert(SqlConnection connection)
		{
			// The command is bound to the parent's connection below, so db only builds the command
			// and the insert joins the parent's connection.
			Database db = CPUtilities.CreateDatabase();
			StringBuilder cmdBuilder = new StringBuilder();
			cmdBuilder.Append(@"INSERT INTO RequestTemplateAssignments ");
			cmdBuilder.Append(@"           (RequestTemplateId, ");
			cmdBuilder.Append(@"            AssignmentId, ");
            cmdBuilder.Append(@"            AssignmentType, CreatedOn, CreatedBy) ");
            cmdBuilder.Append(@"VALUES     (@RequestTemplateId, @AssignmentId, @AssignmentType, getdate(), @CreatedBy)");
			
			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdBuilder.ToString()))
			{
				cmd.Connection = connection;
				//set values
				db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
				db.AddInParameter(cmd, "@AssignmentId", DbType.Guid, ReadProperty(AssignmentIdProperty));
				// Stored in upper case, so a null AssignmentType throws here before anything is
				// written.
				db.AddInParameter(cmd, "@AssignmentType", DbType.String, ReadProperty(AssignmentTypeProperty).ToUpper());
                // GlobalContext must hold a "LoggedInUser" value in Guid format; if it is missing
                // or badly formed, the insert fails before it runs.
                db.AddInParameter(cmd, "@CreatedBy", System.Data.DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// CSLA Default Child DeleteSelf Method
		/// </summary>
		protected void Child_DeleteSelf()
		{
			// Unlike the insert, this runs through db on its own connection, not the parent's, so
			// it is not in the same connection as the parent's other work.
			Database db = CPUtilities.CreateDatabase();
			StringBuilder cmdBuilder = new StringBuilder();
			// The row is matched on both ids, so a pair that occurs more than once is removed in a
			// single call.
			cmdBuilder.Append(@"DELETE FROM [RequestTemplateAssignments] ");
			cmdBuilder.Append(@"WHERE  AssignmentId = @AssignmentId ");
			cmdBuilder.Append(@"       AND RequestTemplateId = @RequestTemplateId ");
			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, cmdBuilder.ToString()))
			{
				db.AddInParameter(cmd, "@AssignmentId", DbType.Guid, ReadProperty(AssignmentIdProperty));
				db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
				db.ExecuteNonQuery(cmd);
			}
		}

		#endregion

	}
}

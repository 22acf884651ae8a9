using System;
using System.Data.SqlClient;
using System.Data.Common;
using System.Collections.Generic; 
using System.Transactions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
 
namespace Albezo.BusinessServices.Request
{
	/// <summary>
	/// List of assignments linked to a request template
	/// </summary>
	[Serializable()]
	public class RequestTemplateAssignmentList : CPBusinessListBase<RequestTemplateAssignmentList, RequestTemplateAssignment>
	{
		#region Constructor
 
			#region Default Constructors
			/// <summary>
			/// CSLA Default Overload for Child Classes
			/// </summary>
			public RequestTemplateAssignmentList() 
			{
				// Child list: it is saved and loaded only through its parent.
				MarkAsChild();
			}

		#endregion
	
        /// <summary>
        /// Adds an RequestTemplateAssignment for the parent template
        /// </summary>
		/// <returns></returns>
        public RequestTemplateAssignment NewRequestTemplateAssignment()
		{
            // The cast throws unless the list's Parent is a RequestTemplateSettingEntity, so the
            // list must already be attached to one; the new item takes that template's id.
            var assignment = DataPortal.CreateChild<RequestTemplateAssignment>(new SingleCriteria<RequestTemplateAssignment, RequestTemplateSettingEntity>((RequestTemplateSettingEntity)Parent));
			Add(assignment);
			return assignment;
		}


		/// <summary>
		/// New RequestTemplateAssignmentList
		/// </summary>	
		/// <returns></returns>
		/// <remarks>Factory Method</remarks>
		internal static RequestTemplateAssignmentList NewRequestTemplateAssignmentList()
		{
			return new RequestTemplateAssignmentList();
		}

		/// <summary>
		/// Finds an item
		/// </summary>
		/// <param name="id">The Id</param>
		/// <returns>The matching assignment, or null</returns>
		public RequestTemplateAssignment FindItemByAssignmentId(Guid id)
		{
			// Linear search that returns the first match; later duplicates of the same assignment
			// id are never returned.
			foreach (RequestTemplateAssignment assignment in this)
			{
				if (assignment.AssignmentId.Equals(id))
					return assignment;
			}
			return null;
		}

				#endregion

		#region List Child Methods

        /// <summary>
        /// CSLA Default Child Get</br>
        /// Returns a list with default properties to be loaded later.
        /// </summary>
        /// <param name="reader"></param>
        internal static RequestTemplateAssignmentList GetRequestTemplateAssignments(SafeDataReader reader)
        {
            // Expects a CPSafeDataReader for Child_Fetch; the reader is left at the end of its
            // result set.
            return DataPortal.FetchChild<RequestTemplateAssignmentList>(reader);
        }

        /// <summary>
        /// CSLA Default Child Data Fetch - Traverses returned results setting properties on each child.
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            //load child objects
            RaiseListChangedEvents = false;
            // ListChanged events stay off while loading, so a bound UI is not redrawn once per
            // row.
            while (reader.Read())
                Add(RequestTemplateAssignment.GetRequestTemplateAssignment(reader));
            RaiseListChangedEvents = true;
        }

		#endregion

	}

}

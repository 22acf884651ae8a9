using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using Albezo.BusinessServices;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.BusinessServices.Portfolio;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Project
{
	/// <summary>
	/// ProjectAndParentArchivedList (read only list).
	/// </summary>
	/// <remarks>
	/// This class is a collection of <see cref="ProjectAndParentArchived"/> items.
	/// </remarks>
	[Serializable]
	public class ProjectAndParentArchivedList : CPReadOnlyListBase<ProjectAndParentArchivedList, ProjectAndParentArchived>
	{

	#region Collection Business Methods

	#endregion

	
	#region Factory Methods
		/// <summary>
		/// Factory method. Creates a new <see cref="ProjectAndParentArchivedList"/> collection.
		/// </summary>
		/// <returns>A reference to the created <see cref="ProjectAndParentArchivedList"/> collection.</returns>
		internal static ProjectAndParentArchivedList NewList()
		{
			return new ProjectAndParentArchivedList();
		}
		/// <summary>
		/// Factory method. Loads a <see cref="ProjectAndParentArchivedList"/> collection.
		/// </summary>		
		internal static ProjectAndParentArchivedList GetItems(Guid projectId, Guid customerId)
		{
            CriteriaGetItems criteria = new CriteriaGetItems(projectId, customerId);

            // Runs as a child fetch, so the caller owns the data portal call and no transaction is
            // opened here.
            return DataPortal.FetchChild<ProjectAndParentArchivedList>(criteria);
		}

        /// <summary>
        /// Builds the list from a reader the caller already positioned; the reader is read to the
        /// end and is not disposed here.
        /// </summary>
        internal static ProjectAndParentArchivedList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ProjectAndParentArchivedList>(reader);
        }
	#endregion

	#region Data Access
		
		#region Criteria
			/// <summary>
			/// This class is used for marshaling criteria parameters when running server-side operations against the database.
			/// </summary>
			[Serializable]
			protected internal new class CriteriaGetItems : CPCriteriaBase<CriteriaGetItems>
			{
			  /// <summary>
			  /// Gets or sets the ProjectId.
			  /// </summary>
			  internal Guid ProjectId
			  { 
				get { return ReadProperty(ProjectIdProperty); }
				set{ LoadProperty(ProjectIdProperty, value); }
			  }
			
			  /// <summary>
			  /// Gets or sets the CustomerId.
			  /// </summary>
			  internal Guid CustomerId
			  { 
				get { return ReadProperty(CustomerIdProperty); }
				set{ LoadProperty(CustomerIdProperty, value); }
			  }
			  /// <summary>
			  /// Initializes a new instance of the <see cref="CriteriaGetItems"/> class.
			  /// </summary>
			  internal CriteriaGetItems()
			  {
			  }

			  /// <summary>
			  /// Initializes a new instance of the <see cref="CriteriaGetItems"/> class.
			  /// </summary>
			  internal CriteriaGetItems(Guid projectId, Guid customerId)
			  {
               ProjectId = projectId;
				CustomerId = customerId;
			  }

			  #region Property Info
					public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
					public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
			  #endregion
			}
		#endregion

		#region Protected Methods
			/// <summary>
			/// Helper method to fetch child data 
			/// </summary>			
			protected void Child_Fetch(CPSafeDataReader reader)
			{
				// Editing is opened only while rows are added, then the list is sealed read-only
				// again; list-changed events stay off so bound views see one change rather than
				// one per row.
				RaiseListChangedEvents = false;
				IsReadOnly = false;
				while (reader.Read())
				{
					this.Add(ProjectAndParentArchived.GetItem(reader));
				}
				IsReadOnly = true;
				RaiseListChangedEvents = true;
			}

			/// <summary>
			/// An empty result set leaves the list empty; no exception is raised when the customer
			/// has no archived projects.
			/// </summary>
			protected new void Child_Fetch(CriteriaGetItems criteria)
			{
				SqlDatabase db = CPUtilities.CreateDatabase();

				using (DbCommand selectCommand = CPUtilities.GetStoredProcCommand(db, "DA_GetProjectAndParentArchived"))
				{
                    // Parameter names must match the procedure's; the order they are added in does
                    // not matter.
                    db.AddInParameter(selectCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                    db.AddInParameter(selectCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    
					using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(selectCommand)))
					{
                        // Same guard as the reader overload: the list is writable only while it is
                        // being filled.
                        RaiseListChangedEvents = false;
                        IsReadOnly = false;
                        while (reader.Read())
                        {
                            this.Add(ProjectAndParentArchived.GetItem(reader));
                        }
                        IsReadOnly = true;
                        RaiseListChangedEvents = true;
                    }
                }
				return;
			}
		#endregion

	#endregion
	
		#region Contructors
		/// <summary>
		/// Initializes a new instance of the <see cref="ProjectAndParentArchivedList"/> class.
		/// </summary>
		/// <remarks> Do not use to create a Csla object. Use factory methods instead.</remarks>
		public ProjectAndParentArchivedList()
		{}	
		#endregion
	}
}

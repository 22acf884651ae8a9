/*
 * Holds the editable tasks of a quick project as a CSLA child list. GetList hands an open data
 * reader to the data portal, which calls Child_Fetch to turn each remaining row into a
 * QuickProjectTaskEntity. NewItem creates one new task tied to the owning project and appends it.
 */
#region Using Directives
using System;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Enumerations;

#endregion

namespace Albezo.BusinessServices.Project
{
	/// <summary>
    /// QuickProjectTaskEntityList (editable child list),农<see cref="T:QuickProjectTaskEntityList"/>
	/// </summary>


	[Serializable()]
	public class QuickProjectTaskEntityList : CPBusinessListBase<QuickProjectTaskEntityList, QuickProjectTaskEntity>
	{


	#region Standard Factory Methods and Constructors

		/// <summary>
		/// Returns an empty list without going through the data portal or a database, so rows
		/// appear only through NewItem or Add.
		/// </summary>
		internal static QuickProjectTaskEntityList NewList()
		{
			return new QuickProjectTaskEntityList();
		}

		internal static QuickProjectTaskEntityList GetList(CPSafeDataReader reader)
		{
			// FetchChild calls the Child_Fetch overload that takes a CPSafeDataReader, so the
			// reader must already be open and before its first wanted row; it is not closed here.
			return DataPortal.FetchChild<QuickProjectTaskEntityList>(reader);
		}

		#endregion


		#region Factory Methods

		protected void Child_Create(CPSafeDataReader reader)
		{
			
			// Change notifications are switched off while rows are added, so listeners are not
			// notified once per row. Child_Create loads exactly as Child_Fetch does.
			RaiseListChangedEvents = false;
			while (reader.Read())
				this.Add(QuickProjectTaskEntity.GetItem(reader));
			RaiseListChangedEvents = true;
		}


        protected void Child_Fetch(CPSafeDataReader reader)
        {

            RaiseListChangedEvents = false;
            while (reader.Read())
                this.Add(QuickProjectTaskEntity.GetItem(reader));
            RaiseListChangedEvents = true;
        }

		/// <summary>
        /// Factory method. Creates a new <see cref="QuickProjectTaskEntity"/> object and adds it to the <see cref= "QuickProjectTaskEntityList"/>
		/// </summary>
		/// <returns>A reference to the newly created <see cref="QuickProjectTaskEntity"/> object.</returns>
        public QuickProjectTaskEntity NewItem() {

            // The list's parent must be a QuickProjectEntity or the cast throws. CreateChild runs
            // the task's create handler with that parent wrapped in a SingleCriteria.
            var myItem = DataPortal.CreateChild<QuickProjectTaskEntity>(new SingleCriteria<QuickProjectTaskEntity, QuickProjectEntity>((QuickProjectEntity)this.Parent));
				
            // The task is added before it is returned, so the caller gets an object that is
            // already in this list.
            this.Add(myItem);
            return myItem;
        }

		
		#endregion



	}
}

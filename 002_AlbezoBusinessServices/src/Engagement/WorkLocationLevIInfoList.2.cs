using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// This class retrieves all non-deleted entries of the worklocationgroups table
    /// in the specified database and returns a read only collection of 
    /// WorkLocationLevIInfo Objects.
    /// </summary>
    [Serializable]
    public class WorkLocationLevIInfoList : CPReadOnlyListBase<WorkLocationLevIInfoList,
     WorkLocationLevIInfo>
    {
        /// <summary>
        /// Factory Method to Create a New Empty WorkLocation List.
        /// </summary>
        internal static WorkLocationLevIInfoList NewList()
        {
            return new WorkLocationLevIInfoList();
        }

        /// <summary>
        /// Populates the WorkLocationLevIInfoList from the database.
        /// </summary>
        protected void Child_Fetch()
        {
            // Items are read from the shared connection without a transaction, and WITH (NOLOCK)
            // lets the read see uncommitted rows, so a group being added or deleted in another
            // transaction may appear or vanish.
            var db = CPUtilities.CreateDatabase();
            var sSql = new System.Text.StringBuilder();
            sSql.Append("select w.worklocationgroupid, w.Name as WorkLocationGroup, w.Description ");
            sSql.Append("from WorklocationGroups w  WITH (NOLOCK) where w.deleted= 0 order by name ");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sSql.ToString()))
            {
                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // The list is read-only once filled, so it is opened for the Add calls and
                    // closed again afterwards, and change events are held back so listeners do not
                    // fire once per row.
                    RaiseListChangedEvents = false;
                    IsReadOnly = false;
                    while (dataReader.Read())
                    {
                        Add(WorkLocationLevIInfo.GetItem(dataReader));
                    }
                    // If a row fails to load, an exception leaves the list writable and silent,
                    // since these flags are not restored in a finally block.
                    IsReadOnly = true;
                    RaiseListChangedEvents = true;
                }
            }
        }
    }//E.O.Class
}//namespace Albezo.BusinessServices.Engagement

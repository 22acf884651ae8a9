/*
 * Loads six project restriction flags for an engagement from a table-valued SQL function and
 * exposes them as CSLA-managed boolean properties. GetRestrictionTime builds a SELECT over the
 * function whose name the caller passes in and binds the engagement id as a parameter. It then
 * copies the first returned row into a new entity. Each flag is stored through its registered
 * PropertyInfo field, so reads and writes go through GetProperty and SetProperty rather than
 * through backing fields.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;

namespace Albezo.BusinessServices.Project
{
	///<summary>
	/// Class to represent a ProjectRestriction business object.
	///</summary> 
	///<remarks>AlbezoCodeGen, Version=14.0</remarks>
	[global::System.Serializable]
    public class ProjectRestrictionEntity : CPBusinessBase<ProjectRestrictionEntity>
   {
		#region Methods

        /// <summary>
        /// Each static PropertyInfo registers its property with the CSLA base class through a
        /// lambda. The name taken from the lambda must match the property below it, and
        /// GetRestrictionTime reads columns with those same names.
        /// </summary>
        public static readonly PropertyInfo<bool> RestrictTimePlannedDatesProperty = RegisterProperty<bool>(p => p.RestrictTimePlannedDates);
        public bool RestrictTimePlannedDates
        {
            get { return GetProperty(RestrictTimePlannedDatesProperty); }
            set { SetProperty(RestrictTimePlannedDatesProperty, value); }
        }

        public static readonly PropertyInfo<bool> RestrictTimePlannedEffortsProperty = RegisterProperty<bool>(p => p.RestrictTimePlannedEfforts);
        public bool RestrictTimePlannedEfforts
        {
            get { return GetProperty(RestrictTimePlannedEffortsProperty); }
            set { SetProperty(RestrictTimePlannedEffortsProperty, value); }
        }

        public static readonly PropertyInfo< bool> RestrictTaskPlannedDatesProperty = RegisterProperty<bool>(p => p.RestrictTaskPlannedDates);
        public bool RestrictTaskPlannedDates
        {
            get { return GetProperty(RestrictTaskPlannedDatesProperty); }
            set { SetProperty(RestrictTaskPlannedDatesProperty, value); }
        }

        public static readonly PropertyInfo<bool> RestrictTaskPlannedEffortsProperty = RegisterProperty<bool>(p => p.RestrictTaskPlannedEfforts);
        public bool RestrictTaskPlannedEfforts
        {
            get { return GetProperty(RestrictTaskPlannedEffortsProperty); }
            set { SetProperty(RestrictTaskPlannedEffortsProperty, value); }
        }

        public static readonly PropertyInfo<bool> RestrictTaskAssignmentPlannedDatesProperty = RegisterProperty<bool>(p => p.RestrictTaskAssignmentPlannedDates);
        public bool RestrictTaskAssignmentPlannedDates
        {
            get { return GetProperty(RestrictTaskAssignmentPlannedDatesProperty); }
            set { SetProperty(RestrictTaskAssignmentPlannedDatesProperty, value); }
        }

        public static readonly PropertyInfo<bool> RestrictTaskAssignmentPlannedEffortsProperty = RegisterProperty<bool>(p => p.RestrictTaskAssignmentPlannedEfforts);
        public bool RestrictTaskAssignmentPlannedEfforts
        {
            get { return GetProperty(RestrictTaskAssignmentPlannedEffortsProperty); }
            set { SetProperty(RestrictTaskAssignmentPlannedEffortsProperty, value); }
		}

        /// <summary>
        /// Returns a new entity whatever the query yields. When the function gives no row, the
        /// flags keep their initial values and null is not returned.
        /// </summary>
        public static ProjectRestrictionEntity GetRestrictionTime(Guid engagementId , string function)
        {
            // Create the Database object, using the default database service. The
            // default database service is determined through configuration.
            SqlDatabase _database = CPUtilities.CreateDatabase();

            ProjectRestrictionEntity _projectRestrictionEntity = new ProjectRestrictionEntity();
            // Only the name FT_GetProjectTimeRestriction gets a second argument of 1, which gives
            // dbo.[FT_GetProjectTimeRestriction](@engagementId,1). Any other name is called with
            // the engagement id alone.
            string _function = function == "FT_GetProjectTimeRestriction" ? ",1" : "";
            // Wraps the name in square brackets and doubles each closing bracket, so it stays one
            // identifier. For example, a]b becomes [a]]b], and a null name becomes [].
            string _quotedFunction = "[" + (function ?? string.Empty).Replace("]", "]]") + "]";
            string strSQL = "SELECT BO.RestrictTimePlannedDates,BO.RestrictTimePlannedEfforts,BO.RestrictTaskPlannedDates, \r\n" +
                            "                    BO.RestrictTaskPlannedEfforts,BO.RestrictTaskAssignmentPlannedDates,BO.RestrictTaskAssignmentPlannedEfforts FROM dbo." + _quotedFunction + "(@engagementId" + _function + ") AS BO ";

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(_database, strSQL.ToString()))
            {
                // The engagement id is passed as a typed Guid parameter rather than written into
                // the SQL text.
                _database.AddInParameter(cmd, "@engagementId", DbType.Guid, engagementId);
                using (CPSafeDataReader rdr = new CPSafeDataReader(_database.ExecuteReader(cmd)))
                {
                    // Only the first row is read; any further rows are ignored.
                    if (rdr.Read())
                    {
                        _projectRestrictionEntity.RestrictTimePlannedDates = rdr.GetBoolean("RestrictTimePlannedDates");
                        _projectRestrictionEntity.RestrictTimePlannedEfforts = rdr.GetBoolean("RestrictTimePlannedEfforts");
                        _projectRestrictionEntity.RestrictTaskPlannedDates = rdr.GetBoolean("RestrictTaskPlannedDates");
                        _projectRestrictionEntity.RestrictTaskPlannedEfforts = rdr.GetBoolean("RestrictTaskPlannedEfforts");
                        _projectRestrictionEntity.RestrictTaskAssignmentPlannedDates = rdr.GetBoolean("RestrictTaskAssignmentPlannedDates");
                        _projectRestrictionEntity.RestrictTaskAssignmentPlannedEfforts = rdr.GetBoolean("RestrictTaskAssignmentPlannedEfforts");
                    }
                }
            }
            return _projectRestrictionEntity;
        }
       #endregion
   }
}

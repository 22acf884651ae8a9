/*
 * Loads the team folders linked to one entity and visible to the logged-in user as a child list.
 * GetTeamFoldersByEntity wraps the entity type and id in a criteria object, and the data portal
 * passes that to Child_Fetch. Child_Fetch runs the GetTeamFoldersForProfile stored procedure and
 * adds one TeamFolderEntity per result row. NewItem and NewList create items or an empty list
 * without touching the database.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.TeamFolder
{
    [Serializable()]
    public class TeamFolderEntityList : CPBusinessListBase<TeamFolderEntityList, TeamFolderEntity>
    {
        #region Factory Methods

        public TeamFolderEntityList()
        {
            // Marks the list as a child, so it is saved through its parent object.
            MarkAsChild();
        }

        public TeamFolderEntity NewItem()
        {
            // The new child is created by the data portal, appended to this list, and returned for
            // the caller to fill in.
            TeamFolderEntity item = DataPortal.CreateChild<TeamFolderEntity>();
            Add(item);
            return item;
        }

        /// <summary>
        /// Returns an empty list without touching the database.
        /// </summary>
        internal static TeamFolderEntityList NewList()
        {
            return new TeamFolderEntityList();
        }

        public static TeamFolderEntityList GetTeamFoldersByEntity(string type, Guid id)
        {
            // Routes to the Child_Fetch overload that takes this criteria type.
            return DataPortal.FetchChild<TeamFolderEntityList>(new CriteriaGetTeamFoldersByEntity(type, id));
        }

        #endregion

        #region CSLA Methods


        /// <summary>
        /// Carries the entity type and id through the data portal to Child_Fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetTeamFoldersByEntity : CPCriteriaBase<CriteriaGetTeamFoldersByEntity>
        {
            internal string Type
            {
                get { return ReadProperty(TypeProperty); }
                set { LoadProperty(TypeProperty, value); }
            }
            internal Guid Id
            {
                get { return ReadProperty(IdProperty); }
                set { LoadProperty(IdProperty, value); }
            }

            internal CriteriaGetTeamFoldersByEntity()
            {
            }

            internal CriteriaGetTeamFoldersByEntity(string type, Guid id)
            {
                Type = type;
                Id = id;
            }

            #region Properties
            public static readonly PropertyInfo<String> TypeProperty = RegisterProperty<String>(c => c.Type);
            public static readonly PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);

            #endregion
        }

        protected void Child_Fetch(CriteriaGetTeamFoldersByEntity criteria)
        {
            var db = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetTeamFoldersForProfile"))
            {
                // The user id comes from CSLA's GlobalContext, not from the criteria; the entry
                // must hold a Guid string, or new Guid throws, and a missing entry fails on
                // ToString.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Type", DbType.String, criteria.Type);
                db.AddInParameter(cmd, "@Id", DbType.Guid, criteria.Id);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (dr.Read())
                    {
                        // GetItem reads the row the loop has just moved to, so each Read call
                        // yields exactly one child.
                        Add(TeamFolderEntity.GetItem(dr));
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion
    }
}

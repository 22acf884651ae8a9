/*
 * Loads the action sub menu items under one header that the logged-in user's profile allows for an
 * entity type, as a read-only list keyed by item name. GetActionSubMenuItems wraps the header GUID
 * and entity type in a criteria object and sends it through the CSLA data portal to
 * DataPortal_Fetch. The fetch calls the stored procedure GetActionSubMenuItemsforProfile, adding
 * the user, language and company-profile flag taken from CSLA's GlobalContext. Each row becomes an
 * ItemResult with ids, name, URL and a new-window flag.
 */
using System;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class ProfileActionSubMenuItemNameValueList : CPNameValueListBase<String, ProfileActionSubMenuItemNameValueList.ItemResult>
    {
        #region Factory Methods

        public static ProfileActionSubMenuItemNameValueList GetActionSubMenuItems(Guid subMenuHeaderId, String entityType)
        {
            return Csla.DataPortal.Fetch<ProfileActionSubMenuItemNameValueList>
                             (new CriteriaGetItemList(subMenuHeaderId, entityType));
         }

        #endregion

        #region Constructor

        public ProfileActionSubMenuItemNameValueList() { }

        #endregion

        #region Data Access

        #region Criteria

        /// <summary>
        /// Used to indentify what to pass back in the result set.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetItemList : CPCriteriaBase<CriteriaGetItemList>
        {
            #region Properties
            /// <summary>
            /// Both criteria values are CSLA managed fields, so they are serialized with the
            /// criteria object and read back in DataPortal_Fetch.
            /// </summary>
            internal Guid subMenuHeaderId
            {
                get { return ReadProperty<Guid>(SubMenuHeaderIdProperty); }
                set { LoadProperty<Guid>(SubMenuHeaderIdProperty, value); }
            }

            internal String EntityType
            {
                get { return ReadProperty<String>(EntityTypeProperty); }
                set { LoadProperty<String>(EntityTypeProperty, value); }
            }
            #endregion

            #region Constructors
            internal CriteriaGetItemList()
            {
                // force use of factory methods
            }

            internal CriteriaGetItemList(Guid subMenuHeaderId,String entityType)
            {
                this.subMenuHeaderId = subMenuHeaderId;
                EntityType = entityType;
            }
            #endregion

            #region Property Defs
            public static readonly PropertyInfo<Guid> SubMenuHeaderIdProperty = RegisterProperty<Guid>(c => c.subMenuHeaderId);
            public static readonly PropertyInfo<String> EntityTypeProperty = RegisterProperty<String>(c => c.EntityType);

            #endregion

        }

        /// <summary>
        /// Holds one action sub menu item.
        /// </summary>
        [Serializable]
        public class ItemResult
        {
            /// <summary>
            /// Holds one item row: HeaderId and ItemId are GUIDs, ItemURL is the link target, and
            /// LaunchInNewWindow comes straight from the row's bit column.
            /// </summary>
            public Guid HeaderId { get; set; }
            public Guid ItemId { get; set; }
            public string ItemName { get; set; }
            public string ItemURL { get; set; }
            public Boolean LaunchInNewWindow { get; set; }

            public ItemResult(Guid HeaderId, Guid ItemId, string ItemName, string ItemURL, Boolean LaunchInNewWindow)
            {
                this.HeaderId = HeaderId;
                this.ItemId = ItemId;
                this.ItemName = ItemName;
                this.ItemURL = ItemURL;
                this.LaunchInNewWindow = LaunchInNewWindow;
            }
        }

        /// <summary>
        /// Load the NameValueListBase object with the action sub menu items
        /// of the given header for the logged in user's profile.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetItemList criteria)
        {
            // Add is accepted only while IsReadOnly is false, and notifications are suppressed
            // during the load; both flags are restored after the reader closes.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand myCommand = CPUtilities.GetStoredProcCommand(db, "GetActionSubMenuItemsforProfile"))
            {
                // GlobalContext["LoggedInUser"] must hold text that parses as a GUID, or this line
                // throws before anything is read.
                db.AddInParameter(myCommand, "@ResourceId", System.Data.DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(myCommand, "@Entity", System.Data.DbType.String, criteria.EntityType);
                // Limits the items to the header chosen by the caller; the GUID is passed as
                // given, including Guid.Empty.
                db.AddInParameter(myCommand, "@HeaderId", System.Data.DbType.Guid, criteria.subMenuHeaderId);
                db.AddInParameter(myCommand, "@Lang", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                // The flag is true only when CompanyProfile, upper-cased with invariant culture,
                // equals "ITD", so "itd" gives true and "ITDX" gives false.
                db.AddInParameter(myCommand, "@ITDFlag", System.Data.DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpperInvariant() == "ITD" ? true : false);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(myCommand)))
                {
                    while (reader.Read())
                    {
                        // The item name is the key, and duplicate names give separate entries.
                        // HeaderId is read from the row rather than copied from the criteria.
                        Add(new NameValuePair
                            (reader.GetString("ItemName"),
                                 new ItemResult(reader.GetGuid("HeaderId"),
                                        reader.GetGuid("ItemId"),
                                        reader.GetString("ItemName"),
                                        reader.GetString("ItemURL"),
                                        reader.GetBoolean("LaunchInNewWindow"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
        #endregion



    }
}

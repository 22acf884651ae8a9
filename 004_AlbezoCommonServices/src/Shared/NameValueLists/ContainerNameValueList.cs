/*
 * Builds a read-only list of navigation entries keyed by Guid, where each entry is a Result
 * carrying section, item, link and display settings. GetDirectoryList asks the CSLA data portal
 * for a fetch, which runs DataPortal_Fetch. That method reads the user, language and company
 * profile from ApplicationContext.GlobalContext along with the plan-in-days server setting, runs
 * the GetDirectory stored procedure and turns each row into a Result. The list is writable only
 * while rows are being added and is made read-only again before the fetch ends. Result values can
 * only be set through its constructor, because every property setter is private.
 */
using System;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class ContainerNameValueList : CPNameValueListBase<Guid, ContainerNameValueList.Result>
    {
        #region Construction and Initialization

        /// <summary>
        /// Each call goes back to the database through the data portal and returns a new list,
        /// since nothing is cached here. Any exception raised while fetching surfaces from this
        /// call.
        /// </summary>
        public static ContainerNameValueList GetDirectoryList()
        {
            return DataPortal.Fetch<ContainerNameValueList>();
        }

        /// <summary>
        /// The data portal calls this method, not client code. Change events are switched off and
        /// the read-only flag is lifted so that Add can be called once per row, and both are
        /// restored after the loop.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            // The server settings are read once per fetch, and only PlanInDays is used, passed on
            // as @isPlanInDays.
            var serverSettingsInfo = ServerSettingsInfo.GetServerSettingsInfo(null);
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand objCommand = CPUtilities.GetStoredProcCommand(database, "GetDirectory"))
            {
                // LoggedInUser must be in the global context, and its string form must parse as a
                // Guid. A missing entry throws NullReferenceException from ToString, and a
                // malformed one throws FormatException from the Guid constructor, both before the
                // query runs.
                database.AddInParameter(objCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                database.AddInParameter(objCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"]);
                // This uses object.Equals against a literal, so the flag is true only when
                // CompanyProfile holds exactly the string "ITD" (case-sensitive). Any other value
                // gives false, and a missing entry throws NullReferenceException.
                database.AddInParameter(objCommand, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].Equals("ITD"));
                database.AddInParameter(objCommand, "@isPlanInDays", DbType.Boolean, serverSettingsInfo.PlanInDays);
                // The using blocks dispose the reader and the command even if converting a row
                // throws.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(objCommand)))
                {
                    while (reader.Read())
                    {
                        // The "id" column is read twice, once as the pair's key and once as
                        // Result.id, so the key and the entry id always agree. The "App" column
                        // becomes NavigationFor. Both render-target columns are read as bytes and
                        // cast straight to RenderTarget, so the stored numbers must match the
                        // enum's underlying values; for example, a stored 2 becomes
                        // (RenderTarget)2 whether or not a member has that value. Rows are added
                        // in the order the procedure returns them.
                        Add(new NameValuePair((reader.GetGuid("id")), new Result((reader.GetGuid("id")), reader.GetString("SectionKey"), reader.GetString("SectionName"), reader.GetInt32("SectionOrder"), reader.GetInt32("SectionItemOrder"), reader.GetString("SectionItemKey"), reader.GetString("SectionItemName"), reader.GetString("RequiredFeatures"), reader.GetString("URL"), reader.GetString("ImagePath"), reader.GetBoolean("fav"), reader.GetBoolean("LaunchInNewWindow"), reader.GetSmartDate("CreatedOn"), reader.GetString("App"), reader.GetBoolean("IsTabletEnabled"), (RenderTarget)reader.GetByte("TabletRenderTarget"), reader.GetString("TabletUri"), reader.GetBoolean("CloseNavDrawer"), (RenderTarget)reader.GetByte("RenderTarget"), reader.GetBoolean("RequiresCognos"), reader.GetBoolean("SystemDefined"), reader.GetString("Route"))));
                    }
                }
            }
            // Making the list read-only after the loop stops callers from adding or removing
            // entries. Events are turned back on only now, so the individual Add calls raised no
            // ListChanged events.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        /// <summary>
        /// Represents one directory entry. IsAdmin is derived from NavigationFor and Legacy is
        /// fixed to true, while every other value is copied unchanged from the constructor
        /// arguments.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Business Methods

            /// <summary>
            /// Leaves every property at its registered default, so Legacy and IsAdmin are false
            /// here, unlike entries built by the full constructor.
            /// </summary>
            public Result()
            {
            }

            /// <summary>
            /// Each assignment goes through a private setter that calls LoadProperty, which stores
            /// the value without running business or authorization rules. navigationFor must not be
            /// null, because Equals is called on it.
            /// </summary>
            public Result(Guid id, string sectionKey, string sectionName, int sectionOrder, int sectionItemOrder, string sectionItemKey, string sectionItemName, string requiredFeatures, string url, string imagePath, bool favourite, bool launchInNewWindow, SmartDate createdOn, string navigationFor, bool isTabletEnabled, RenderTarget tabletRenderTarget, string tabletUri, bool closeNavDrawer, RenderTarget renderTarget, bool requiresCognos, bool systemDefined, string route)
            {
                this.id = id;
                this.SectionKey = sectionKey;
                this.SectionName = sectionName;
                this.SectionOrder = sectionOrder;
                this.SectionItemOrder = sectionItemOrder;
                this.SectionItemKey = sectionItemKey;
                this.SectionItemName = sectionItemName;
                this.RequiredFeatures = requiredFeatures;
                this.URL = url;
                this.ImagePath = imagePath;
                this.Favourite = favourite;
                this.LaunchInNewWindow = launchInNewWindow;
                this.CreatedOn = createdOn;
                this.NavigationFor = navigationFor;
                // The comparison is ordinal, so exactly "SystemManager" gives true, while
                // "systemmanager" or "SystemManager " with a trailing space gives false.
                this.IsAdmin = navigationFor.Equals("SystemManager", StringComparison.Ordinal);
                // Every entry built by this constructor is marked Legacy, whatever the row
                // contains.
                this.Legacy = true;
                this.IsTabletEnabled = isTabletEnabled;
                this.TabletRenderTarget = tabletRenderTarget;
                this.TabletUri = tabletUri;
                this.CloseNavDrawer = closeNavDrawer;
                this.RenderTarget = renderTarget;
                this.RequiresCognos = requiresCognos;
                this.SystemDefined = systemDefined;
                this.Route = route;
            }

            /// <summary>
            /// Each property below follows the CSLA managed-property pattern: a static PropertyInfo
            /// registered from a property expression, a getter through GetProperty, and a private
            /// setter through LoadProperty, so only code inside Result can change a value.
            /// </summary>
            public static readonly PropertyInfo<bool> CloseNavDrawerProperty = RegisterProperty<bool>(c => c.CloseNavDrawer);
            public bool CloseNavDrawer
            {
                get { return GetProperty(CloseNavDrawerProperty); }
                private set { LoadProperty(CloseNavDrawerProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
            public SmartDate CreatedOn
            {
                get { return GetProperty(CreatedOnProperty); }
                private set { LoadProperty(CreatedOnProperty, value); }
            }

            public static readonly PropertyInfo<bool> FavouriteProperty = RegisterProperty<bool>(c => c.Favourite);
            public bool Favourite
            {
                get { return GetProperty(FavouriteProperty); }
                private set { LoadProperty(FavouriteProperty, value); }
            }

            /// <summary>
            /// The lambda c =&gt; c.id ties the registration to this lower-case property name, so
            /// renaming the property also changes the registered name.
            /// </summary>
            public static readonly PropertyInfo<Guid> idProperty = RegisterProperty<Guid>(c => c.id);
            public Guid id
            {
                get { return GetProperty(idProperty); }
                private set { LoadProperty(idProperty, value); }
            }

            public static readonly PropertyInfo<string> ImagePathProperty = RegisterProperty<string>(c => c.ImagePath);
            public string ImagePath
            {
                get { return GetProperty(ImagePathProperty); }
                private set { LoadProperty(ImagePathProperty, value); }
            }

            /// <summary>
            /// This value is not read from the database; the constructor computes it from
            /// NavigationFor.
            /// </summary>
            public static readonly PropertyInfo<bool> IsAdminProperty = RegisterProperty<bool>(c => c.IsAdmin);
            public bool IsAdmin
            {
                get { return GetProperty(IsAdminProperty); }
                private set { LoadProperty(IsAdminProperty, value); }
            }

            public static readonly PropertyInfo<bool> IsTabletEnabledProperty = RegisterProperty<bool>(c => c.IsTabletEnabled);
            public bool IsTabletEnabled
            {
                get { return GetProperty(IsTabletEnabledProperty); }
                private set { LoadProperty(IsTabletEnabledProperty, value); }
            }

            public static readonly PropertyInfo<bool> LaunchInNewWindowProperty = RegisterProperty<bool>(c => c.LaunchInNewWindow);
            public bool LaunchInNewWindow
            {
                get { return GetProperty(LaunchInNewWindowProperty); }
                private set { LoadProperty(LaunchInNewWindowProperty, value); }
            }

            /// <summary>
            /// Set to true by the full constructor and left false by the parameterless one.
            /// </summary>
            public static readonly PropertyInfo<bool> LegacyProperty = RegisterProperty<bool>(c => c.Legacy);
            public bool Legacy
            {
                get { return GetProperty(LegacyProperty); }
                private set { LoadProperty(LegacyProperty, value); }
            }

            /// <summary>
            /// Holds the value of the "App" column, and IsAdmin is derived from it.
            /// </summary>
            public static readonly PropertyInfo<string> NavigationForProperty = RegisterProperty<string>(c => c.NavigationFor);
            public string NavigationFor
            {
                get { return GetProperty(NavigationForProperty); }
                private set { LoadProperty(NavigationForProperty, value); }
            }

            /// <summary>
            /// Cast from a byte column, as is TabletRenderTarget, so its value depends on
            /// RenderTarget's numeric layout.
            /// </summary>
            public static readonly PropertyInfo<RenderTarget> RenderTargetProperty = RegisterProperty<RenderTarget>(c => c.RenderTarget);
            public RenderTarget RenderTarget
            {
                get { return GetProperty(RenderTargetProperty); }
                private set { LoadProperty(RenderTargetProperty, value); }
            }

            public static readonly PropertyInfo<string> RequiredFeaturesProperty = RegisterProperty<string>(c => c.RequiredFeatures);
            public string RequiredFeatures
            {
                get { return GetProperty(RequiredFeaturesProperty); }
                private set { LoadProperty(RequiredFeaturesProperty, value); }
            }

            public static readonly PropertyInfo<bool> RequiresCognosProperty = RegisterProperty<bool>(c => c.RequiresCognos);
            public bool RequiresCognos
            {
                get { return GetProperty(RequiresCognosProperty); }
                private set { LoadProperty(RequiresCognosProperty, value); }
            }

            public static readonly PropertyInfo<string> RouteProperty = RegisterProperty<string>(c => c.Route);
            public string Route
            {
                get { return GetProperty(RouteProperty); }
                private set{ LoadProperty(RouteProperty, value); }
            }

            public static readonly PropertyInfo<string> SectionItemKeyProperty = RegisterProperty<string>(c => c.SectionItemKey);
            public string SectionItemKey
            {
                get { return GetProperty(SectionItemKeyProperty); }
                private set { LoadProperty(SectionItemKeyProperty, value); }
            }

            public static readonly PropertyInfo<string> SectionItemNameProperty = RegisterProperty<string>(c => c.SectionItemName);
            public string SectionItemName
            {
                get { return GetProperty(SectionItemNameProperty); }
                private set { LoadProperty(SectionItemNameProperty, value); }
            }

            public static readonly PropertyInfo<int> SectionItemOrderProperty = RegisterProperty<int>(c => c.SectionItemOrder);
            public int SectionItemOrder
            {
                get { return GetProperty(SectionItemOrderProperty); }
                private set { LoadProperty(SectionItemOrderProperty, value); }
            }

            public static readonly PropertyInfo<string> SectionKeyProperty = RegisterProperty<string>(c => c.SectionKey);
            public string SectionKey
            {
                get { return GetProperty(SectionKeyProperty); }
                private set { LoadProperty(SectionKeyProperty, value); }
            }

            public static readonly PropertyInfo<string> SectionNameProperty = RegisterProperty<string>(c => c.SectionName);
            public string SectionName
            {
                get { return GetProperty(SectionNameProperty); }
                private set { LoadProperty(SectionNameProperty, value); }
            }

            public static readonly PropertyInfo<int> SectionOrderProperty = RegisterProperty<int>(c => c.SectionOrder);
            public int SectionOrder
            {
                get { return GetProperty(SectionOrderProperty); }
                private set { LoadProperty(SectionOrderProperty, value); }
            }

            public static readonly PropertyInfo<bool> SystemDefinedProperty = RegisterProperty<bool>(c => c.SystemDefined);
            public bool SystemDefined
            {
                get { return GetProperty(SystemDefinedProperty); }
                private set { LoadProperty(SystemDefinedProperty, value); }
            }

            /// <summary>
            /// The tablet counterpart of RenderTarget, stored independently, so the two can differ
            /// for the same entry.
            /// </summary>
            public static readonly PropertyInfo<RenderTarget> TabletRenderTargetProperty = RegisterProperty<RenderTarget>(c => c.TabletRenderTarget);
            public RenderTarget TabletRenderTarget
            {
                get { return GetProperty(TabletRenderTargetProperty); }
                private set { LoadProperty(TabletRenderTargetProperty, value); }
            }

            public static readonly PropertyInfo<string> TabletUriProperty = RegisterProperty<string>(c => c.TabletUri);
            public string TabletUri
            {
                get { return GetProperty(TabletUriProperty); }
                private set { LoadProperty(TabletUriProperty, value); }
            }

            /// <summary>
            /// URL, TabletUri and Route come from separate columns and are stored as they are;
            /// nothing in this class chooses between them.
            /// </summary>
            public static readonly PropertyInfo<string> URLProperty = RegisterProperty<string>(c => c.URL);
            public string URL
            {
                get { return GetProperty(URLProperty); }
                private set { LoadProperty(URLProperty, value); }
            }

            #endregion
        }
    }
}

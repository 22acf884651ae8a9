// FILE:          Shared/NameValueLists/Engagements/EngagementsNameValueList.cs
// ROOT:          Albezo.CommonServices.Shared.NameValueLists
// CLASS:         EngagementsNameValueList
// INHERITS:      CPNameValueListBase<Guid, string>

using System;
using System.Data;
using System.Data.SqlClient;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    #region EngagementsNameValueList Class

    /// <summary>
    /// Loads engagement id and display-name pairs for type-ahead lookups through the CSLA data
    /// portal. Each search factory wraps its arguments in a criteria object, and DataPortal.Fetch
    /// runs the DataPortal_Fetch overload for that criteria type. The overload reads the
    /// alternate-name separator from the ServerSettingsInfo entry in the CSLA GlobalContext, builds
    /// a parameterised SQL query and adds one pair per row, keyed by EngagementId. The
    /// GlobalContext must hold that entry before either search runs. Both searches return up to
    /// MaxRecords + 1 rows.
    /// </summary>
    [Serializable()]
    public class EngagementsNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Factory Methods
        public static EngagementsNameValueList GetList()
        {
            return DataPortal.Fetch<EngagementsNameValueList>();
        }

        /// <summary>
        /// The resource id drives the access check. The given engagement is left out of the
        /// results, and so are engagements recorded as its children. searchString is matched
        /// unchanged as a LIKE pattern against Name and AlternateName.
        /// </summary>
        public static EngagementsNameValueList GetAssociatedEngagementsByInputLetter(Guid resourceId, Guid engagementId, string searchString, short maxRecords)
        {
            return DataPortal.Fetch<EngagementsNameValueList>(new CriteriaGetAssociatedEngagementsByInputLetter(resourceId, engagementId, searchString, maxRecords));
        }

        /// <summary>
        /// Returns engagements
        /// </summary>
        /// <param name="resourceId">Lookup engagement only for PE, acl exclude engagements that the resource is restricted from recording time agaisnt.</param>
        /// <param name="sourceEngagementId">Filter to engagements that apply to the same billing office as the Source -optional</param>
        public static EngagementsNameValueList GetEngagementsForBudget(Guid resourceId, Guid customerId, string sourceEngagementId, string searchString, short maxRecords)
        {
            // sourceEngagementId is text. When it is non-empty the fetch parses it into a Guid, so
            // a non-GUID string throws a FormatException there.
            return DataPortal.Fetch<EngagementsNameValueList>(new CriteriaGetBudgetEngagementsByInputLetter(resourceId, customerId, sourceEngagementId, searchString, maxRecords));
        }
        #endregion

        #region DataAccess

        #region DataPortal_Fetch
        /// <summary>
        /// Unlocks the list and silences change events while loading, then relocks it after the
        /// reader is drained, in the same way as the status lists.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetAssociatedEngagementsByInputLetter criteria)
        {
            // Read before the query because its separator becomes the @NameSep parameter.
            var info = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
            
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var comText = new StringBuilder();
            // The display name joins Name, the separator and the trimmed AlternateName only when
            // the alternate name is not blank after trimming and the separator is non-empty. For
            // Name 'Audit', AlternateName '  Tax' and separator ' / ' the result is 'Audit / Tax'.
            // A blank alternate name or an empty separator leaves just 'Audit'. A NULL separator
            // also falls to ELSE, because NULL <> '' is not true.
            comText.Append("SELECT DISTINCT top (@MaxRecords)  EngagementId AS EngagementId, ");
            comText.Append("    CASE  ");
            comText.Append("        WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 ");
            comText.Append("            AND @NameSep <> '' THEN Name ");
            comText.Append("                                + @NameSep ");
            comText.Append("                                + Ltrim(AlternateName) ");
            comText.Append("    ELSE Name ");
            comText.Append("    END Name ");
            comText.Append("FROM Engagement WITH (NOLOCK)  ");
            // The table function is evaluated for each engagement row, and only rows where it
            // reports Accessible = 1 for @ResourceId are kept.
            comText.Append(" CROSS APPLY  FT_AccessCheckResourceToEngagement (@ResourceId,EngagementId) f ");
            comText.Append(" WHERE deleted=0x0 AND ");
            comText.Append("f.Accessible = 0x1 AND ");
            comText.Append(" MainEngagementID='{00000000-0000-0000-0000-000000000000}' ");

            //exclude already related engagements (parent and child)
            comText.Append(" AND EngagementId NOT IN (select ChildEngagementID from EngagementRelation where parentEngagementId = @EngagementId) ");

            //exclude the engagement itself
            comText.Append(" AND EngagementId <> @EngagementId ");

            // Both name columns use the same pattern with '|' as the escape character, and a row
            // matches when either column does. A NULL AlternateName simply fails its half of the
            // OR.
            comText.Append(" AND (Name LIKE @Name ESCAPE '|'  ");
            comText.Append("OR AlternateName LIKE @Name ESCAPE '|') ORDER BY name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, comText.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, info.AlternateNameSeparator);
                // MaxRecords is a short, but the + 1 is done in int arithmetic, so even
                // short.MaxValue (32767) becomes 32768 without wrapping. A caller asking for 20
                // rows can receive 21.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, (criteria.MaxRecords + 1));

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Keys are engagement Guids and values are the composed display names.
                        // DISTINCT collapses duplicate rows for one engagement, such as several
                        // rows from the access-check function, into a single pair.
                        Add(new NameValuePair(dr.GetGuid("EngagementId"), dr.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Unlike the associated search, this one uses no relation table. It limits rows to one
        /// customer, to billing offices the resource may access, and to engagements available to
        /// all or listed for the resource.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBudgetEngagementsByInputLetter criteria)
        {
            var info = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            var sql = "";

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var comText = new StringBuilder();
            comText.Append("SELECT DISTINCT top (@MaxRecords)  e.EngagementId AS EngagementId, ");
            comText.Append("    CASE  ");
            comText.Append("        WHEN Len(Ltrim(Isnull(e.AlternateName,''))) > 0 ");
            comText.Append("            AND @NameSep <> '' THEN e.Name ");
            comText.Append("                                + @NameSep ");
            comText.Append("                                + Ltrim(e.AlternateName) ");
            comText.Append("    ELSE e.Name ");
            comText.Append("    END Name ");
            comText.Append("FROM Engagement e WITH (NOLOCK)  ");
            comText.Append("WHERE e.CustomerId = @CustomerId AND e.Deleted=0x0 ");
            // The scalar access function is called per row with 0 as its third argument, and only
            // rows where it returns 1 are kept.
            comText.Append("AND dbo.F_AccessCheckBillingOffice(@ResourceId, e.BillingOfficeId, 0) = 0x1 ");
            comText.Append("AND e.MainEngagementID='{00000000-0000-0000-0000-000000000000}' ");
            // This clause and the @SourceEngagementId parameter below are guarded by the same
            // IsNullOrEmpty test and must change together. If the clause is added without the
            // parameter, the query refers to an undeclared variable and fails.
            if (!string.IsNullOrEmpty(criteria.SourceEngagementId))
            {
                // Keeps only engagements in the same billing office as the source engagement. If
                // the source id matches no engagement, EXISTS is false for every row and the list
                // comes back empty.
                comText.Append("AND EXISTS(SELECT EngagementId FROM Engagement WITH (NOLOCK) WHERE EngagementId=@SourceEngagementId AND BillingOfficeId=e.BillingOfficeId) ");
            }
            // An engagement passes when AvailableToAll is set or when EngagementAvailableTo lists
            // this resource for it.
            comText.Append("AND (e.AvailableToAll = 0x1 OR e.EngagementId IN (SELECT EngagementId FROM EngagementAvailableTo WITH (NOLOCK) WHERE ResourceId = @ResourceId)) ");
            comText.Append("AND (e.Name LIKE @Name ESCAPE '|'  ");
            comText.Append("OR e.AlternateName LIKE @Name ESCAPE '|') ORDER BY name");
            sql = comText.ToString();

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                if (!string.IsNullOrEmpty(criteria.SourceEngagementId))
                {
                    // new Guid parses the text here, so a malformed id fails before the query is
                    // sent.
                    db.AddInParameter(cmd, "@SourceEngagementId", DbType.Guid, new System.Guid(criteria.SourceEngagementId));
                }
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, info.AlternateNameSeparator);
                // Uses the same one-extra-row limit as the associated search, again computed in
                // int arithmetic.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, (criteria.MaxRecords + 1));

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("EngagementId"), dr.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #endregion

        #region CriteriaGetAssociatedEngagementsByInputLetter Class

        /// <summary>
        /// Criteria for the associated-engagement search. Its type selects the matching
        /// DataPortal_Fetch overload, and it is serializable so it can travel to a remote data
        /// portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAssociatedEngagementsByInputLetter : CPCriteriaBase<CriteriaGetAssociatedEngagementsByInputLetter>
        {
            #region Properties               

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// As a short, the requested limit cannot exceed 32767; the + 1 is added only when the
            /// SQL parameter is built.
            /// </summary>
            public static readonly PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Constructors
            internal CriteriaGetAssociatedEngagementsByInputLetter() { }

            internal CriteriaGetAssociatedEngagementsByInputLetter(Guid resourceId, Guid engagementId, string searchString, short maxRecords)
            {
                ResourceId = resourceId;
                EngagementId = engagementId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
            #endregion

        } //criteria

        /// <summary>
        /// Criteria for the budget search. SourceEngagementId is kept as a string so that null or
        /// empty means no source-office filter.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBudgetEngagementsByInputLetter : CPCriteriaBase<CriteriaGetBudgetEngagementsByInputLetter>
        {
            #region Properties               

			internal static PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            internal System.Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

			internal static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

			internal static PropertyInfo<string> SourceEngagementIdProperty = RegisterProperty<string>(c => c.SourceEngagementId);
            internal string SourceEngagementId
            {
                get { return ReadProperty(SourceEngagementIdProperty); }
                set { LoadProperty(SourceEngagementIdProperty, value); }
            }

			internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

			internal static PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);
            internal short MaxRecords
            {
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Constructors
            internal CriteriaGetBudgetEngagementsByInputLetter() { }

			/// <summary>
			/// Parameter order is resource then customer, matching the call in
			/// GetEngagementsForBudget. Both are Guids, so swapping them still compiles but fetches
			/// the wrong rows.
			/// </summary>
			internal CriteriaGetBudgetEngagementsByInputLetter(System.Guid resourceId, System.Guid customerId, string sourceEngagementId, string searchString, short maxRecords)
            {
                this.CustomerId = customerId;
                this.ResourceId = resourceId;
                this.SourceEngagementId = sourceEngagementId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
            #endregion

        } //criteria

        public EngagementsNameValueList() { }
        #endregion
    }
    #endregion
}

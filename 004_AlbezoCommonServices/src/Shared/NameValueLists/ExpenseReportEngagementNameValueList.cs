/*
 * Loads a read-only list of the engagements, with their customers, on which a resource has open
 * expenses, meaning expenses that are editable and not yet in an expense report; the list is keyed
 * by the engagement id as a string. GetList with only a resource id sends a criteria whose
 * MaxRecords is 0 and whose SearchString is never set, while the overload with search text and a
 * row cap sends all three values. DataPortal.Fetch hands that criteria to DataPortal_Fetch, which
 * picks one of two SQL texts, binds the parameters, adds one ResultEngagement per row and then
 * locks the list. Alternate names come back already prefixed with the server's separator, or as an
 * empty string.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Text;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;
    using Albezo.CommonServices.Security;

    /// <summary>
    /// Each value describes one engagement together with the customer recorded on the expense rows
    /// that reference it.
    /// </summary>
    [Serializable()]
    public class ExpenseReportEngagementNameValueList : CPNameValueListBase<string, ExpenseReportEngagementNameValueList.ResultEngagement>
    {
        #region Business Methods

        #region Factory Methods

        #region GetList

        public static ExpenseReportEngagementNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<ExpenseReportEngagementNameValueList>(new CriteriaGetExpenseReportEngagement(resourceId));
        }

        /// <summary>
        /// searchString is matched as a substring of the engagement name, with '|' as the LIKE
        /// escape character, and maxRecords caps the row count; passing 0 together with a non-empty
        /// search returns nothing, because TOP (0) yields no rows.
        /// </summary>
        public static ExpenseReportEngagementNameValueList GetList(Guid resourceId, string searchString, Int16 maxRecords)
        {
            return DataPortal.Fetch<ExpenseReportEngagementNameValueList>(new CriteriaGetExpenseReportEngagement(resourceId, searchString, maxRecords));
        }

        #endregion

        #endregion

        #endregion

        #region Data Access

        #region Criteria

        /// <summary>
        /// Holds its values in CSLA managed properties registered through PropertyInfo fields, not
        /// in plain fields like the other criteria classes.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetExpenseReportEngagement : CPCriteriaBase<CriteriaGetExpenseReportEngagement>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty
               = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            /// <summary>
            /// SearchString and MaxRecords keep their registered defaults when the one-argument
            /// constructor is used; the fetch reads both of them to choose its query.
            /// </summary>
            internal static PropertyInfo<string> SearchStringProperty =
                RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            internal static PropertyInfo<Int16> MaxRecordsProperty =
                RegisterProperty<Int16>(c => c.MaxRecords);
            internal Int16 MaxRecords
            {
                get { return ReadProperty<Int16>(MaxRecordsProperty); }
                set { LoadProperty<Int16>(MaxRecordsProperty, value); }
            }

            internal CriteriaGetExpenseReportEngagement() { }

            internal CriteriaGetExpenseReportEngagement(Guid resourceId)
            {
                ResourceId = resourceId;
            }

            internal CriteriaGetExpenseReportEngagement(Guid resourceId, string searchString, Int16 maxRecords)
            {
                ResourceId = resourceId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        #endregion

        #region DataPortal Fetch

        #region DataPortal_Fetch Criteria (CriteriaGetExpenseReportEngagement)

        /// <summary>
        /// A single command variable is assigned in either branch, and the using block after the
        /// branches disposes it.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseReportEngagement criteria)
        {
            //disable list changed events while it loads
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            DbCommand cmd;

            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandText = new StringBuilder(795);

            // The unfiltered query runs only when MaxRecords is 0 and SearchString is empty.
            // Examples: (0, "") returns all engagements; (10, "") runs the filtered query with
            // LIKE '%%', which matches any non-null name, capped at 10 rows; (0, "abc") runs TOP
            // (0) and returns no rows.
            if (criteria.MaxRecords == 0 && criteria.SearchString.Length == 0)
            {
                commandText.Append("SELECT 	DISTINCT ");
                commandText.Append("		en.EngagementId ");
                commandText.Append("        , c.CustomerId ");
                commandText.Append("		, c.Name 'CustomerName' ");
                // The alternate-name columns prepend ServerSettings.AlternateNameSeparator only
                // when an alternate name exists, so a caller can append the value straight after
                // the main name; a missing alternate name becomes ''.
                commandText.Append("		, case ");
                commandText.Append("			when isNull(c.AlternateName, '') <> '' then ");
                commandText.Append("				ss.AlternateNameSeparator + c.AlternateName ");
                commandText.Append("			else ");
                commandText.Append("				'' ");
                commandText.Append("		end	'CustomerAlternateName' ");
                commandText.Append("		, en.Name 'EngagementName' ");
                commandText.Append("		, case ");
                commandText.Append("			when isNull(en.AlternateName, '') <> '' then ");
                commandText.Append("				ss.AlternateNameSeparator + en.AlternateName ");
                commandText.Append("			else ");
                commandText.Append("				'' ");
                commandText.Append("		end	'EngagementAlternateName' ");
                // Expense drives the query: an engagement appears only if the resource has at
                // least one editable expense outside any report, and DISTINCT collapses the many
                // expense rows for one engagement and customer into one row.
                commandText.Append("FROM 	Expense e WITH (NOLOCK) ");
                commandText.Append("		INNER JOIN Engagement en WITH (NOLOCK) ON e.EngagementId = en.EngagementId ");
                commandText.Append("		INNER JOIN Customer c WITH (NOLOCK) ON e.CustomerId = C.CustomerId ");
                commandText.Append("		CROSS JOIN ServerSettings ss WITH (NOLOCK)");
                commandText.Append("WHERE 	e.Editable = 0x1 ");
                commandText.Append("		AND e.ExpenseReportId IS NULL ");
                commandText.Append("		AND e.ResourceId = @ResourceId ");
                // The ORDER BY uses the column aliases, sorting by engagement name and then by its
                // prefixed alternate name.
                commandText.Append("ORDER BY EngagementName, EngagementAlternateName ");

                cmd = CPUtilities.GetSqlStringCommand(database, commandText.ToString());
                database.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
            }
            else
            {
                // The cap is bound as a parameter, not concatenated. DISTINCT is applied before
                // TOP, so the cap counts distinct result rows, taken in ORDER BY order.
                commandText.Append("SELECT DISTINCT top (@MaxRecords)");
                commandText.Append("		en.EngagementId ");
                commandText.Append("        , c.CustomerId ");
                commandText.Append("		, c.Name 'CustomerName' ");
                commandText.Append("		, case ");
                commandText.Append("			when isNull(c.AlternateName, '') <> '' then ");
                commandText.Append("				ss.AlternateNameSeparator + c.AlternateName ");
                commandText.Append("			else ");
                commandText.Append("				'' ");
                commandText.Append("		end	'CustomerAlternateName' ");
                commandText.Append("		, en.Name 'EngagementName' ");
                commandText.Append("		, case ");
                commandText.Append("			when isNull(en.AlternateName, '') <> '' then ");
                commandText.Append("				ss.AlternateNameSeparator + en.AlternateName ");
                commandText.Append("			else ");
                commandText.Append("				'' ");
                commandText.Append("		end	'EngagementAlternateName' ");
                commandText.Append("FROM 	Expense e WITH (NOLOCK) ");
                commandText.Append("		INNER JOIN Engagement en WITH (NOLOCK) ON e.EngagementId = en.EngagementId ");
                commandText.Append("		INNER JOIN Customer c WITH (NOLOCK) ON e.CustomerId = C.CustomerId ");
                commandText.Append("		CROSS JOIN ServerSettings ss WITH (NOLOCK)");
                commandText.Append("WHERE 	e.Editable = 0x1 ");
                commandText.Append("		AND e.ExpenseReportId IS NULL ");
                commandText.Append("		AND e.ResourceId = @ResourceId ");
                // The search text is bound as a parameter and wrapped in % on the server, so a '%'
                // or '_' in the text acts as a wildcard unless the caller prefixes it with '|'.
                commandText.Append("        AND en.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                commandText.Append("ORDER BY EngagementName, EngagementAlternateName ");

                cmd = CPUtilities.GetSqlStringCommand(database, commandText.ToString());
                // The Int16 cap is passed as an Int32 parameter.
                database.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                database.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

            }
            // Disposes whichever command the branch above created.
            using (cmd)
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The key and ResultEngagement.EngagementId hold the same id, and rows are
                        // added in the query's name order, which becomes the list order.
                        this.Add(new NameValuePair(dr.GetGuid("EngagementId").ToString(),
                            new ResultEngagement(dr.GetString("EngagementName"), dr.GetString("EngagementAlternateName"), dr.GetString("CustomerName"), dr.GetString("CustomerAlternateName"), dr.GetGuid("CustomerId"), dr.GetGuid("EngagementId"))));
                    }
                }
            }

            //set the list back to raise events
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #endregion

        #endregion

        #region Nested Class

        /// <summary>
        /// Read-only item for one engagement row, filled through the value constructor during the
        /// fetch.
        /// </summary>
        [Serializable()]
        public class ResultEngagement : CPReadOnlyBase<ResultEngagement>
        {

            #region Public Methods

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public Guid EngagementId
            {
                get 
                {
                    return ReadProperty<Guid>(EngagementIdProperty);
                }
                set 
                {
                    LoadProperty<Guid>(EngagementIdProperty, value);
                }
            }

            public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);
            public string EngagementName
            {
                get 
                {
                    return this.ReadProperty<string>(EngagementNameProperty);
                }
                set 
                {
                    this.LoadProperty<string>(EngagementNameProperty, value);
                }
            }

            public static readonly PropertyInfo<string> EngagementAlternateNameProperty = RegisterProperty<string>(c => c.EngagementAlternateName);
            public string EngagementAlternateName
            {
                get 
                {
                    return this.ReadProperty<string>(EngagementAlternateNameProperty);
                }
                set 
                {
                    this.LoadProperty<string>(EngagementAlternateNameProperty, value);
                }
            }

            public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
            public string CustomerName
            {
                get 
                {
                    return this.ReadProperty<string>(CustomerNameProperty);
                }
                set 
                {
                    this.LoadProperty<string>(CustomerNameProperty, value);
                }
            }

            public static readonly PropertyInfo<string> CustomerAlternateNameProperty = RegisterProperty<string>(c => c.CustomerAlternateName);
            public string CustomerAlternateName
            {
                get 
                {
                    return this.ReadProperty<string>(CustomerAlternateNameProperty);
                }
                set 
                {
                    this.LoadProperty<string>(CustomerAlternateNameProperty, value);
                }
            }

            /// <summary>
            /// Unlike the other properties, CustomerId is read with GetProperty, which applies CSLA
            /// read authorization, and its setter is private, so only code in this class can assign
            /// it.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public Guid CustomerId
            {
                get { return GetProperty<Guid>(CustomerIdProperty); }
                private set { LoadProperty<Guid>(CustomerIdProperty, value); }
            }
            #endregion

            #region Constructors

            #region Factory Constructor

            public ResultEngagement() { }

            #endregion

            #region Value Set Constructor

            /// <summary>
            /// The parameter names match the property names, so the this. prefix is what directs
            /// each assignment to the property rather than back to the parameter. The argument
            /// order differs from the SELECT order: EngagementName comes first and EngagementId
            /// last.
            /// </summary>
            public ResultEngagement(string EngagementName, string EngagementAlternateName, string CustomerName, string CustomerAlternateName, Guid CustomerId, Guid EngagementId)
            {
                this.EngagementName = EngagementName;
                this.CustomerName = CustomerName;
                this.CustomerAlternateName = CustomerAlternateName;
                this.EngagementAlternateName = EngagementAlternateName;
                this.CustomerId = CustomerId;
                this.EngagementId = EngagementId;
            }

            #endregion

            #endregion

        }

        #endregion

    }
}

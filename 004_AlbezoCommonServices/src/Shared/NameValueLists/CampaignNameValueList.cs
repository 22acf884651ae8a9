/*
 * Loads read-only lists of campaigns keyed by CampaignId, where each value is a CampaignResult
 * holding the id, the campaign name and its category name. Each static factory passes a different
 * criteria object, or none, to DataPortal.Fetch. CSLA then runs the DataPortal_Fetch overload
 * whose parameter type matches. That overload runs a SQL query joining Campaign to
 * CampaignCategory and adds one pair per row. Each fetch unlocks the list and silences change
 * events while filling it, then restores both, so callers get a list they cannot edit.
 */
using System;
using Csla;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using System.ComponentModel;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class CampaignNameValueList : CPNameValueListBase<Guid, CampaignNameValueList.CampaignResult>
    {
        #region built in fetch methods
        public static CampaignNameValueList GetAllCampaigns()
        {
            // With no criteria the data portal calls the parameterless DataPortal_Fetch, which
            // returns every campaign whose Deleted flag is 0x0, sorted by name.
            return DataPortal.Fetch<CampaignNameValueList>();
        }
        /// <summary>
        /// Build the list of Campaigns suitable for use with Opportunities
        /// </summary>
        public static CampaignNameValueList GetOpportunityCampaigns(Guid campaignId)
        {
            // The id is wrapped in CriteriaGetOpportunityCampaigns, so the result also contains
            // that one campaign even when its Deleted flag is set; Guid.Empty or an id that
            // matches nothing yields just the plain non-deleted list.
            return DataPortal.Fetch<CampaignNameValueList>(new CriteriaGetOpportunityCampaigns(campaignId));
        }
        /// <summary>
        /// This method is a dynamic fetch that uses the string passed in to
        /// perform a "LIKE" operation against the Campaign database
        /// </summary>
        public static CampaignNameValueList GetOpportunityCampaignsByInputLetter(string searchString, int maxRecords)
        {
            // searchString is bound unchanged as the LIKE pattern, so the caller must supply any
            // wildcards and escape a literal %, _ or [ with '|'; maxRecords caps the result at
            // maxRecords + 1 rows.
            return DataPortal.Fetch<CampaignNameValueList>(new CriteriaGetOpportunityCampaignsByInputLetter(searchString, maxRecords));
        }
        #endregion built in fetch methods
        #region data portal method
        protected void DataPortal_Fetch()
        {
            // The read-only lock is lifted so Add is allowed, and events are turned off so bound
            // controls are not notified once per row; both settings are restored after the loop.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlStatement = new StringBuilder();
            sqlStatement.Append("SELECT C.CampaignId, C.Name, CC.Name Category ");
            sqlStatement.Append("FROM Campaign C WITH (NOLOCK) ");
            sqlStatement.Append("INNER JOIN CampaignCategory CC WITH (NOLOCK) ON C.CampaignCategoryid = CC.CampaignCategoryId ");
            sqlStatement.Append("WHERE C.Deleted = 0x0 ");
            sqlStatement.Append("ORDER BY C.Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, sqlStatement.ToString()))
            {
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
                        // CampaignId is read twice, once as the pair's key and once inside the
                        // CampaignResult value, so the key and value.CampaignId are always equal.
                        Add(new NameValuePair(dataReader.GetGuid("CampaignId"),
                                                       new CampaignNameValueList.CampaignResult(
                                                           dataReader.GetGuid("CampaignId"),
                                                           dataReader.GetString("Name"),
                                                           dataReader.GetString("Category"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        protected void DataPortal_Fetch(CriteriaGetOpportunityCampaigns criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlStatement = new StringBuilder();
            sqlStatement.Append("SELECT C.CampaignId, C.Name, CC.Name Category ");
            sqlStatement.Append("FROM Campaign C WITH (NOLOCK) ");
            sqlStatement.Append("INNER JOIN CampaignCategory CC WITH (NOLOCK) ON C.CampaignCategoryid = CC.CampaignCategoryId ");
            sqlStatement.Append("WHERE C.Deleted = 0x0 ");
            // UNION drops duplicate rows, so a non-deleted campaign matching @CampaignId appears
            // only once; the second branch has no Deleted filter and tests the id in the join
            // condition, which is how a flagged campaign still comes back.
            sqlStatement.Append("UNION ");
            sqlStatement.Append("SELECT C.CampaignId, C.Name, CC.Name Category ");
            sqlStatement.Append("FROM Campaign C WITH (NOLOCK) ");
            sqlStatement.Append("INNER JOIN CampaignCategory CC WITH (NOLOCK) ON C.CampaignCategoryid = CC.CampaignCategoryId ");
            sqlStatement.Append("AND C.CampaignId = @CampaignId ");
            // In a UNION the ORDER BY sorts the combined result, so the extra campaign lands in
            // name order rather than at the end.
            sqlStatement.Append("ORDER BY C.Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, sqlStatement.ToString()))
            {
                database.AddInParameter(cmd, "@CampaignId", DbType.Guid, criteria.CampaignId);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {

                        Add(new NameValuePair(dataReader.GetGuid("CampaignId"),
                                                       new CampaignNameValueList.CampaignResult(
                                                           dataReader.GetGuid("CampaignId"),
                                                           dataReader.GetString("Name"),
                                                           dataReader.GetString("Category"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
		
        /// <summary>
        /// Begin to build a list depending on the criteria setting above
        /// we are going to search for any value matching the input from the user
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetOpportunityCampaignsByInputLetter criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sqlStatement = new StringBuilder();

            // One more row than MaxRecords is requested: with MaxRecords 10 up to 11 rows come
            // back, and an 11th row tells the caller that more matches exist than were asked for.
            // There is no ORDER BY, so which matching rows fill the cap is not determined by name.
            sqlStatement.Append("SELECT TOP ( @MaxRecords + 1 ) C.CampaignId, C.Name, CC.Name Category ");
            sqlStatement.Append("FROM    Campaign C WITH (NOLOCK) ");
            sqlStatement.Append("INNER JOIN CampaignCategory CC WITH (NOLOCK) ON C.CampaignCategoryid = CC.CampaignCategoryId ");
            sqlStatement.Append("WHERE   C.Deleted = 0x0 ");
            // '|' is the escape character, so a pattern such as 'A|%%' matches names beginning
            // with a literal 'A%'.
            sqlStatement.Append("        AND C.Name LIKE @SearchString ESCAPE '|'  ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(database, sqlStatement.ToString()))
            {
                database.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                database.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
                        Add(new NameValuePair(dataReader.GetGuid("CampaignId"),
                                                       new CampaignNameValueList.CampaignResult(
                                                           dataReader.GetGuid("CampaignId"),
                                                           dataReader.GetString("Name"),
                                                           dataReader.GetString("Category"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion data portal method
        #region Criteria
        /// <summary>
        /// Carries the one campaign id that must be included even if flagged deleted; it is
        /// Serializable because the data portal may serialize criteria when sending the fetch
        /// request.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunityCampaigns : CPCriteriaBase<CriteriaGetOpportunityCampaigns>
        {
            /// <summary>
            /// Registered as a CSLA managed property; the setter uses LoadProperty, which stores
            /// the value without authorization checks or business rules.
            /// </summary>
            public static readonly PropertyInfo<Guid> CampaignIdProperty = RegisterProperty<Guid>(c => c.CampaignId);
            internal Guid CampaignId
            {
                get { return ReadProperty(CampaignIdProperty); }
                set { LoadProperty(CampaignIdProperty, value); }
            }
            internal CriteriaGetOpportunityCampaigns()
            {
                /* default ctor for DP */
            }
            internal CriteriaGetOpportunityCampaigns(Guid campaignId)
            {
                CampaignId = campaignId;
            }
        }
        
        [Serializable()]
        protected internal class CriteriaGetOpportunityCampaignsByInputLetter : CPCriteriaBase<CriteriaGetOpportunityCampaignsByInputLetter>
        {
            /// <summary>
            /// Holds the raw LIKE pattern, escapes and wildcards included, exactly as the caller
            /// passed it.
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            
            internal CriteriaGetOpportunityCampaignsByInputLetter()
            {
                /* default ctor for DP */
            }
            internal CriteriaGetOpportunityCampaignsByInputLetter(string searchString, int maxRecords)
            {
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        #endregion Criteria
        /// <summary>
        /// The value half of each pair: a plain holder for one campaign row, marked Serializable so
        /// it can travel inside the list through the data portal.
        /// </summary>
        [Serializable()]
        public class CampaignResult
        {
            public Guid CampaignId { get; set; }
            public string Name { get; set; }
            public string Category { get; set; }
            public CampaignResult(Guid campaignId, string name, string category)
            {
                this.CampaignId = campaignId;
                this.Name = name;
                this.Category = category;
            }
        }
    }
}

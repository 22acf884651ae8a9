/*
 * Loads the members of one or more scenarios into a read-only lookup list. GetList passes the
 * scenario string to the CSLA data portal, which calls DataPortal_Fetch. That method runs a
 * table-valued function with the string as its only parameter. It adds one pair per row, keyed by
 * the member's Guid, whose value is a nested Result holding that Guid and the member's name. Rows
 * come back sorted by name, and the list keeps them in that order.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// PortfolioItemCriteriaScenarioMembersNameValueList
    /// </summary>
    [Serializable()]
    public class PortfolioItemCriteriaScenarioMembersNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaScenarioMembersNameValueList.Result>
    {

        #region Shared Methods

        public static PortfolioItemCriteriaScenarioMembersNameValueList GetList(string scenarioXml)
        {
            // The string is wrapped in SingleCriteria so the data portal can route this call to
            // the DataPortal_Fetch overload that takes a SingleCriteria<string>.
            return DataPortal.Fetch<PortfolioItemCriteriaScenarioMembersNameValueList>(new SingleCriteria<string>(scenarioXml));
        }

        #endregion

        #region Data Access

        protected void DataPortal_Fetch(SingleCriteria<string> criteria)
        {
            // Change notifications are switched off and the list is opened for writing only while
            // rows are added. Both settings are restored at the end, so callers receive a
            // finished, read-only list.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var commandText = new StringBuilder(512);
            commandText.Append("SELECT ScenarioMemberId, Name FROM [dbo].[FT_PortfolioCriteria_GetScenarioMembers](@Scenarios) ORDER BY Name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                // The caller's string is bound as a named parameter instead of being joined into
                // the SQL text.
                db.AddInParameter(cmd, "@Scenarios", DbType.String, criteria.Value);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // The Guid column is read twice: once for the pair's key and once for the
                        // Result the pair points to.
                        Add(new NameValuePair(dr.GetGuid("ScenarioMemberId"), new Result(dr.GetGuid("ScenarioMemberId"), dr.GetString("Name"))));
                    }
                }
            }

            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #region Result Object

        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> ScenarioMemberIdProperty = RegisterProperty<Guid>(c => c.ScenarioMemberId);
            public Guid ScenarioMemberId
            {
                get { return GetProperty(ScenarioMemberIdProperty); }
                private set { LoadProperty(ScenarioMemberIdProperty, value); }
            }

            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            #endregion

            #region Factory Methods

            public Result() { }

            public Result(Guid scenarioMemberId, string name)
            {
                ScenarioMemberId = scenarioMemberId;
                Name = name;
            }

            #endregion
        }

        #endregion

    }
}

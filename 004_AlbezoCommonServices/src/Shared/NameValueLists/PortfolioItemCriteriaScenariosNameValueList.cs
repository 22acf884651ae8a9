/*
 * Provides, as a read-only lookup list ordered by name, the scenarios that are not flagged deleted
 * and whose type is 'OPP'. GetList asks the data portal to fetch, which calls the parameterless
 * DataPortal_Fetch. That method runs a fixed query and adds one pair per row, keyed by ScenarioId,
 * whose value is a Result holding the id and the name.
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
    /// PortfolioItemCriteriaScenariosNameValueList
    /// </summary>
    [Serializable()]
    public class PortfolioItemCriteriaScenariosNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaScenariosNameValueList.Result>
    {
        #region Shared Methods

        public static PortfolioItemCriteriaScenariosNameValueList GetList()
        {
            return DataPortal.Fetch<PortfolioItemCriteriaScenariosNameValueList>();
        }

        #endregion

        #region Data Access

        protected void DataPortal_Fetch()
        {
            // Notifications are silenced and the list is made writable only while loading. Both
            // settings are put back once every row has been added.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var commandText = new StringBuilder(512);
            commandText.Append("SELECT   ScenarioId, ");
            commandText.Append("         Name ");
            // WITH (NOLOCK) reads the table without taking shared locks, so rows that another
            // transaction has not yet committed can appear in the list.
            commandText.Append("FROM     Scenario WITH (NOLOCK) ");
            // Rows flagged as deleted are left out, and only rows whose Type is the literal 'OPP'
            // are kept.
            commandText.Append("WHERE    Deleted = 0 And Type = 'OPP' ");
            // The list keeps rows in the order they are read, so this ORDER BY decides the display
            // order.
            commandText.Append("ORDER BY Name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, commandText.ToString()))
            {
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("ScenarioId"), new Result(dr.GetGuid("ScenarioId"), dr.GetString("Name"))));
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

            public static readonly PropertyInfo<Guid> ScenarioIdProperty = RegisterProperty<Guid>(c => c.ScenarioId);
            public Guid ScenarioId
            {
                get { return GetProperty(ScenarioIdProperty); }
                private set { LoadProperty(ScenarioIdProperty, value); }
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

            /// <summary>
            /// Both properties have private setters, so this constructor is where the loader gives
            /// each Result its id and name.
            /// </summary>
            public Result(Guid scenarioId, string nameField)
            {
                ScenarioId = scenarioId;
                Name = nameField;
            }

            #endregion
        }

        #endregion

    }
}

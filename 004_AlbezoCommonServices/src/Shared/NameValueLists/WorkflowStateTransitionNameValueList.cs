/*
 * Loads the workflow state transitions that can still be offered for one state definition, as a
 * read-only list keyed by transition id whose values carry the transition name and the names of
 * its from and to states. GetList wraps the definition id and a name prefix in a criteria object
 * and hands it to the CSLA data portal, which calls DataPortal_Fetch. That method builds one SQL
 * text query, binds the id and the prefix, and adds one entry per returned row. A transition is
 * left out when a live process definition of the same state definition already uses it.
 */
using System;
using Csla;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class WorkflowStateTransitionNameValueList : CPNameValueListBase<Guid, WorkflowStateTransitionNameValueList.Result>
    {
        #region Business Methods

        /// <summary>
        /// Each call fetches a fresh list. searchFilter is matched as a name prefix, so "App" keeps
        /// "Approve" but not "Reapply".
        /// </summary>
        public static WorkflowStateTransitionNameValueList GetList(Guid StateDefinitionId, string searchFilter)
        {
            return DataPortal.Fetch<WorkflowStateTransitionNameValueList>(new CriteriaGetTransitionDefaultValues(
                                                            StateDefinitionId, searchFilter));
        }

        #endregion // Business Methods

        #region Factory Methods
        /// <summary>
        /// Called through the data portal from GetList. The list has to be unlocked for Add to
        /// work, and list-changed events are muted so that no notice goes out for each row.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetTransitionDefaultValues criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            {
                StringBuilder sqlQuery = new StringBuilder();
                // Rows are soft-deleted through a Deleted flag, so the from state, the to state
                // and the transition itself must each have Deleted=0 (the filter a few lines
                // below). NOLOCK reads without waiting on locks held by other writers.
                sqlQuery.Append("Select wst.TransitionId, wst.Name,  wss1.Name as FromState, wss2.Name As ToState From WorkflowStateTransition wst  WITH (NOLOCK) ");
                sqlQuery.Append("JOIN WorkflowStateStep wss1  WITH (NOLOCK) ON wss1.StateStepId=wst.FromStateId ");
                sqlQuery.Append("JOIN WorkflowStateStep wss2  WITH (NOLOCK) ON wss2.StateStepId=wst.ToStateId ");
                // A transition belongs to the definition through its from state. The NOT IN
                // subquery then drops transitions that a non-deleted process definition of the
                // same state definition already references.
                sqlQuery.Append("Where  FromStateId in (Select StateStepId FROM WorkflowStateStep Where WorkflowStateDefinitionId=@id1 and Deleted=0) ");
                sqlQuery.Append("and  TransitionId not in ");
                sqlQuery.Append("(Select TransitionId From WorkflowProcessDefinition Where WorkflowStateDefinitionId=@id2 and Deleted=0) ");
                sqlQuery.Append("and wss1.Deleted=0 and wss2.Deleted=0 and wst.Deleted=0 ");
                // The prefix is joined to '%' inside SQL, so the caller's text stays a bound
                // parameter rather than being pasted into the query.
                sqlQuery.Append(" AND wst.Name LIKE @SearchString + '%' ");
                sqlQuery.Append("ORDER BY FromState, ToState");
                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, sqlQuery.ToString()))
                {
                    // The same definition id is bound twice because the query text names it as two
                    // separate parameters, @id1 and @id2.
                    db.AddInParameter(dc, "@id1", DbType.Guid, criteria.StateDefinitionId);
                    db.AddInParameter(dc, "@id2", DbType.Guid, criteria.StateDefinitionId);
                    db.AddInParameter(dc, "@SearchString", DbType.String, criteria.SearchString);

                    using (var dr = new CPSafeDataReader(db.ExecuteReader(dc)))
                    {
                        while (dr.Read())
                        {
                            // The transition id becomes the list key and Result holds the three
                            // names. Entries keep the query's order, sorted by from-state name and
                            // then by to-state name.
                            Add(new NameValuePair(dr.GetGuid("TransitionId"),
                                new Result(dr.GetString("Name"), dr.GetString("FromState"), dr.GetString("ToState"))));
                        }
                    }
                }
            }

            // The list is locked again only after every row is added, so callers receive a list
            // they cannot change.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #region Private Fields

        /// <summary>
        /// Carries GetList's two arguments through the data portal to DataPortal_Fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetTransitionDefaultValues: CPCriteriaBase<CriteriaGetTransitionDefaultValues>
        {

            #region Properties

            public static readonly PropertyInfo<Guid> StateDefinitionIdProperty = RegisterProperty<Guid>(c => c.StateDefinitionId);
            internal Guid StateDefinitionId
            {
                get
                {
                    return ReadProperty(StateDefinitionIdProperty);
                }
                set
                {
                    LoadProperty(StateDefinitionIdProperty, value);
                }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion //End of Properties
            #region Initialize

            internal CriteriaGetTransitionDefaultValues(Guid StateDefinitionId,  string searchString)
            {
                this.StateDefinitionId = StateDefinitionId;
                this.SearchString = searchString;
            }

            #endregion //End of Initialize
        }

        #endregion //End of Factory Methods

        /// <summary>
        /// Read-only value stored for each entry. Its setters are private, so only its constructor
        /// fills it.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> TransitionIdProperty = RegisterProperty<Guid>(c => c.TransitionId);
            public Guid TransitionId
            {
                get { return GetProperty(TransitionIdProperty); }
                private set { LoadProperty(TransitionIdProperty, value); }
            }

            public static readonly PropertyInfo<string> TransitionNameProperty = RegisterProperty<string>(c => c.TransitionName);
            public string TransitionName
            {
                get { return GetProperty(TransitionNameProperty); }
                private set { LoadProperty(TransitionNameProperty, value); }
            }

            public static readonly PropertyInfo<string> FromStateNameProperty = RegisterProperty<string>(c => c.FromStateName);
            public string FromStateName
            {
                get { return GetProperty(FromStateNameProperty); }
                private set { LoadProperty(FromStateNameProperty, value); }
            }

            public static readonly PropertyInfo<string> ToStateNameProperty = RegisterProperty<string>(c => c.ToStateName);
            public string ToStateName
            {
                get { return GetProperty(ToStateNameProperty); }
                private set { LoadProperty(ToStateNameProperty, value); }
            }

            #endregion // Properties

            #region Initialize

            public Result() { }

            public Result(string TransitionName, string FromStateName, string ToStateName)
            {
                this.TransitionName = TransitionName;
                this.FromStateName = FromStateName;
                this.ToStateName = ToStateName;
            }

            #endregion
        }

        #endregion
    }

}

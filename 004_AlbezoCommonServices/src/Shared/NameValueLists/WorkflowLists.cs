/*
 * Builds three read-only lookup lists that the CSLA data portal fills from SQL Server. They are
 * workflow entities keyed by entity code, process definitions with unfinished instances keyed by
 * definition id, and candidate values for a workflow state condition field keyed by Guid. Each
 * public static factory wraps its arguments in a serializable criteria object and calls
 * DataPortal.Fetch, which runs the DataPortal_Fetch overload whose parameter type matches that
 * criteria. Each fetch unlocks the list, streams rows from a command through CPSafeDataReader into
 * NameValuePair items, and then locks it again. The process and field-value fetches also read
 * entries from ApplicationContext.GlobalContext, so those entries must be set before they run.
 */
using System;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;
using Albezo.CommonServices.BO;
using System.Text;
using Albezo.CommonServices.BO.Data;
using System.Linq;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	#region  *** Workflow Entity Table Name Value List ***
    /// <summary>
    /// Maps each enabled, non-deleted WorkflowEntity row's entity code to either a display name or
    /// a description, depending on which factory built the list.
    /// </summary>
    [Serializable()]
    public class WorkflowEntityNameValueList : CPNameValueListBase<string, string>
    {
	    #region  Factory Methods
        /// <summary>
        /// Keys are entity codes and values are names. When a row has a PageContentId, the name
        /// comes from F_GetStringLookUp with the given language and flag instead of from the stored
        /// name column.
        /// </summary>
        public static WorkflowEntityNameValueList GetList(String language, Boolean itdFlag)
        {
		    return Csla.DataPortal.Fetch<WorkflowEntityNameValueList>(new CriteriaGetList(language,itdFlag));
        }
        /// <summary>
        /// Has the same keys as GetList, but the values are descriptions, resolved through PCDescId
        /// in the same way.
        /// </summary>
        public static WorkflowEntityNameValueList GetDescriptionList(String language, Boolean itdFlag)
        {
            return Csla.DataPortal.Fetch<WorkflowEntityNameValueList>(new CriteriaGetDescriptionList(language, itdFlag));
        }
	    #endregion
	
	    #region  Criteria 
        /// <summary>
        /// CriteriaGetList and CriteriaGetDescriptionList carry the same two values. They are
        /// separate types so the data portal can route each one to its own DataPortal_Fetch
        /// overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList>
        {
            /// <summary>
            /// Values are kept in CSLA managed fields through ReadProperty and LoadProperty, so
            /// they stay part of the criteria object handed to the data portal.
            /// </summary>
            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
            internal String Language {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            public static readonly PropertyInfo<bool> ItdFlagProperty = RegisterProperty<bool>(c => c.ItdFlag);
            internal bool ItdFlag
            {
                get { return ReadProperty(ItdFlagProperty); }
                set { LoadProperty(ItdFlagProperty, value); }
            }
            
            internal CriteriaGetList()
            { }
            internal CriteriaGetList(String language, Boolean itdFlag)
            {
                this.Language = language;
                this.ItdFlag = itdFlag;
		    }
	    }

        [Serializable()]
        protected internal class CriteriaGetDescriptionList : CPCriteriaBase<CriteriaGetDescriptionList>
        {
            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
            internal String Language
            {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            public static readonly PropertyInfo<bool> ItdFlagProperty = RegisterProperty<bool>(c => c.ItdFlag);
            internal bool ItdFlag
            {
                get { return ReadProperty(ItdFlagProperty); }
                set { LoadProperty(ItdFlagProperty, value); }
            }

            internal CriteriaGetDescriptionList()
            { }
            internal CriteriaGetDescriptionList(String language, Boolean itdFlag)
            {
                this.Language = language;
                this.ItdFlag = itdFlag;
            }
        }
	    #endregion

	    #region  Data Access
        /// <summary>
        /// Rows whose PageContentId is null keep their stored name, and the others take the
        /// looked-up string. Both parameters are bound on every call, although they only affect
        /// rows that have a PageContentId.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetList criteria)
        {
            // Turning off list-changed events and read-only mode lets Add run once per row without
            // raising an event each time. Both settings are restored after the reader is consumed,
            // so callers receive a locked list.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase sqldb = CPUtilities.CreateDatabase();

            StringBuilder sql = new StringBuilder();
            sql.Append(" select entity, case when PageContentId IS NULL then name else dbo.F_GetStringLookUp(@Language, PageContentId, @ITDFlag ) end as Name ");
            sql.Append(" from WorkflowEntity where deleted = cast(0 as bit) and enabled = cast(1 as bit) order by name ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(sqldb, sql.ToString()))
            {
                // The language and flag go in as command parameters rather than being concatenated
                // into the SQL text.
                sqldb.AddInParameter(dbCommand, "@Language", DbType.String, criteria.Language);
                sqldb.AddInParameter(dbCommand, "@ITDFlag", DbType.Boolean, criteria.ItdFlag);
                using (CPSafeDataReader reader = new CPSafeDataReader(sqldb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The key is the raw entity code and the value is the display name. Rows
                        // are added in the order the query returns them, so the list keeps the
                        // ORDER BY order.
                        Add(new NameValuePair(reader.GetString("entity"),reader.GetString("Name")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Mirrors the name fetch, but reads the Description column and resolves translations
        /// through PCDescId instead of PageContentId.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetDescriptionList criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase sqldb = CPUtilities.CreateDatabase();

            // Deleted = 0x0 and Enabled = 0x1 apply the same filter as the name query's bit casts,
            // written here as binary literals.
            String sqlCommandText = @"
SELECT   Entity,
		CASE 
           WHEN PCDescId IS NULL
           THEN Description
           ELSE dbo.F_GetStringLookUp(@Language,PCDescId, @ITDFlag)
         END AS 
         DESCRIPTION
FROM     WorkflowEntity
WHERE    Deleted = 0x0
	AND Enabled = 0x1
ORDER BY Description
";
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(sqldb, sqlCommandText.ToString()))
            {
                sqldb.AddInParameter(dbCommand, "@Language", DbType.String, criteria.Language);
                sqldb.AddInParameter(dbCommand, "@ITDFlag", DbType.Boolean, criteria.ItdFlag);
                using (CPSafeDataReader reader = new CPSafeDataReader(sqldb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The value column is aliased DESCRIPTION in the query and is read back
                        // here by its name.
                        Add(new NameValuePair(reader.GetString("entity"), reader.GetString("Description")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
	    #endregion

    } 
	#endregion

	#region  *** Workflow Process Name Value List ***
    /// <summary>
    /// Lists the workflow process definitions that have at least one uncompleted instance for an
    /// entity. Each is keyed by its definition id, with a ProcessesResult carrying the state name,
    /// the process name and the active text.
    /// </summary>
    [Serializable()]
    public class WorkflowProcessNameValueList : CPNameValueListBase<Guid, WorkflowProcessNameValueList.ProcessesResult>
    {
	    #region Factory Methods

        /// <summary>
        /// searchValue must not be null, because the fetch calls Trim on it. An empty or all-blank
        /// value applies no name filter and returns every match for the entity.
        /// </summary>
        public static WorkflowProcessNameValueList GetWorkflowProcessList(String entityType, String searchValue)
        {
            return Csla.DataPortal.Fetch<WorkflowProcessNameValueList>(new CriteriaGetProcessList(entityType,searchValue));
        }

	    #endregion

        #region Criteria 
        [Serializable()]
        protected internal class CriteriaGetProcessList : CPCriteriaBase<CriteriaGetProcessList>
        {
            public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);
            internal String EntityType
            {
                get { return ReadProperty(EntityTypeProperty); }
                set { LoadProperty(EntityTypeProperty, value); }
            }
            public static readonly PropertyInfo<string> SearchValueProperty = RegisterProperty<string>(c => c.SearchValue);
            internal String SearchValue
            {
                get { return ReadProperty(SearchValueProperty); }
                set { LoadProperty(SearchValueProperty, value); }
            }

            internal CriteriaGetProcessList()
            { }
            internal CriteriaGetProcessList(String entityType, String searchValue)
            {
                this.EntityType = entityType;
                this.SearchValue = searchValue;
            }
        }
        #endregion
        
        #region  Data Access

        /// <summary>
        /// Joins state definitions to process definitions and then to process instances, keeping
        /// instances with Completed = 0 whose Entity equals the entity type. DISTINCT collapses the
        /// identical rows produced when one definition has several open instances.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetProcessList criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase sqldb = CPUtilities.CreateDatabase();

            // 512 is only the builder's starting capacity, and it grows if the text runs longer.
            StringBuilder sql = new StringBuilder(512);
            sql.Append("SELECT   DISTINCT wfpd.WorkFlowProcessDefinitionId ");
            sql.Append("                  ,wfsd.Name 'WorkflowStateName' ");
            sql.Append("                  ,wfpd.Name 'WorkflowProcessName' ");
            // Active holds the looked-up string when the state's Active bit is set. Otherwise, or
            // when the lookup returns NULL, it holds an empty string, so the reader never gets
            // NULL for this column.
            sql.Append("                  ,CASE WHEN wfsd.Active = 0x1 THEN Isnull([dbo].[F_getstringlookup](@LangId,97632,@bITD), '') ELSE '' END 'Active' ");
            sql.Append("FROM     WorkFlowStateDefinition wfsd WITH (NOLOCK) ");
            sql.Append("         INNER JOIN WorkFlowProcessDefinition wfpd WITH (NOLOCK) ");
            sql.Append("           ON wfsd.WorkFlowStateDefinitionId = wfpd.WorkFlowStateDefinitionId ");
            sql.Append("         INNER JOIN WorkFlowProcessInstance wfPi WITH (NOLOCK) ");
            sql.Append("           ON wfpd.WorkFlowProcessDefinitionId = wfPi.wfDefinitionProcessId ");
            sql.Append("WHERE    wfPi.Completed = 0 ");
            sql.Append("AND wfPi.Entity = @EntityType ");
            // The name filter is added only for non-blank input: for example, "App" keeps rows
            // whose state or process name starts with App. Characters such as % or _ in the input
            // act as LIKE wildcards, and @search is bound whether or not the filter is present.
            if (criteria.SearchValue.Trim().Length > 0)
            {
                sql.Append("AND (wfsd.Name LIKE @search + '%'  ");
                sql.Append("        OR wfpd.Name LIKE @search + '%')  ");
            }
            sql.Append("ORDER BY wfsd.Name ");
            sql.Append("         ,wfpd.Name ");
            sql.Append("         ,Active");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(sqldb, sql.ToString()))
            {
                // The user's search text stays a parameter and is never spliced into the SQL text.
                sqldb.AddInParameter(dbCommand, "@EntityType", DbType.String, criteria.EntityType);
                sqldb.AddInParameter(dbCommand, "@search", DbType.String, criteria.SearchValue);
                // Language and CompanyProfile must both be present in GlobalContext. A missing
                // entry yields null, and calling ToString on it throws.
                sqldb.AddInParameter(dbCommand, "@LangId", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // @bITD is true only when the company profile, after upper-casing, equals "ITD",
                // so the check ignores case.
                sqldb.AddInParameter(dbCommand, "@bITD", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));

                using (CPSafeDataReader reader = new CPSafeDataReader(sqldb.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The definition id serves both as the list key and as the first value
                        // inside the result object.
                        Add(new NameValuePair(reader.GetGuid("WorkflowProcessDefinitionId"), new ProcessesResult(reader.GetGuid("WorkflowProcessDefinitionId"), reader.GetString("WorkflowProcessName"), reader.GetString("WorkflowStateName"), reader.GetString("Active"))));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion

        #region  Mirror  Classes 

        /// <summary>
        /// Immutable row for one process definition. Its setters are private, so its values can
        /// only be set through the four-argument constructor.
        /// </summary>
        [Serializable()]
        public class ProcessesResult : CPReadOnlyBase<ProcessesResult>
        {
            public static readonly PropertyInfo<Guid> WorkflowProcessDefinitionIdProperty = RegisterProperty<Guid>(c => c.WorkflowProcessDefinitionId);
            public Guid WorkflowProcessDefinitionId
            {
                get { return GetProperty(WorkflowProcessDefinitionIdProperty); }
                private set { LoadProperty(WorkflowProcessDefinitionIdProperty, value); }
            }
            
            public static readonly PropertyInfo<string> WorkflowProcessNameProperty = RegisterProperty<string>(c => c.WorkflowProcessName);
            public string WorkflowProcessName
            {
                get { return GetProperty(WorkflowProcessNameProperty); }
                private set { LoadProperty(WorkflowProcessNameProperty, value); }
            }
            
            public static readonly PropertyInfo<string> WorkflowStateNameProperty = RegisterProperty<string>(c => c.WorkflowStateName);
            public string WorkflowStateName
            {
                get { return GetProperty(WorkflowStateNameProperty); }
                private set { LoadProperty(WorkflowStateNameProperty, value); }
            }

            public static readonly PropertyInfo<string> ActiveProperty = RegisterProperty<string>(c => c.Active);
            public string Active
            {
                get { return GetProperty(ActiveProperty); }
                private set { LoadProperty(ActiveProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its default value.
            /// </summary>
            public ProcessesResult()
            { }

            /// <summary>
            /// strActive is the text of the query's Active column, not a boolean.
            /// </summary>
            public ProcessesResult(Guid workflowProcessDefinitionId, string workflowProcessName, string workflowStateName, string strActive)
            {
                WorkflowProcessDefinitionId = workflowProcessDefinitionId;
                WorkflowProcessName = workflowProcessName;
                WorkflowStateName = workflowStateName;
                Active = strActive;
            }
        }
        
        #endregion
    } 
	#endregion

	#region  *** Workflow State Configuration Condition Field Value Name Value List ***
        /// <summary>
        /// Holds candidate values for a condition field in a workflow state configuration, as
        /// returned by the stored procedure GetWFStateConfigurationConditionValues. Each entry is
        /// keyed by Guid and paired with a FieldValueResult holding a description and a field
        /// value.
        /// </summary>
        [Serializable()]
        public class WorkflowStateConfigurationConditionFieldValueNameValueList : CPNameValueListBase<Guid, WorkflowStateConfigurationConditionFieldValueNameValueList.FieldValueResult>
        {

            public static WorkflowStateConfigurationConditionFieldValueNameValueList GetFieldValueList(String searchCriteria, String searchValue, String entity, String fieldName, short format, String operand, bool bUDF, Guid selectedId, String selectedCode)
            {
                return Csla.DataPortal.Fetch<WorkflowStateConfigurationConditionFieldValueNameValueList>(new CriteriaGetFieldValueList(searchCriteria, searchValue, entity, fieldName, format, operand, bUDF, selectedId, selectedCode));
            }


            #region  Criteria 
            /// <summary>
            /// Nine values ride in this criteria. Seven go to the stored procedure, and two,
            /// SelectedId and SelectedCode, are used only while reading its rows.
            /// </summary>
            [Serializable()]
            protected internal class CriteriaGetFieldValueList : CPCriteriaBase<CriteriaGetFieldValueList>
            {
                public static readonly PropertyInfo<string> SearchCriteriaProperty = RegisterProperty<string>(c => c.SearchCriteria);
                internal String SearchCriteria
                {
                    get { return ReadProperty(SearchCriteriaProperty); }
                    set { LoadProperty(SearchCriteriaProperty, value); }
                }

                public static readonly PropertyInfo<string> SearchValueProperty = RegisterProperty<string>(c => c.SearchValue);
                internal String SearchValue
                {
                    get { return ReadProperty(SearchValueProperty); }
                    set { LoadProperty(SearchValueProperty, value); }
                }
                
                public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
                internal String Entity
                {
                    get { return ReadProperty(EntityProperty); }
                    set { LoadProperty(EntityProperty, value); }
                }
                
                public static readonly PropertyInfo<string> FieldNameProperty = RegisterProperty<string>(c => c.FieldName);
                internal String FieldName
                {
                    get { return ReadProperty(FieldNameProperty); }
                    set { LoadProperty(FieldNameProperty, value); }
                }

                public static readonly PropertyInfo<Int16> FieldFormatProperty = RegisterProperty<Int16>(c => c.FieldFormat);
                internal Int16 FieldFormat
                {
                    get { return ReadProperty(FieldFormatProperty); }
                    set { LoadProperty(FieldFormatProperty, value); }
                }

                public static readonly PropertyInfo<string> OperandProperty = RegisterProperty<string>(c => c.Operand);
                internal String Operand
                {
                    get { return ReadProperty(OperandProperty); }
                    set { LoadProperty(OperandProperty, value); }
                }
                
                public static readonly PropertyInfo<bool> IsUDFProperty = RegisterProperty<bool>(c => c.IsUDF);
                internal bool IsUDF
                {
                    get { return ReadProperty(IsUDFProperty); }
                    set { LoadProperty(IsUDFProperty, value); }
                }
                
                /// <summary>
                /// SelectedId becomes the key of whichever row matches SelectedCode, but only when
                /// code-only matching is switched on in the fetch.
                /// </summary>
                public static readonly PropertyInfo<Guid> SelectedIdProperty = RegisterProperty<Guid>(c => c.SelectedId);
                internal Guid SelectedId{
                    get { return ReadProperty(SelectedIdProperty); }
                    set { LoadProperty(SelectedIdProperty, value); }
                }
            
                public static readonly PropertyInfo<string> SelectedCodeProperty = RegisterProperty<string>(c => c.SelectedCode);
                internal String SelectedCode
                {
                    get { return ReadProperty(SelectedCodeProperty); }
                    set { LoadProperty(SelectedCodeProperty, value); }
                }
                
                internal CriteriaGetFieldValueList()
                { }
                internal CriteriaGetFieldValueList(String searchCriteria, String searchValue, String entity,
		                String fieldName, Int16 format, String operand, bool isUDF, Guid selectedId, String selectedCode)
                {
                    this.SearchCriteria = searchCriteria;
                    this.SearchValue = searchValue;
                    this.Entity = entity;
                    this.FieldName = fieldName;
                    this.FieldFormat = format;
                    this.Operand = operand;
                    this.IsUDF = isUDF;
                    this.SelectedId = selectedId;
                    this.SelectedCode = selectedCode;
                }
            }
            #endregion
            #region  Data Access
            /// <summary>
            /// Calls the stored procedure with the criteria plus the user, language and profile
            /// from GlobalContext. Each row becomes one entry, with column 2 as its description and
            /// column 1 as its field value.
            /// </summary>
            protected void DataPortal_Fetch(CriteriaGetFieldValueList criteria)
            {
                RaiseListChangedEvents = false;
                IsReadOnly = false;

                Guid id;
                Boolean isSearchByCodeOnly = false;

                SqlDatabase sqldb = CPUtilities.CreateDatabase();
                using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(sqldb, "GetWFStateConfigurationConditionValues"))
                {
                    // LoggedInUser must hold Guid text. Otherwise new Guid throws FormatException
                    // before the procedure runs, and a missing entry fails at ToString.
                    sqldb.AddInParameter(dbCommand, "@resourceid", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    sqldb.AddInParameter(dbCommand, "@entity", DbType.String, criteria.Entity);
                    sqldb.AddInParameter(dbCommand, "@field", DbType.String, criteria.FieldName);
                    sqldb.AddInParameter(dbCommand, "@format", DbType.Int16, criteria.FieldFormat);
                    sqldb.AddInParameter(dbCommand, "@operand", DbType.String, criteria.Operand);
                    sqldb.AddInParameter(dbCommand, "@criteria", DbType.String, criteria.SearchCriteria);
                    sqldb.AddInParameter(dbCommand, "@bUDF", DbType.Boolean, criteria.IsUDF);
                    sqldb.AddInParameter(dbCommand, "@value", DbType.String, criteria.SearchValue);
                    sqldb.AddInParameter(dbCommand, "@Lang", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                    // The profile flag is sent here as a Byte, 1 or 0, whereas the other lists
                    // bind their flags as Boolean. The same case-insensitive "ITD" test decides
                    // it.
                    sqldb.AddInParameter(dbCommand, "@ITDFlag", DbType.Byte, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper() == "ITD" ? 1 : 0);

                    using (CPSafeDataReader reader = new CPSafeDataReader(sqldb.ExecuteReader(dbCommand)))
                    {
                        // Code-only matching is switched on when SelectedCode is non-empty and
                        // differs from SelectedId's text, ignoring case. Guid.ToString gives
                        // lowercase hex, so an upper-case copy of the same Guid does not count as
                        // different. An empty SelectedCode turns the feature off, and a null one
                        // would throw on Length.
                        if (criteria.SelectedCode.Length > 0 && string.Compare(criteria.SelectedId.ToString(), criteria.SelectedCode, StringComparison.OrdinalIgnoreCase) != 0)
                        {
                            isSearchByCodeOnly = true;
                        }

                        while (reader.Read())
                        {
                            // With IsUDF, column 1 must hold a Guid, and that value becomes the
                            // key; otherwise column 0 supplies the key. Column 1 is still used
                            // below as the field value and for code matching, whichever column
                            // gives the key.
                            if (criteria.IsUDF)
                            {
                                id = reader.GetGuid(1);
                            }
                            else
                            {
                                id = reader.GetGuid(0);
                            }

                            // Example: with SelectedCode "ABC" and SelectedId G, a row whose
                            // column 1 reads "abc" gets key G instead of its own Guid. Every row
                            // with that code is re-keyed the same way, because the loop does not
                            // stop after the first match.
                            if (isSearchByCodeOnly && string.Compare(reader.GetValue(1).ToString(), criteria.SelectedCode, StringComparison.OrdinalIgnoreCase) == 0)
                            {
                                id = criteria.SelectedId;
                            }

                            // The same id is used for the key and for the result's Id.
                            // GetValue(...).ToString() turns any column type into text, so a
                            // non-string description or value is converted rather than rejected.
                            Add(new NameValuePair(id, new FieldValueResult(id, reader.GetValue(2).ToString(), reader.GetValue(1).ToString())));	
                        }
                    }
                }

                IsReadOnly = true;
                RaiseListChangedEvents = true;
            }
            #endregion

            #region  Mirror  Classes 

            /// <summary>
            /// Immutable pair of description and field value for one row, under the Guid chosen
            /// during the fetch. Its values can only be set through the three-argument constructor.
            /// </summary>
            [Serializable()]
            public class FieldValueResult : CPReadOnlyBase<FieldValueResult>
            {
                public static readonly PropertyInfo<Guid> IdProperty = RegisterProperty<Guid>(c => c.Id);
                public Guid Id
                {
                    get { return GetProperty(IdProperty); }
                    private set { LoadProperty(IdProperty, value); }
                }

                public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);
                public String Description
                {
                    get { return GetProperty(DescriptionProperty); }
                    private set { LoadProperty(DescriptionProperty, value); }
                }

                public static readonly PropertyInfo<String> FieldValueProperty = RegisterProperty<String>(c => c.FieldValue);
                public String FieldValue
                {
                    get { return GetProperty(FieldValueProperty); }
                    private set { LoadProperty(FieldValueProperty, value); }
                }

                /// <summary>
                /// Leaves Id, Description and FieldValue at their default values.
                /// </summary>
                public FieldValueResult()
                { }
                public FieldValueResult(Guid id, String description, String fieldValue)
                {
                    this.Id = id;
                    this.Description = description;
                    this.FieldValue = fieldValue;
                }
            }

            #endregion
        }
	#endregion
}

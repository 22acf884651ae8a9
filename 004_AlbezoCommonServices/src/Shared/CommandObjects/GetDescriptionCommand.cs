/*
 * Looks up a single display string for a key, such as a description, name, caption, state code,
 * login or e-mail address, and exposes it through Description and Found. Every static factory
 * creates an instance, fills the private input fields with a lookup type string and its keys, and
 * calls DataPortal_Execute directly on that instance, so the query runs in the calling process
 * before the object is returned. DataPortal_Execute switches on the type to build one SQL text or
 * stored procedure command, then reads the Description column of the first returned row. Captions
 * and section names are first looked up in a memory cache keyed by language, company profile and
 * key. Only the two result fields are carried through CSLA mobile serialization.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Serialization;
using Csla.Serialization.Mobile;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.CommandObjects
{
    /// <summary>
    /// Returns the descrption of a certain list item. Any object that takes a Code or a Description
    /// from a drop down should return the description using this function.
    /// </summary>
    [Serializable]
    public class GetDescriptionCommand : CPCommandBase<GetDescriptionCommand>
    {
        /// <summary>
        /// Main lookup key. Most factories store a Guid's string form here, and DataPortal_Execute
        /// parses it back with new Guid. A string-typed factory that feeds a Guid column, such as
        /// GetRoleName or GetEntityName, therefore throws FormatException on text that is not a
        /// Guid.
        /// </summary>
        private string _code = string.Empty;
        /// <summary>
        /// Result text. It starts as string.Empty, so a non-cached lookup that finds no row leaves
        /// Description empty rather than null. The cached lookups overwrite it with the cache
        /// result first, so a cache miss followed by no row leaves it null.
        /// </summary>
        private string _description=string.Empty;
        /// <summary>
        /// Selects the branch of the switch in DataPortal_Execute. A value that matches no case
        /// leaves the command null, so no query runs and Found stays false.
        /// </summary>
        private string _type = string.Empty;

        /// <summary>
        /// Secondary input whose meaning depends on _type: the caption item for CAPTION, the entity
        /// code (CUS, ENG and so on) for ENTITY_NAME and GETENTITYSUBENTITIES, and the first name
        /// for GETFULLNAME.
        /// </summary>
        private string _item = string.Empty;
        /// <summary>
        /// Defaults to "E". CAPTION and the two section lookups overwrite it from the global
        /// context's Language entry, and GETFULLNAME reuses it to carry the last name.
        /// </summary>
        private string _lang = "E";

        /// <summary>
        /// Becomes true on a cache hit or a returned row, and through branch-specific logic for
        /// NEXTUSERID and WORKFLOW_REQUEST_STATUS_CODE. When a branch has already set it, the
        /// shared reader step at the end of DataPortal_Execute is skipped.
        /// </summary>
        private bool _found = false;

        /// <summary>
        /// Passed only to F_GetCaption; set by GetCaptionDescription from the company profile.
        /// </summary>
        private bool _itdFlag;

        #region Factory methods
        
        /// <summary>
        /// Every factory below follows the same order: new instance, set _type and the keys, run
        /// DataPortal_Execute synchronously, then return the instance so the caller can read
        /// Description and Found. Here the request type is matched as a string against
        /// RequestType.Code.
        /// </summary>
        public static GetDescriptionCommand GetRequestTypeDescription(string requestType)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "REQUESTTYPE";
            retval._code = requestType;
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// The status code is matched as plain text against RequestStatus.Code; an unknown code
        /// gives Found false and an empty Description.
        /// </summary>
        public static GetDescriptionCommand GetRequestStatusDescription(string requestStatus)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "REQUESTSTATUS";
            retval._code = requestStatus;
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// The Guid is stored as its string form and parsed back in DataPortal_Execute, so this
        /// round trip always parses.
        /// </summary>
        public static GetDescriptionCommand GetRequestPriorityDescription(Guid requestPriority)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "REQUESTPRIORITY";
            retval._code = requestPriority.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Deleted queues are filtered out by the query, so their ids report Found false.
        /// </summary>
        public static GetDescriptionCommand GetQueueName(Guid queueId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "QUEUE";
            retval._code = queueId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }
       
        /// <summary>
        /// Returns the project's FullName column as Description.
        /// </summary>
        public static GetDescriptionCommand GetProjectName(Guid projectId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "PROJECT";
            retval._code = projectId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Matched against Helpdesk.HelpDeskId; the Helpdesk Description column is returned.
        /// </summary>
        public static GetDescriptionCommand GetHelpdeskDescription(Guid helpdeskId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "HELPDESK";
            retval._code = helpdeskId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }
     
        public static GetDescriptionCommand GetCaptionDescription(string titleDefinitionType, string item)
        {
            // The profile is upper-cased before the comparison, so "itd" and "ITD" both give true
            // and any other profile gives false. Both CompanyProfile and Language must be present
            // in the global context, because calling ToString on a missing (null) entry throws
            // NullReferenceException.
            bool bITDFlag = ((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString().ToUpper() == "ITD" ? true : false;

            String lang = ((HybridDictionary)ApplicationContext.GlobalContext)["Language"].ToString();

            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "CAPTION";
            retval._code = titleDefinitionType;
            retval._itdFlag = bITDFlag;
            retval._lang = lang;
            retval._item = item;
            retval.DataPortal_Execute();
            return retval;
        }

        public static GetDescriptionCommand GetNextUserID(string entity)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "NEXTUSERID";
            retval._code = entity;
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Description becomes the Code of the workflow state step that the request's open
        /// transition leads to. Found only reports that an uncompleted workflow instance exists for
        /// the request.
        /// </summary>
        public static GetDescriptionCommand GetWorkflowRequestStatusCode(Guid requestId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "WORKFLOW_REQUEST_STATUS_CODE";
            retval._code = requestId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// entity is a short entity code that picks the table in DataPortal_Execute; for example,
        /// CUS selects Customer.FullName. sId must be Guid text, since it is parsed with new Guid.
        /// </summary>
        public static GetDescriptionCommand GetEntityName(string entity, string sId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "ENTITY_NAME";
            retval._code = sId;
            retval._item = entity;
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Looks up BillingOffice.Description by the office id.
        /// </summary>
        public static GetDescriptionCommand GetBillingOfficeName(Guid boId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "BILLINGOFFICE";
            retval._code = boId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        public static GetDescriptionCommand GetBillingRoleName(Guid brId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "BILLINGROLE";
            retval._code = brId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// The Guid is matched against the CodeDetail column itself, and only its Description is
        /// returned.
        /// </summary>
        public static GetDescriptionCommand GetCodeDetailName(Guid codeDetail)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "CODEDETAIL";
            retval._code = codeDetail.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

         /// <summary>
         /// Soft-deleted competitors are excluded by the query, so their ids report Found false.
         /// </summary>
         public static GetDescriptionCommand GetCompetitorName(Guid competitorId)
         {
             GetDescriptionCommand retval = new GetDescriptionCommand();
             retval._type = "COMPETITOR";
             retval._code = competitorId.ToString();
             retval.DataPortal_Execute();
             return retval;
         }



        // Returns the name of the current CP user 
        public static GetDescriptionCommand GetLoggedInUserName(Guid LoggedInUserId)
        {
            // Reads Resources.FullName for the given resource id.
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "LOGGEDINUSERNAME";
            retval._code = LoggedInUserId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Returns whether an additional-entity item has associated 
        /// records (see UIAdditionalEntityHasRecords SP)
        /// </summary>
        /// <param name="Entity">Associated CP entity</param>
        /// <param name="EntityId">EntityId</param>
        public static GetDescriptionCommand GetEntitySubEntities(string Entity, Guid EntityId)
        {
            // The stored procedure's answer is taken from the Description column of its first
            // result row, like every other query here.
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GETENTITYSUBENTITIES";
            retval._item = Entity;
            retval._code = EntityId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        // Based on F_GetFullName().
        public static GetDescriptionCommand GetFullName(string firstName, string middleName, string lastName)
        {
            // The three name parts travel in _item, _code and _lang, so _lang holds the last name
            // here, not a language.
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GETFULLNAME";
            retval._item = firstName;
            retval._code = middleName;
            retval._lang = lastName;
            retval.DataPortal_Execute();
            return retval;
        }

        public static GetDescriptionCommand GetSectionName(string sectionItemKey)
        {
            // The language comes from the global context's Language entry and also forms part of
            // the cache key, so cached names are kept per language and company profile.
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GETSECTIONNAME";
            retval._code = sectionItemKey;
            retval._lang = ((HybridDictionary)ApplicationContext.GlobalContext)["Language"].ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        public static GetDescriptionCommand GetSectionItemName(string sectionItemKey)
        {
            // Uses the same language and cache handling as GetSectionName but resolves the item's
            // own name rather than its section's name.
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GETSECTIONITEMNAME";
            retval._code = sectionItemKey;
            retval._lang = ((HybridDictionary)ApplicationContext.GlobalContext)["Language"].ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// roleId is a string but is parsed with new Guid, so it must be in Guid format or the
        /// lookup throws FormatException.
        /// </summary>
        public static GetDescriptionCommand GetRoleName(string roleId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GETROLENAME";
            retval._code = roleId;
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// The feature code is matched as text against FeatureDescription.FeatureCode.
        /// </summary>
        public static GetDescriptionCommand GetFeatureName(string featureCode)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GETFEATURENAME";
            retval._code = featureCode;
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Returns Customer.Name, a different column from the FullName that GetEntityName uses for
        /// CUS.
        /// </summary>
        public static GetDescriptionCommand GetCustomerName(Guid customerId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GET_CUSTOMERNAME";
            retval._code = customerId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// Reads SQLLogin.LoginId for the resource; only the first row the server returns is used.
        /// </summary>
        public static GetDescriptionCommand GetLoginId(Guid resourceId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GET_LOGINID";
            retval._code = resourceId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        /// <summary>
        /// A resource with several address rows yields whichever EmailAddress the server returns
        /// first.
        /// </summary>
        public static GetDescriptionCommand GetEmail(Guid resourceId)
        {
            GetDescriptionCommand retval = new GetDescriptionCommand();
            retval._type = "GET_EMAIL";
            retval._code = resourceId.ToString();
            retval.DataPortal_Execute();
            return retval;
        }

        #endregion

        #region Accessors
        /// <summary>
        /// Can be null, not only empty: after a caption or section cache miss with no database row,
        /// the null cache result is never replaced.
        /// </summary>
        public String Description
        {
            get
            {
                return this._description;
            }

        }

        /// <summary>
        /// True after a cache hit or a returned row; for the next-user-id and workflow lookups it
        /// is set by their own branches.
        /// </summary>
        public bool Found
        {
            get
            {
                return this._found;
            }
        }
        #endregion
        #region Methods

        protected override void OnGetState(SerializationInfo info, StateMode mode)
        {
            // Only the two result fields are written, so an instance rebuilt from this state has
            // Description and Found but default-initialized inputs.
            base.OnGetState(info, mode);
            info.AddValue("_description", this._description);
            info.AddValue("_found", this._found);
        }

        protected override void OnSetState(SerializationInfo info, StateMode mode)
        {
            // Reads back the same two keys that OnGetState writes; the key strings must stay
            // identical in both methods.
            this._description = info.GetValue<string>("_description");
            this._found = info.GetValue<bool>("_found");
            base.OnSetState(info, mode);
        }

        /// <summary>
        /// Executes the data portal method.
        /// </summary>
		protected override void DataPortal_Execute()
        {
            // Builds one command per lookup type, then runs it in a shared reader step at the end.
            // The cached types may leave cmd null after a cache hit. NEXTUSERID and
            // WORKFLOW_REQUEST_STATUS_CODE run their own queries inside their branches and set
            // Found there. Afterwards a cache hit just sets Found; otherwise the first row's
            // Description column is read.
            SqlDatabase db = CPUtilities.CreateDatabase();
            // ENTITY_NAME with ENG and LOGGEDINUSERNAME read AlternateNameSeparator from this
            // object, so ServerSettingsInfo must be in the global context for them; the other
            // branches do not use settings.
            ServerSettingsInfo settings = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            StringBuilder sqlString = new StringBuilder();
            DbCommand cmd = null;

            // Set only by CAPTION, GETSECTIONNAME and GETSECTIONITEMNAME. They decide whether the
            // final step treats _description as a cache result and whether a freshly read row is
            // written to the cache.
            bool bCheckCache = false;
            String cacheKey = String.Empty;
 
            switch (_type)
            {
                // Every input value is bound as a named parameter, never concatenated into the SQL
                // text. WITH (NOLOCK) lets these reads run without waiting on locks, at the cost
                // of possibly seeing uncommitted rows.
                case "REQUESTTYPE":
                    sqlString.Append("SELECT Description ");
                    sqlString.Append("FROM   RequestType WITH (NOLOCK) ");
                    sqlString.Append("WHERE  Code = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    // A string code is bound as DbType.String; the Guid-keyed branches below bind
                    // DbType.Guid instead.
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.String, (object)_code);
                    break;

                case "REQUESTSTATUS":
                    sqlString.Append("SELECT Description ");
                    sqlString.Append("FROM   RequestStatus WITH (NOLOCK) ");
                    sqlString.Append("WHERE  Code = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.String, (object)_code);
                    break;

                case "REQUESTPRIORITY":
                    sqlString.Append("SELECT Description ");
                    sqlString.Append("FROM   RequestPriority WITH (NOLOCK) ");
                    sqlString.Append("WHERE  Code = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    // Code is a uniqueidentifier in this table, so the string is parsed back into
                    // a Guid before binding.
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "QUEUE":
                    sqlString.Append("SELECT QueueName AS Description ");
                    sqlString.Append("FROM   Queue WITH (NOLOCK) ");
                    sqlString.Append("WHERE  QueueId = @Code");
                    // Only queues whose Deleted bit is 0 are matched, so a deleted queue yields
                    // Found false and an empty Description.
                    sqlString.Append("       AND Deleted = 0x0");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "PROJECT":
                    // The project's FullName column is aliased to Description, because the final
                    // step reads only that column name.
                    sqlString.Append("SELECT FullName AS Description ");
                    sqlString.Append("FROM   Project WITH (NOLOCK) ");
                    sqlString.Append("WHERE  ProjectId = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "HELPDESK":
                    sqlString.Append("SELECT Description ");
                    sqlString.Append("FROM   Helpdesk WITH (NOLOCK) ");
                    sqlString.Append("WHERE  HelpDeskId = @Code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;
          
                case "CAPTION":
                    bCheckCache = true;
                    // Example: language E, profile ITD, code TITLE and item Name give the key
                    // Caption.Single.E.ITD.TITLE.Name. The profile goes into the key as stored,
                    // without the upper-casing used for the flag.
                    cacheKey = String.Format("Caption.Single.{0}.{1}.{2}.{3}", _lang, ((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString(), _code, _item);
                    // A null result is treated as a miss. On a hit, cmd stays null and the final
                    // step only sets Found.
                    _description = MemCacheExtension.CacheGet<string>(this._description, cacheKey, CacheRegion.ALBEZOSHARED, false, CacheSerializer.Default);

                    if (_description == null)
                    {
                        // On a miss, the caption comes from the scalar function F_GetCaption,
                        // which receives the language, title definition type, item and ITD flag.
                        sqlString.Append("SELECT dbo.F_GetCaption(@Lang ,@TitleDefType,@TitleItem ,@bITDFlag) as Description ");
                        cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                        db.AddInParameter(cmd, "@Lang", System.Data.DbType.String, (object)_lang);
                        db.AddInParameter(cmd, "@TitleDefType", System.Data.DbType.String, (object)_code);
                        db.AddInParameter(cmd, "@TitleItem", System.Data.DbType.String, (object)_item);
                        db.AddInParameter(cmd, "@bITDFlag", System.Data.DbType.Boolean, (object)_itdFlag);
                    }
                    break;

                case "NEXTUSERID":
                    // The using block disposes this command when the branch ends.
                    using (cmd = CPUtilities.GetStoredProcCommand(db, "GetNextUserDefinedID"))
                    {
                        db.AddInParameter(cmd, "@EntityCode", System.Data.DbType.String, (object)_code);
                        db.AddOutParameter(cmd, "@UserDefinedID", System.Data.DbType.String, 256);
                        using (new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            // Found is set to true without reading any row, whatever the procedure
                            // returns. Description is the @UserDefinedID output value through
                            // Convert.ToString, which turns null or DBNull into an empty string.
                            // Because Found is already true, the final step does not run the
                            // command again.
                            _found = true;
                            _description = Convert.ToString(db.GetParameterValue(cmd, "@UserDefinedID"));
                        }
                    }
                    break;

                case "WORKFLOW_REQUEST_STATUS_CODE":
                    // check to see if the request is in a workflow
                    using (cmd = CPUtilities.GetSqlStringCommand(db, "SELECT 1 FROM WorkflowProcessInstance WITH (NOLOCK) WHERE EntityId=@RequestId AND Completed=0"))
                    {
                        // The first query only tests for an uncompleted WorkflowProcessInstance
                        // row for this request, and that result alone decides Found.
                        db.AddInParameter(cmd, "@RequestId", System.Data.DbType.Guid, (object)new Guid(_code));
                        bool wasFound = false;
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            if (dr.Read())
                            {
                                wasFound = true;
                            }
                        }
                        _found = wasFound;
                    }
                    // Found stays true even if the follow-up query returns no row; in that case
                    // Description keeps its initial empty value.
                    if (_found)
                    {
                        // then check to see if there is a state description that matches the request
                        sqlString.Append("SELECT Code AS Description \n");
                        // The nested selects walk from the request's open process instance to its
                        // process definition, then to that definition's transition and the
                        // transition's target state, and return that state step's Code.
                        sqlString.Append(" FROM   WorkflowStateStep WITH (NOLOCK) \n");
                        sqlString.Append(" WHERE  StateStepId = (SELECT ToStateId \n");
                        sqlString.Append(" \t\t\t\t\t  FROM   WorkflowStateTransition WITH (NOLOCK) \n");
                        sqlString.Append(" \t\t\t\t\t  WHERE  TransitionId = (SELECT TransitionId \n");
                        sqlString.Append(" \t\t\t\t\t\t\t\t\t\t\t FROM   WorkflowProcessDefinition WITH (NOLOCK) \n");
                        sqlString.Append(" \t\t\t\t\t\t\t\t\t\t\t WHERE  WorkflowProcessDefinitionId IN (SELECT WFDefinitionProcessId \n");
                        sqlString.Append(" \t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\tFROM   WorkflowProcessInstance WITH (NOLOCK) \n");
                        sqlString.Append(" \t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\tWHERE  EntityId =@RequestId  \n");
                        sqlString.Append(" \t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t\t   AND Completed = 0))) \n");
                        using (cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString()))
                        {
                            // The request id is bound again because this is a new command with its
                            // own parameter collection.
                            db.AddInParameter(cmd, "@RequestId", System.Data.DbType.Guid, (object)new Guid(_code));
                            using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                            {
                                if (dr.Read())
                                {
                                    _description = (dr.GetString("Description") == null || dr.GetString("Description").Equals(DBNull.Value)) ? string.Empty : dr.GetString("Description");
                                }
                            }
                        }
                    }
                    break;

                case "ENTITY_NAME":
                    // The entity code picks the table and name column; every table is filtered on
                    // its own Guid key, which is bound to @Code below.
                    switch (_item)
                    {
                        case "CUS":
                            sqlString.Append("SELECT FullName as Description ");
                            sqlString.Append("FROM   Customer WITH (NOLOCK) ");
                            sqlString.Append("WHERE  CustomerId = @Code");
                            break;

                        case "ENG":
                            sqlString.Append("SELECT FullName as Description ");
                            sqlString.Append("FROM   Engagement WITH (NOLOCK) ");
                            sqlString.Append("WHERE  EngagementId = @Code");
                            break;

                        case "PRD":
                            sqlString.Append("SELECT ProductName as Description ");
                            sqlString.Append("FROM   Product WITH (NOLOCK) ");
                            sqlString.Append("WHERE  ProductId = @Code");
                            break;

                        case "REQ":
                            // For requests, the request number rather than a name is returned as
                            // Description.
                            sqlString.Append("SELECT RequestNum as Description ");
                            sqlString.Append("FROM   Request WITH (NOLOCK) ");
                            sqlString.Append("WHERE  RequestId = @Code");
                            break;

                        case "OPP":
                            sqlString.Append("SELECT FullName as Description ");
                            sqlString.Append("FROM   Opportunity WITH (NOLOCK) ");
                            sqlString.Append("WHERE  OpportunityId = @Code");
                            break;

                        case "GWG":
                            sqlString.Append("SELECT Name as Description ");
                            sqlString.Append("FROM   GlobalWorkgroup WITH (NOLOCK) ");
                            sqlString.Append("WHERE  GlobalWorkgroupId = @Code");
                            break;

                        case "WG":
                            sqlString.Append("SELECT Name as Description ");
                            sqlString.Append("FROM   Workgroup WITH (NOLOCK) ");
                            sqlString.Append("WHERE  WorkgroupId = @Code");
                            break;

                        case "PRDCAT":
                            sqlString.Append("SELECT ProductCategoryName as Description ");
                            sqlString.Append("FROM   ProductCategory WITH (NOLOCK) ");
                            sqlString.Append("WHERE  ProductCategoryId = @Code");
                            break;

                        case "PFC":
                            sqlString.Append("SELECT [Name] as Description ");
                            sqlString.Append("FROM   PortfolioCategory WITH (NOLOCK) ");
                            sqlString.Append("WHERE  PortfolioCategoryId = @Code");
                            break;

                        case "CAMCAT":
                            sqlString.Append("SELECT Name as Description ");
                            sqlString.Append("FROM   CampaignCategory WITH (NOLOCK) ");
                            sqlString.Append("WHERE  CampaignCategoryId = @Code");
                            break;

                        case "CAM":
                            sqlString.Append("SELECT Name as Description ");
                            sqlString.Append("FROM   Campaign WITH (NOLOCK) ");
                            sqlString.Append("WHERE  CampaignId = @Code");
                            break;

                        case "POR":
                            sqlString.Append("SELECT Name AS Description ");
                            sqlString.Append("FROM Portfolio WITH (NOLOCK) ");
                            sqlString.Append("WHERE PortfolioId = @Code");
                            break;

                        case "CMC":
                            sqlString.Append("SELECT Name as Description ");
                            sqlString.Append("FROM   CompetitorCategory WITH (NOLOCK) ");
                            sqlString.Append("WHERE  CategoryId = @Code");
                            break;

                        case "COM":
                            sqlString.Append("SELECT Name as Description ");
                            sqlString.Append("FROM   Competitors WITH (NOLOCK) ");
                            sqlString.Append("WHERE  CompetitorId = @Code");
                            break;
                    }
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    if (_item == "ENG")
                    {
                        db.AddInParameter(cmd,
                                          "@AlternateNameSeparator",
                                          System.Data.DbType.String,
                                          (object)settings.AlternateNameSeparator);
                    }
                    // Parsed as a Guid for every entity code, so sId must be Guid text.
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));

                    break;

                case "BILLINGOFFICE":
                    sqlString.Append("SELECT Description FROM BillingOffice WITH (NOLOCK) WHERE BillingOfficeId = @code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "BILLINGROLE":
                    sqlString.Append("SELECT Description FROM BillingRole WITH (NOLOCK) WHERE BillingRoleId = @code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "CODEDETAIL":
                    // Two columns are selected, but the final step reads only Description.
                    sqlString.Append("SELECT CodeDetail, Description FROM CodeDetail WITH (NOLOCK) WHERE CodeDetail = @code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "COMPETITOR":
                    // Soft-deleted competitors are excluded, matching the filter on Queue.
                    sqlString.Append("SELECT Name as Description FROM Competitors WITH (NOLOCK) WHERE Deleted = 0 AND CompetitorId = @code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "LOGGEDINUSERNAME":
                    sqlString.Append("SELECT FullName as Description FROM Resources WITH (NOLOCK) WHERE ResourceId = @code");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@Code", System.Data.DbType.Guid, (object)new Guid(_code));
                    db.AddInParameter(cmd, "@NameSep", System.Data.DbType.String, (object)settings.AlternateNameSeparator);
                    break;

                case "GETENTITYSUBENTITIES":
                    // A stored procedure instead of SQL text; the final step still reads the
                    // Description column of its first result row.
                    cmd = CPUtilities.GetStoredProcCommand(db, "UIAdditionalEntityHasRecords");
                    db.AddInParameter(cmd, "@ParentEntity", System.Data.DbType.String, (object)_item);
                    db.AddInParameter(cmd, "@ParentEntityId", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "GETFULLNAME":
                    // The name parts come from _item, _code and _lang as GetFullName sets them, in
                    // first, middle, last order.
                    sqlString.Append("SELECT dbo.F_GetFullName(@FirstName, @MiddleName, @LastName) as Description");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@FirstName", System.Data.DbType.String, (object)_item);
                    db.AddInParameter(cmd, "@MiddleName", System.Data.DbType.String, (object)_code);
                    db.AddInParameter(cmd, "@LastName", System.Data.DbType.String, (object)_lang);
                    break;

                case "GETSECTIONNAME":

                    // Same cache scheme as CAPTION, but with the prefix Section and no item part:
                    // language E, profile ITD and key K give Section.E.ITD.K. The read here comes
                    // from the ALBEZOSETTINGS region.
                    bCheckCache = true;
                    cacheKey = String.Format("Section.{0}.{1}.{2}", _lang, ((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString(), _code);

                    this._description = MemCacheExtension.CacheGet<string>(this._description, cacheKey, CacheRegion.ALBEZOSETTINGS, false, CacheSerializer.Default);


                    if (_description == null)
                    {

                        // When the section is linked to page content, the short content in the
                        // requested language is returned; otherwise the plain section name is
                        // returned. The section is reached through the section item whose key is
                        // given.
                        sqlString.Append("SELECT CASE  ");
                        sqlString.Append("         WHEN s.pagecontentid IS NOT NULL ");
                        sqlString.Append("         THEN (SELECT contentshort ");
                        sqlString.Append("               FROM   pagecontent p WITH (NOLOCK) ");
                        sqlString.Append("               WHERE  p.pagecontentid = s.pagecontentid ");
                        sqlString.Append("                      AND LANGUAGE = @lang) ");
                        sqlString.Append("         ELSE sectionname ");
                        sqlString.Append("       END AS DESCRIPTION ");
                        sqlString.Append("FROM   section s WITH (NOLOCK) ");
                        sqlString.Append("       JOIN sectionitem si WITH (NOLOCK) ");
                        sqlString.Append("         ON s.sectionkey = si.sectionkey ");
                        sqlString.Append("WHERE  sectionitemkey = @code");
                        cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());

                        db.AddInParameter(cmd, "@lang", System.Data.DbType.String, (object)_lang);
                        db.AddInParameter(cmd, "@code", System.Data.DbType.String, (object)_code);
                    }

                    break;

                case "GETSECTIONITEMNAME":

                    // The prefix SectionItem keeps these cache entries apart from Section entries
                    // built from the same key.
                    bCheckCache = true;
                    cacheKey = String.Format("SectionItem.{0}.{1}.{2}", _lang, ((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString(), _code);

                    this._description = MemCacheExtension.CacheGet<string>(this._description, cacheKey, CacheRegion.ALBEZOSETTINGS, false, CacheSerializer.Default);


                    if (_description == null)
                    {
                        // Same rule as for sections, applied to the section item row itself:
                        // localized short content when pagecontentid is set, else sectionitemname.
                        sqlString.Append("SELECT CASE  ");
                        sqlString.Append("         WHEN pagecontentid IS NOT NULL ");
                        sqlString.Append("         THEN (SELECT contentshort ");
                        sqlString.Append("               FROM   pagecontent p WITH (NOLOCK) ");
                        sqlString.Append("               WHERE  p.pagecontentid = s.pagecontentid ");
                        sqlString.Append("                      AND LANGUAGE = @lang) ");
                        sqlString.Append("         ELSE sectionitemname ");
                        sqlString.Append("       END AS Description ");
                        sqlString.Append("FROM   sectionitem s WITH (NOLOCK) ");
                        sqlString.Append("WHERE  sectionitemkey = @code");
                        cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());

                        db.AddInParameter(cmd, "@lang", System.Data.DbType.String, (object)_lang);
                        db.AddInParameter(cmd, "@Code", System.Data.DbType.String, (object)_code);
                    }

                    break;

                case "GETROLENAME":
                    // RoleId is a uniqueidentifier, so the string from GetRoleName is parsed here
                    // and must be valid Guid text.
                    sqlString.Append("SELECT Name as Description FROM Role WITH (NOLOCK) WHERE RoleId = @RoleId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@RoleId", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;
               
                case "GETFEATURENAME":
                    sqlString.Append("SELECT Name as Description FROM FeatureDescription WITH (NOLOCK) WHERE FeatureCode = @FeatureCode ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    // Feature codes are text, so no Guid parsing happens in this branch.
                    db.AddInParameter(cmd, "@FeatureCode", System.Data.DbType.String, (object)_code);
                    break;

                case "GET_CUSTOMERNAME":
                    sqlString.Append("SELECT Name  as Description FROM Customer WITH (NOLOCK) WHERE CustomerId = @CustomerId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "GET_LOGINID":
                    // Looks up the login by the resource id stored on SQLLogin.
                    sqlString.Append("SELECT LoginId as Description FROM SQLLogin WITH (NOLOCK) WHERE ResourceId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;

                case "GET_EMAIL":
                    sqlString.Append("SELECT EmailAddress as Description FROM ResourceAddress WITH (NOLOCK) WHERE ResourceId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(db, sqlString.ToString());
                    db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, (object)new Guid(_code));
                    break;
            }

            // A non-null _description here can only come from the cache, because bCheckCache is
            // set only in the three cached branches, and each of them replaces _description with
            // the cache result first.
            if (bCheckCache == true && _description != null)
            {
                _found = true;
            }
            else if (cmd != null && !_found)
            {
                // Runs when a command was built and no branch has already set Found. Only the
                // first row is read, so extra rows are ignored; no row leaves Found false and
                // Description unchanged.
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (dr.Read())
                    {
                        _found = true;
                        _description = dr.GetString("Description");

                        // Only a value just read for one of the cached lookups is written back
                        // under cacheKey, into the ALBEZOSHARED region.
                        if (bCheckCache == true)
                        {
                            MemCacheExtension.CachePut<string>(this._description, cacheKey, CacheRegion.ALBEZOSHARED, default(TimeSpan?), false, false, CacheSerializer.Default);

                        }

                    }
                }
            }

            // Disposes the command for the branches that did not wrap it in a using block.
            if (cmd != null)
                cmd.Dispose();
        }
        #endregion
    }
}

/*
 * Runs one of many named resource checks, or a few updates, against the database as a CSLA command
 * object. Each static factory creates a fresh instance and loads its inputs into the private
 * managed properties: action, the shared string slots code1 to code3, the ids, effectiveDate and
 * updated. It then calls DataPortal_Execute directly in the caller's process. DataPortal_Execute
 * switches on action and runs the matching SQL text, stored procedure, metadata lookup or helper
 * call. It writes the answer into Found, OutputField, OutputDate, OutputDecimal,
 * OutputEnterpriseUrl, OutputSSLEnabled or bForcePasswordChange, depending on the action. When the
 * signature check deletes rows, the resource's user-security cache entry is removed before the
 * reader, command and connection are disposed.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Inputs and results live in CSLA managed fields registered below, so the single instance each
    /// factory returns carries both what was asked and the answer.
    /// </summary>
    [Serializable]
    public class ResourceCommand : CPCommandBase<ResourceCommand>
    {
        // Server-side manipulation variables
        private string action
        {
            // Selects the branch of DataPortal_Execute. Matching is exact and case-sensitive, so
            // "IsUser_RM" must keep its mixed case. A value with no matching case runs no query
            // and leaves every output at its default.
            get { return ReadProperty(actionProperty); }
            set { LoadProperty(actionProperty, value); }
        }

        private string code1
        {
            // General string input whose meaning depends on action: a history type, country code,
            // first name, email, login id, field name, password, or a GUID in text form.
            // VIEW_RATING, IS_RM, HAVE_ACTIVE_DATE and EXISTS_ACTIVE_DATE parse it with new Guid,
            // which throws FormatException when it is malformed.
            get { return ReadProperty(code1Property); }
            set { LoadProperty(code1Property, value); }
        }

        private Guid globalWorkgroupId
        {
            get { return ReadProperty(globalWorkgroupIdProperty); }
            set { LoadProperty(globalWorkgroupIdProperty, value); }
        }

        private Guid workgroupId
        {
            // Workgroup that WG_ACCESS and USER_ACCESS_WG look for among the workgroups returned
            // for the resource.
            get { return ReadProperty(workgroupIdProperty); }
            set { LoadProperty(workgroupIdProperty, value); }
        }

        private Guid resourceId
        {
            // Subject of most actions. Upper-cased, it is also the key of the cache entry removed
            // at the end of DataPortal_Execute after LICENSE_SIGNATURE deletes rows.
            get { return ReadProperty(resourceIdProperty); }
            set { LoadProperty(resourceIdProperty, value); }
        }

        private string code2
        {
            // Second string slot: the postal code for POSTAL_CODE, the middle name for SAME_NAME
            // and the last name for PASSWORD_NAME.
            get { return ReadProperty(code2Property); }
            set { LoadProperty(code2Property, value); }
        }

        private string code3
        {
            // Third string slot: the last name for SAME_NAME and the candidate password for
            // PASSWORD_NAME.
            get { return ReadProperty(code3Property); }
            set { LoadProperty(code3Property, value); }
        }

        public DateTime effectiveDate
        {
            // Date input for the effective-date and history actions. It is public to read but set
            // only by the factories. GetLatestWorkgroupMemberStatus stores DateTime.MaxValue here
            // when no date is given.
            get { return ReadProperty(effectiveDateProperty); }
            private set { LoadProperty(effectiveDateProperty, value); }
        }

        public bool updated
        {
            // Caller-supplied flag, read only by the CHECK_WGHISTORY branch for the "act" and
            // "uns" types. It is separate from the Updated column that the same branch reads from
            // WorkgroupHistoryMember.
            get { return ReadProperty(updatedProperty); }
            private set { LoadProperty(updatedProperty, value); }
        }

        /// <summary>
        /// The getters and setters above read and load through these PropertyInfo objects, so each
        /// registration's lambda must name the property that uses it.
        /// </summary>
        public static readonly PropertyInfo<string> actionProperty = RegisterProperty<string>(p => p.action);
        public static readonly PropertyInfo<string> code1Property = RegisterProperty<string>(p => p.code1);
        public static readonly PropertyInfo<Guid> globalWorkgroupIdProperty = RegisterProperty<Guid>(p => p.globalWorkgroupId);
        public static readonly PropertyInfo<Guid> workgroupIdProperty = RegisterProperty<Guid>(p => p.workgroupId);
        public static readonly PropertyInfo<Guid> resourceIdProperty = RegisterProperty<Guid>(p => p.resourceId);
        public static readonly PropertyInfo<string> code2Property = RegisterProperty<string>(p => p.code2);
        public static readonly PropertyInfo<string> code3Property = RegisterProperty<string>(p => p.code3);
        public static readonly PropertyInfo<DateTime> effectiveDateProperty = RegisterProperty<DateTime>(p => p.effectiveDate);
        public static readonly PropertyInfo<bool> updatedProperty = RegisterProperty<bool>(p => p.updated);

        // Client-side properties
        public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<bool>(c => c.Found);
        /// <summary>
        /// Boolean result for most existence and permission checks. Several factories reset it to
        /// false, and many branches set it only on a hit, so false means "not found" or "not
        /// allowed".
        /// </summary>
        public bool Found
        {
            get { return ReadProperty(FoundProperty); }
            set { LoadProperty(FoundProperty, value); }
        }

        public static readonly PropertyInfo<string> OutputFieldProperty = RegisterProperty<string>(c => c.OutputField);

        /// <summary>
        /// String result whose content depends on action. It can hold an access level "1" to "4", a
        /// short numeric code from the duplicate, password and history checks, a list of postal
        /// formats, an error description, a period id or an upper-cased history type. It keeps its
        /// default when a branch has nothing to report.
        /// </summary>
        public string OutputField
        {
            get { return ReadProperty(OutputFieldProperty); }
            set { LoadProperty(OutputFieldProperty, value); }
        }

        public static readonly PropertyInfo<DateTime> OutputDateProperty = RegisterProperty<DateTime>(c => c.OutputDate);
        /// <summary>
        /// Date result, set by CHECK_WGHISTORY together with its "6" and "4" codes and by
        /// LATEST_WGMEMBER_STATUS.
        /// </summary>
        public DateTime OutputDate
        {
            get { return ReadProperty(OutputDateProperty); }
            set { LoadProperty(OutputDateProperty, value); }
        }

        public static readonly PropertyInfo<decimal> OutputDecimalProperty = RegisterProperty<decimal>(c => c.OutputDecimal);
        /// <summary>
        /// Set only by ADVANCEBALANCE. It is zero both for a NULL balance and when no payroll row
        /// exists.
        /// </summary>
        public decimal OutputDecimal
        {
            get { return ReadProperty(OutputDecimalProperty); }
            set { LoadProperty(OutputDecimalProperty, value); }
        }

        public static readonly PropertyInfo<string> OutputEnterpriseUrlProperty = RegisterProperty<string>(c => c.OutputEnterpriseUrl);
        /// <summary>
        /// Filled only by ENTERPRISEURL, together with OutputSSLEnabled. It is empty when the
        /// server settings table has no row.
        /// </summary>
        public string OutputEnterpriseUrl
        {
            get { return ReadProperty(OutputEnterpriseUrlProperty); }
            set { LoadProperty(OutputEnterpriseUrlProperty, value); }
        }

        public static readonly PropertyInfo<bool> OutputSSLEnabledProperty = RegisterProperty<bool>(c => c.OutputSSLEnabled);
        /// <summary>
        /// Filled only by ENTERPRISEURL. It is false when the server settings table has no row.
        /// </summary>
        public bool OutputSSLEnabled
        {
            get { return ReadProperty(OutputSSLEnabledProperty); }
            set { LoadProperty(OutputSSLEnabledProperty, value); }
        }

        public static readonly PropertyInfo<bool> bForcePasswordChangeProperty = RegisterProperty<bool>(c => c.bForcePasswordChange);

        /// <summary>
        /// Filled only by CHECK_FORCEPASSWORDCHANGE. It is false when PasswordSettings has no row.
        /// </summary>
        public bool bForcePasswordChange
        {
            get { return ReadProperty(bForcePasswordChangeProperty); }
            set { LoadProperty(bForcePasswordChangeProperty, value); }

        }

        #region "Factory Methods"
        /// <summary>
        /// Checks whether the password settings force a password change.
        /// </summary>
        public static ResourceCommand CheckForcePasswordChange()
        {
            // Needs no inputs beyond action, because the branch reads only the first row of the
            // password settings table.
            var cmd = new ResourceCommand();
            cmd.action = "CHECK_FORCEPASSWORDCHANGE";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Checks if Resource has existing WgHistory with effDate parameter
        /// </summary>
        /// <param name="GWgId">Global WorkgroupId</param>
        /// <param name="WgId">WorkgroupId</param>
        /// <param name="RId">ResourceId</param>
        /// <param name="effDate">Effective Date</param>
        /// <param name="sType">Change Type: TRF, UNS, DEL</param>
        public static ResourceCommand CheckUpdateWorkgroupHistoryMember(Guid GWgId, Guid WgId, Guid RId, DateTime effDate, string sType, bool updated)
        {
            // The CHECK_WGHISTORY branch reads resourceId, effectiveDate, updated and the type in
            // code1.
            var cmd = new ResourceCommand();
            cmd.globalWorkgroupId = GWgId;
            cmd.workgroupId = WgId;
            cmd.resourceId = RId;
            // The branch compares this with the lower-case codes "act", "trf", "uns" and "del"
            // using ordinary string equality. Upper-case values such as "TRF" therefore match no
            // test and return OutputField "0".
            cmd.code1 = sType;
            cmd.updated = updated;
            cmd.effectiveDate = effDate;
            cmd.action = "CHECK_WGHISTORY";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check if Postal Code is in accordance with Postal Code Validation Format (IF country's PostalCodeValidation flag is 1)
        /// </summary>
        public static ResourceCommand CheckPostalCode(string countryCode, string postalCode)
        {
            // The POSTAL_CODE branch reads code2.Length first, so postalCode must not be null. An
            // empty postal code skips the lookup and counts as passing, leaving OutputField
            // untouched.
            var cmd = new ResourceCommand();
            cmd.code1 = countryCode;
            cmd.code2 = postalCode;
            cmd.action = "POSTAL_CODE";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Sets OutputField to "6" when another non-deleted resource has the same first, middle and
        /// last names, compared upper-cased. resourceId is excluded so a resource never matches
        /// itself, and no match leaves OutputField at its default.
        /// </summary>
        public static ResourceCommand CheckSameName(string firstName, string middleName, string lastName, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = firstName;
            cmd.code2 = middleName;
            cmd.code3 = lastName;
            cmd.resourceId = resourceId;
            cmd.action = "SAME_NAME";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Returns OutputField "-34" when the password settings flag is on and the password
        /// contains the first or the last name, ignoring case. Otherwise OutputField keeps its
        /// default.
        /// </summary>
        public static ResourceCommand ValidatePasswordAndName(string firstName, string lastName, string password)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = firstName;
            cmd.code2 = lastName;
            cmd.code3 = password;
            cmd.action = "PASSWORD_NAME";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// OutputField becomes "10" when the address belongs to another resource that is both
        /// non-deleted and licensed.
        /// </summary>
        public static ResourceCommand CheckSameEmail(string email, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = email;
            cmd.resourceId = resourceId;
            cmd.action = "SAME_EMAIL";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found is true when the resource is a non-deleted employee with at least one
        /// non-historical workgroup membership whose workgroup and global workgroup rows exist.
        /// </summary>
        public static ResourceCommand IsLicensed(Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.resourceId = resourceId;
            cmd.action = "IS_LICENSED";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// OutputField becomes "7" when another non-deleted resource holds the same SQL login id.
        /// </summary>
        public static ResourceCommand CheckSameSqlLogin(string sqlLoginId, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = sqlLoginId;
            cmd.resourceId = resourceId;
            cmd.action = "SAME_SQLLOGIN";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// OutputField becomes "8" when another non-deleted resource holds the same NT login id.
        /// Both login checks read the SQLLogin table, through different columns.
        /// </summary>
        public static ResourceCommand CheckSameNTLogin(string ntLoginId, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = ntLoginId;
            cmd.resourceId = resourceId;
            cmd.action = "SAME_NTLOGIN";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found is true when an un-updated history row of type sType for the resource has an
        /// F_DropTime value equal to effdate as passed.
        /// </summary>
        public static ResourceCommand CheckExistEffDateForWorkgroup(DateTime effdate, string sType, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = sType;
            cmd.resourceId = resourceId;
            cmd.effectiveDate = effdate;
            cmd.action = "EXISTS_EFFDATE_FOR_WORKGROUP";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found is true when a ManagerChanges row for the resource has exactly this effective date
        /// and at least one of its three manager ids differs from the fixed GUID written in the
        /// query.
        /// </summary>
        public static ResourceCommand CheckExistEffDateForApprovers(DateTime effdate, string sType, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = sType;
            cmd.resourceId = resourceId;
            cmd.effectiveDate = effdate;
            cmd.action = "EXISTS_EFFDATE_FOR_APPROVERS";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Checks if Resource has existing WgHistory with effDate parameter
        /// </summary>
        /// <param name="effdate">Effective Date</param>
        /// <param name="resourceId">ResourceId</param>
        public static ResourceCommand CheckExistEffDate1(DateTime effdate, Guid resourceId)
        {
            // Found is true only when F_DropTime of the current server time is earlier than
            // effdate and an un-updated "act" row has an F_DropTime value later than effdate.
            var cmd = new ResourceCommand();
            cmd.resourceId = resourceId;
            cmd.effectiveDate = effdate;
            cmd.action = "EXISTS_EFFDATE_1";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found starts false and becomes true only when dbo.F_FindResourceFeature returns true for
        /// the resource with the 'SMA' code.
        /// </summary>
        public static ResourceCommand CheckUserFullAccess(Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.Found = false;
            cmd.action = "USER_FULL_ACCESS";
            cmd.resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Does resource have WG access to specified WG
        /// </summary>
        public static ResourceCommand CheckUserAccessWorkgroup(Guid resourceId, Guid workgroupId)
        {
            // Found is true when the workgroup appears among those returned by
            // FT_GetAdministeredWorkGroup for the resource.
            var cmd = new ResourceCommand();
            cmd.Found = false;
            cmd.action = "USER_ACCESS_WG";
            cmd.resourceId = resourceId;
            cmd.workgroupId = workgroupId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// If password is empty
        /// </summary>
        public static ResourceCommand CheckIfPasswordEmpty(Guid resourceId)
        {
            // Found is true when the stored web password is NULL, or equals the empty string
            // encrypted with a key built from the resource id. A missing resource row leaves it
            // false.
            var cmd = new ResourceCommand();
            cmd.Found = false;
            cmd.action = "PASSWORD_EMPTY";
            cmd.resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check if the specified resource exists, is an employee, deleted and if the DisableLogin flag is set
        /// </summary>
        public static ResourceCommand CheckResourceLockedOut(Guid resourceId)
        {
            // Found mirrors DisableLogin for a non-deleted employee. A missing, deleted or
            // non-employee resource leaves it false.
            var cmd = new ResourceCommand();
            cmd.Found = false;
            cmd.action = "RESOURCE_LOCKED";
            cmd.resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        public static ResourceCommand CheckIfHaveActiveDate(Guid resourceId, Guid resourceRateId)
        {
            var cmd = new ResourceCommand();
            cmd.action = "HAVE_ACTIVE_DATE";
            cmd.Found = false;
            cmd.resourceId = resourceId;
            // The rate id travels as text in code1, and the HAVE_ACTIVE_DATE branch parses it back
            // into a Guid.
            cmd.code1 = resourceRateId.ToString();
            cmd.DataPortal_Execute();
            return cmd;
        }

        public static ResourceCommand CheckExistActiveDate(Guid resourceId, string resourceRateId, DateTime effectiveDate)
        {
            var cmd = new ResourceCommand();
            cmd.action = "EXISTS_ACTIVE_DATE";
            cmd.resourceId = resourceId;
            // A null rate id becomes an empty string, which makes EXISTS_ACTIVE_DATE drop the rate
            // exclusion from its query. Any other value must be a valid GUID string, or the branch
            // throws FormatException.
            cmd.code1 = resourceRateId == null ? string.Empty : resourceRateId;
            cmd.effectiveDate = effectiveDate;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// If resource is used for federal audit
        /// </summary>
        public static ResourceCommand CheckIfFederalAudit(Guid resourceId)
        {
            // Found is true when the resource is linked to a non-deleted engagement flagged
            // FedAudit, either as a projected resource or through a task assignment.
            var cmd = new ResourceCommand();
            cmd.action = "FEDERAL_AUDIT";
            cmd.Found = false;
            cmd.resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found reports whether any ResourceFeature or ResourceRole rows were deleted because
        /// their stored signature was NULL or did not match. Such deletions also remove the
        /// resource's user-security cache entry.
        /// </summary>
        public static ResourceCommand CheckLicenseSignatures(Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.action = "LICENSE_SIGNATURE";
            cmd.resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// The password check is delegated to Session, and OutputField receives the error
        /// description it returns.
        /// </summary>
        public static ResourceCommand VerifyPassword(string password, Guid resourceId)
        {
            var cmd = new ResourceCommand();
            cmd.action = "VERIFY_PASSWORD";
            cmd.code1 = password;
            cmd.resourceId = resourceId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the field is mandatory for entities doesn't have standard table
        /// </summary>
        public static ResourceCommand IsFieldMandatory(string field)
        {
            // Found comes from IsFieldMandatory on the first metadata item for code1 under
            // "ResourceEntity". An empty item list gives false.
            var cmd = new ResourceCommand();
            cmd.action = "FIELD_MANDATORY";
            cmd.Found = false;
            cmd.code1 = field;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determine if the field is editable for entities doesn't have standard table
        /// </summary>
        public static ResourceCommand IsNotEditable(string field)
        {
            // Found is true only when the first metadata item's NotEditable value is exactly the
            // string "1".
            var cmd = new ResourceCommand();
            cmd.action = "NOT_EDITABLE";
            cmd.Found = false;
            cmd.code1 = field;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Check if Resource has unapproved expense or Advance
        /// </summary>
        public static ResourceCommand CheckHaveUnapprovedExpense(Guid resId)
        {
            // Found is true for a non-deleted expense report whose status is neither 'A' nor 'R'
            // and which carries a positive advance, returned cash or returned currency amount.
            var cmd = new ResourceCommand();
            cmd.resourceId = resId;
            cmd.action = "UNAPPROVED_EXPENSE";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Checks whether the Resource has access to the specific workgroup.
        /// </summary>
        public static ResourceCommand HaveWorkGroupAccess(Guid resId, Guid wgId)
        {
            // Unlike CheckUserAccessWorkgroup, this searches FT_GetAccessibleWorkGroups, not the
            // administered-workgroup list.
            var cmd = new ResourceCommand();
            cmd.resourceId = resId;
            cmd.workgroupId = wgId;
            cmd.action = "WG_ACCESS";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found is true when the CheckIfOnline stored procedure returns any row for the resource.
        /// </summary>
        public static ResourceCommand CheckIfOnline(Guid resId)
        {
            var cmd = new ResourceCommand();
            cmd.resourceId = resId;
            cmd.action = "ONLINE";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// sViewerId must be a GUID string. Found is true when SV_ResourceViewRight returns 1 in
        /// its first column.
        /// </summary>
        public static ResourceCommand ViewResourceRating(Guid resId, string sViewerId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = sViewerId;
            cmd.resourceId = resId;
            cmd.action = "VIEW_RATING";
            cmd.DataPortal_Execute();
            return cmd;
        }

        public static ResourceCommand IsResourceManager(Guid resId, string sViewerId)
        {
            var cmd = new ResourceCommand();
            cmd.code1 = sViewerId;
            cmd.resourceId = resId;
            cmd.action = "IS_RM";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found is true when the resource appears in WorkgroupResourceManagers, or holds a role
        /// listed in WorkgroupRoleManagers.
        /// </summary>
        public static ResourceCommand IsUserResourceManager(Guid resId)
        {
            var cmd = new ResourceCommand();
            cmd.resourceId = resId;
            cmd.action = "IsUser_RM";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Found and OutputDecimal report the payroll advance balance. A NULL balance reads as
        /// zero.
        /// </summary>
        public static ResourceCommand AdvanceBalance(Guid resId)
        {
            var cmd = new ResourceCommand();
            cmd.resourceId = resId;
            cmd.action = "ADVANCEBALANCE";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// OutputField receives the period id that FIPI_GetPeriodID returns for the server's
        /// current date. It stays unset when that value is NULL.
        /// </summary>
        public static ResourceCommand GetCurrentIPIPeriod()
        {
            var cmd = new ResourceCommand();
            cmd.action = "CURRENT_IPI_PERIOD";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// OutputField gets "1", "2", "3" or "4" from the resource's feature codes; the USER_ACCESS
        /// branch sets their precedence.
        /// </summary>
        public static ResourceCommand DetermineUserAccess(Guid resId)
        {
            var cmd = new ResourceCommand();
            cmd.action = "USER_ACCESS";
            cmd.resourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Writes to Resources: clears failed login attempts and DisableLogin, resets PasswordSet
        /// and records the logged-in user as updater. Found is true when a row was updated.
        /// </summary>
        public static ResourceCommand UnlockResource(Guid resId)
        {
            var cmd = new ResourceCommand();
            cmd.action = "UNLOCKRESOURCE";
            cmd.resourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Reads the server settings row into OutputEnterpriseUrl and OutputSSLEnabled, with Found
        /// telling whether a row existed.
        /// </summary>
        public static ResourceCommand GetEnterpriseUrl()
        {
            var cmd = new ResourceCommand();
            cmd.action = "ENTERPRISEURL";
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Determines if the User is unassigned to any workgroups
        /// </summary>
        public static ResourceCommand CheckIfUserUnassigned(Guid resId)
        {
            // Found is true for an existing, non-deleted resource that has no non-historical
            // workgroup membership. An unknown id gives false.
            var cmd = new ResourceCommand();
            cmd.action = "CHECK_USER_UNASSIGNED";
            cmd.resourceId = resId;
            cmd.DataPortal_Execute();
            return cmd;
        }

        /// <summary>
        /// Gets the latest status of a workgroup member for a given resource at a specific date
        /// </summary>
        public static ResourceCommand GetLatestWorkgroupMemberStatus(Guid resId, DateTime? atDate = null)
        {
            var cmd = new ResourceCommand();
            cmd.action = "LATEST_WGMEMBER_STATUS";
            cmd.resourceId = resId;
            // With no date, DateTime.MaxValue makes the strict less-than filter accept every
            // history row, so the latest row overall is returned.
            cmd.effectiveDate = atDate != null ? atDate.Value : DateTime.MaxValue;
            cmd.DataPortal_Execute();
            return cmd;
        }
        #endregion
        #region "Factory Method Implementations"
        #region "DataPortalMethods"
        /// <summary>
        /// Command Executions for all action
        /// </summary>
        protected override void DataPortal_Execute()
        {
            // The database and a separate SqlConnection are created up front. Only the
            // LICENSE_SIGNATURE deletes open conn, but it is disposed at the end for every action.
            var m_database = CPUtilities.CreateDatabase();
            var conn = (SqlConnection)m_database.CreateConnection();
            var sb = new StringBuilder();
            DbCommand cmd = null;
            CPSafeDataReader reader = null;
            // Parsed before the switch, so every action needs a GUID string under "LoggedInUser"
            // in the CSLA global context, although only UNLOCKRESOURCE uses it. A malformed value
            // throws FormatException before any query runs.
            var loggedInUserId = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            // Counts rows deleted by LICENSE_SIGNATURE. A positive total triggers the cache
            // removal after the switch.
            var count = 0;

            switch (action)
            {
                case "USER_FULL_ACCESS":
                    sb.Append("select dbo.F_FindResourceFeature(@ResourceId,'SMA')");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    // The scalar function's first column is read as a boolean. With no row or a
                    // false value, Found keeps the false the factory set.
                    if (reader.Read() && reader.GetBoolean(0) == true)
                    {
                        Found = true;
                    }
                    break;
                case "WG_ACCESS":
                    // Any row the table function returns for this workgroup counts as access. The
                    // literal arguments are passed as written.
                    sb.Append("SELECT * FROM dbo.FT_GetAccessibleWorkGroups(@ResourceId , 1, 0, 0, Null) ");
                    sb.Append("WHERE WorkgroupId =@WorkgroupId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, workgroupId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;
                    break;

                case "USER_ACCESS_WG":
                    // Any row from the administered-workgroup function for this workgroup sets
                    // Found; no row sets it false.
                    sb.Append("SELECT * FROM dbo.FT_GetAdministeredWorkGroup(@ResourceId) WHERE WorkGroupId=@WorkgroupId");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@WorkgroupId", DbType.Guid, workgroupId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;
                    break;
                case "USER_ACCESS":
                    var Access = false;
                    var Access2 = false;
                    var Access3 = false;
                    // Only three feature codes are fetched. Each row sets its own flag, so the
                    // order the rows arrive in does not matter.
                    sb.Append("select FeatureCode from FT_GetResourceFeature(@ResourceId) where FeatureCode in ('SMA','MGW','MW')");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));

                    while (reader.Read())
                    {
                        if (reader.GetString("FeatureCode") == "SMA")
                        {
                            Access = true;
                        }

                        if (reader.GetString("FeatureCode") == "MGW")
                        {
                            Access2 = true;
                        }

                        if (reader.GetString("FeatureCode") == "MW")
                        {
                            Access3 = true;
                        }
                    }
                    // Precedence picks the first flag set: SMA gives "1", else MGW "2", else MW
                    // "3", else "4". For example, rows MW and MGW yield "2", and no rows yield
                    // "4".
                    if (Access == true)
                    {
                        OutputField = "1";
                    }
                    else if (Access2 == true)
                    {
                        OutputField = "2";
                    }
                    else if (Access3 == true)
                    {
                        OutputField = "3";
                    }
                    else
                    {
                        OutputField = "4";
                    }
                    break;
                case "PASSWORD_EMPTY":
                    // Encrypting an empty string with the resource-specific key gives the value
                    // the stored password is compared against.
                    var pass = String.Empty;
                    var cr = new Crypto();
                    cr.GenerateKey(resourceId.ToString().FormatGuid(false));
                    pass = cr.Encrypt(String.Empty);

                    sb.Append("SELECT WebPassword FROM Resources with(nolock) WHERE ResourceId = @ResourceId");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    // A NULL column or a match with the encrypted empty string counts as empty. A
                    // missing resource row leaves Found false.
                    if (reader.Read() && (reader.IsDBNull(0) || reader.GetString(0) == pass))
                    {
                        Found = true;
                    }
                    break;
                case "RESOURCE_LOCKED":
                    // The filter keeps only employees of type 'E' that are not deleted, so any
                    // other resource reads as not locked.
                    sb.Append("SELECT DisableLogin From Resources with(nolock) Where ResourceId=@ResourceId and ResourceType = 'E' and Deleted = 0x0");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = reader.GetBoolean("DisableLogin") ? true : false;
                    }
                    break;
                case "ONLINE":
                    // The stored procedure's result is judged only by whether it returns a row;
                    // its columns are not read.
                    Found = false;
                    cmd = CPUtilities.GetStoredProcCommand(m_database, "CheckIfOnline");
                    m_database.AddInParameter(cmd, "@myid", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = true;
                    }
                    break;
                case "VIEW_RATING":
                    Found = false;
                    cmd = CPUtilities.GetStoredProcCommand(m_database, "SV_ResourceViewRight");
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    // code1 carries the viewer id as text, and a malformed string throws
                    // FormatException here before the procedure runs.
                    m_database.AddInParameter(cmd, "@ViewerId", DbType.Guid, new Guid(code1));
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read() && reader.GetInt32(0) == 1)
                    {
                        Found = true;
                    }
                    break;
                case "IS_RM":
                    Found = false;
                    // The resource being checked goes in as @MemberID, and the viewer id from
                    // code1 goes in as @ResourceId.
                    cmd = CPUtilities.GetSqlStringCommand(m_database, "select dbo.F_isMemberRManager(@MemberID, @ResourceId)");
                    m_database.AddInParameter(cmd, "@MemberID", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(code1));
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read() && reader.GetBoolean(0))
                    {
                        Found = true;
                    }
                    break;

                case "IsUser_RM":
                    Found = false;
                    // One batch: the role-based test runs only when no direct manager row was
                    // found. A single bit is then selected and read as Found.
                    sb.Append("DECLARE @RM BIT = 0x0; ");
                    sb.Append("IF EXISTS(SELECT TOP 1 1 ");
                    sb.Append("          FROM WorkgroupResourceManagers wr WITH (NOLOCK) ");
                    sb.Append("          WHERE wr.ResourceId = @ResourceId) ");
                    sb.Append("          SET @RM = 0x1; ");
                    sb.Append("IF @RM = 0x0 ");
                    sb.Append("AND EXISTS(SELECT TOP 1 1 ");
                    sb.Append("           FROM WorkgroupRoleManagers wr WITH (NOLOCK) ");
                    sb.Append("           INNER JOIN ResourceRole rr WITH (NOLOCK) ON wr.RoleId = rr.RoleId ");
                    sb.Append("           WHERE rr.ResourceId = @ResourceId) ");
                    sb.Append("           SET @RM = 0x1; ");
                    sb.Append("SELECT @RM; ");

                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read() && reader.GetBoolean(0))
                    {
                        Found = true;
                    }
                    break;
                case "CURRENT_IPI_PERIOD":
                    cmd = CPUtilities.GetSqlStringCommand(m_database, "select [dbo].[FIPI_GetPeriodID](getdate()) as PID");
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    // The period id may be NULL; in that case OutputField stays unset instead of
                    // receiving an empty string.
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        OutputField = reader.GetValue(0).ToString();
                    }
                    break;
                case "HAVE_ACTIVE_DATE":
                    // The given rate is excluded so it does not count itself. Any other active
                    // rate for the resource sets Found.
                    sb.Append("SELECT top 1 1 FROM ResourceRate with(nolock) WHERE ResourceId=@ResourceId and Active=1 and ResourceRateId!=@ResourceRateId");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@ResourceRateId", DbType.Guid, new Guid(code1));
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;

                    break;
                case "EXISTS_ACTIVE_DATE":
                    // An empty code1 drops the rate exclusion from the SQL, and @ResourceRateId is
                    // added only in the other case, so the query text and parameters stay matched.
                    if (code1 == string.Empty)
                    {
                        sb.Append("SELECT top 1 1 FROM ResourceRate with(nolock) WHERE ResourceId=@ResourceId and Active=1 and EffectiveDate=@EffectiveDate ");
                    }
                    else
                    {
                        sb.Append("SELECT top 1 1 FROM ResourceRate with(nolock) WHERE ResourceId=@ResourceId and Active=1 and ResourceRateId!=@ResourceRateId and EffectiveDate=@EffectiveDate ");
                    }

                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    if (code1 != string.Empty)
                        m_database.AddInParameter(cmd, "@ResourceRateId", DbType.Guid, new Guid(code1));

                    m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;

                    break;

                case "FEDERAL_AUDIT":


                    // First route: any projected-resource row on a non-deleted engagement flagged
                    // FedAudit.
                    sb.Append("SELECT Top 1 pr.ResourceId FROM ProjectedResources pr with(nolock) ");
                    sb.Append("INNER JOIN Engagement e with(nolock) ON pr.EngagementId = e.EngagementId and e.Deleted = 0x0 And e.FedAudit=0x1 ");
                    sb.Append("WHERE pr.ResourceId = @ResourceId ");

                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = true;
                    }
                    // The reader is disposed here, row or not, because the variable is reused for
                    // the second query when no row was found. The final dispose only reaches the
                    // last reader assigned.
                    reader.Dispose();

                    // A hit on the first query ends the branch. Otherwise the builder is emptied
                    // and the task-assignment route is tried.
                    if (Found) break;

                    sb.Length = 0;
                    // Second route: walks project, task and task assignment for the resource to a
                    // FedAudit engagement, skipping deleted rows at each level.
                    sb.Append("SELECT Top 1 TA.ResourceId FROM Project p with(nolock) ");
                    sb.Append("INNER JOIN Tasks t with(nolock) ON p.ProjectId = t.ProjectId and t.Deleted = 0x0 ");
                    sb.Append("INNER JOIN TaskAssignment ta with(nolock) ON t.TaskId = ta.TaskId and t.Deleted = 0x0 and ta.Deleted = 0x0 and ta.ResourceId = @ResourceId ");
                    sb.Append("INNER JOIN Engagement e  with(nolock) ON p.EngagementId = e.EngagementId And e.Deleted = 0x0 And e.FedAudit=0x1  ");
                    sb.Append("WHERE p.Deleted = 0x0 ");

                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = true;
                    }

                    break;
                case "POSTAL_CODE":
                    // errors collects the format strings of the country. They reach OutputField
                    // only when the final outcome is a failure.
                    var errors = string.Empty;
                    var postalCodePassed = true;

                    // An empty postal code is not checked and counts as passing. code2 must not be
                    // null, or Length throws.
                    if (code2.Length > 0)
                    {
                        sb.Append("SELECT c.Code, p.format, c.PostalCodeValidation ");
                        sb.Append("FROM PostalCode p with(nolock) ");
                        sb.Append("INNER JOIN Country c with(nolock) ON p.CountryCode = c.Code AND c.Deleted = 0x0 ");
                        sb.Append("AND c.Code=@CountryCode ");

                        cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                        m_database.AddInParameter(cmd, "@CountryCode", DbType.String, code1);
                        reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));

                        // One row per format defined for the country. A country with no format
                        // rows leaves the code passing.
                        while (reader.Read())
                        {
                            // Every format is appended before it is tested. A failure means the
                            // loop read every row without breaking, so the report then lists every
                            // format of the country, joined by ", ".
                            errors += (errors.Equals(String.Empty) ? String.Empty : ", ") + reader.GetString("format");
                            // This is reset for each format. A row whose PostalCodeValidation flag
                            // is off leaves it true, so the outcome is decided by the first
                            // validated format that matches, or otherwise by the last row read.
                            postalCodePassed = true;
                            if (reader.GetBoolean("PostalCodeValidation"))
                            {
                                var format = reader.GetString("format");
                                // Lengths must match exactly; for example, format "#####" rejects
                                // "1234" before any character is compared.
                                if (format.Length != code2.Length)
                                {
                                    postalCodePassed = false;
                                }
                                else
                                {
                                    // Characters are compared in lower case: 'x' needs a letter,
                                    // '#' needs a digit, and anything else must match literally.
                                    // For example, format "X#X #X#" accepts "a1b 2c3", because the
                                    // space matches itself and letters and digits sit where
                                    // required.
                                    for (var i = 0; i < format.Length; i++)
                                    {
                                        var c = Convert.ToChar(code2.Substring(i, 1).ToLower());
                                        var f = format.Substring(i, 1).ToLower();
                                        if (f.Equals("x"))
                                        {
                                            if (char.IsLetter(c))
                                            {
                                                continue;
                                            }
                                            postalCodePassed = false;
                                            break;
                                        }

                                        if (f.Equals("#"))
                                        {
                                            // char.IsNumber accepts any Unicode numeric character,
                                            // not only the ASCII digits 0 to 9.
                                            if (char.IsNumber(c))
                                            {
                                                continue;
                                            }
                                            postalCodePassed = false;
                                            break;
                                        }

                                        if (!f.Equals(c.ToString()))
                                        {
                                            postalCodePassed = false;
                                            break;
                                        }
                                    }
                                }

                                // The first validated format that matches clears the collected
                                // formats and stops reading, so no error text is returned.
                                if (postalCodePassed)
                                {
                                    errors = String.Empty;
                                    break;
                                }
                            }
                        }
                    }

                    // OutputField is written only on failure; a pass leaves it at its default.
                    if (!postalCodePassed)
                    {
                        OutputField = errors;
                    }
                    break;
                case "PASSWORD_NAME":
                    // Reads the first passwordSettings row; with no row, the name check does not
                    // run.
                    sb.Append("SELECT PossPwdFirstLastName FROM passwordSettings with(nolock) ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        if (reader.GetBoolean(0))
                        {
                            // IndexOf with an empty search string returns 0, so an empty first or
                            // last name always counts as contained. A null password or name
                            // throws.
                            if (code3.IndexOf(code1, StringComparison.OrdinalIgnoreCase) > -1
                                || code3.IndexOf(code2, StringComparison.OrdinalIgnoreCase) > -1)
                            {
                                OutputField = "-34";
                            }
                        }
                    }
                    break;
                case "SAME_NAME":
                    sb.Append("SELECT ResourceId FROM Resources with(nolock) ");
                    // Both sides are upper-cased before comparing. A NULL MiddleName column never
                    // equals the parameter, and the resource itself is excluded by id.
                    sb.Append("WHERE UPPER(FirstName) = UPPER(@FirstName) AND UPPER(MiddleName) = UPPER(@MiddleName) AND UPPER(LastName) = UPPER(@LastName) AND Deleted =0x0 AND ResourceId !=@ResourceId");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@FirstName", DbType.String, code1);
                    m_database.AddInParameter(cmd, "@MiddleName", DbType.String, code2);
                    m_database.AddInParameter(cmd, "@LastName", DbType.String, code3);
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));

                    // Any matching row is enough; otherwise OutputField stays untouched.
                    if (reader.Read())
                        OutputField = "6";
                    break;
                case "SAME_SQLLOGIN":
                    sb.Append("SELECT sl.ResourceId, sl.LoginId ");
                    sb.Append("FROM SQLLogin sl with(nolock) ");
                    sb.Append("INNER JOIN Resources r with(nolock) ON sl.ResourceId = r.ResourceId AND r.Deleted = 0x0 ");
                    // Only logins of non-deleted resources count, and the resource's own login row
                    // is excluded by id.
                    sb.Append("WHERE sl.LoginId = @LoginId AND sl.ResourceId != @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@LoginId", DbType.String, code1);
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        OutputField = "7";
                    break;
                case "SAME_NTLOGIN":
                    sb.Append("SELECT sl.ResourceId, sl.NTLoginId ");
                    sb.Append("FROM SQLLogin sl with(nolock) ");
                    sb.Append("INNER JOIN Resources r with(nolock) ON sl.ResourceId = r.ResourceId AND r.Deleted = 0x0 ");
                    // Same shape as SAME_SQLLOGIN, but it matches on the NTLoginId column of the
                    // same table.
                    sb.Append("WHERE sl.NTLoginId = @NTLoginId AND sl.ResourceId != @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@NTLoginId", DbType.String, code1);
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        OutputField = "8";

                    break;
                case "SAME_EMAIL":
                    sb.Append("SELECT ra.ResourceId, ra.EmailAddress ");
                    sb.Append("FROM ResourceAddress ra with(nolock) ");
                    // Only non-deleted, licensed resources count as holders of the address, and
                    // the resource itself is excluded.
                    sb.Append("INNER JOIN Resources r with(nolock) ON ra.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND r.Licensed =0x1 ");
                    sb.Append("WHERE ra.EmailAddress = @EmailAddress AND ra.ResourceId != @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@EmailAddress", DbType.String, code1);
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        OutputField = "10";
                    break;
                case "IS_LICENSED":
                    sb.Append("SELECT Resources.[ResourceId], ");
                    sb.Append("       Resources.[ResourceType], ");
                    sb.Append("       Resources.[Licensed], ");
                    sb.Append("       WorkgroupMember.workgroupid, ");
                    sb.Append("       WorkgroupMember.GlobalWorkgroupId ");
                    sb.Append("FROM   Resources Resources WITH (NOLOCK) ");
                    sb.Append("       INNER JOIN WorkgroupMember WorkgroupMember WITH (NOLOCK) ");
                    sb.Append("         ON Resources.ResourceId = WorkgroupMember.ResourceId ");
                    // The joins require a current, non-historical membership with existing global
                    // workgroup and workgroup rows. Found depends only on whether such a row
                    // exists.
                    sb.Append("            AND WorkgroupMember.Historical = 0x0 ");
                    sb.Append("       INNER JOIN GlobalWorkgroup GlobalWorkgroup WITH (NOLOCK) ");
                    sb.Append("         ON GlobalWorkgroup.GlobalWorkgroupId = WorkgroupMember.GlobalWorkgroupId ");
                    sb.Append("       INNER JOIN Workgroup Workgroup WITH (NOLOCK) ");
                    sb.Append("         ON Workgroup.WorkgroupId = WorkgroupMember.WorkgroupId ");
                    sb.Append("WHERE  Resources.Deleted = 0x0 ");
                    sb.Append("       AND Resources.ResourceType = 'E' ");
                    sb.Append("       AND Resources.ResourceId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);

                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;

                    break;
                case "EXISTS_EFFDATE_FOR_WORKGROUP":
                    sb.Append("SELECT HistoryId From WorkgroupHistoryMember with(nolock) ");
                    sb.Append("WHERE ResourceId=@ResourceId and WorkgroupHistoryMemberType=@WorkgroupHistoryMemberType ");
                    // The row date passes through dbo.F_DropTime before the equality test, while
                    // the parameter is compared exactly as given. Only rows with Updated off
                    // count.
                    sb.Append("And Updated = 0x0 And dbo.F_DropTime(EffectiveDate) = @EffectiveDate ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@WorkgroupHistoryMemberType", DbType.String, code1);
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;

                    break;

                case "EXISTS_EFFDATE_FOR_APPROVERS":
                    sb.Append("SELECT HistoryId ");
                    sb.Append("FROM   ManagerChanges WITH (NOLOCK) ");
                    sb.Append("WHERE  ResourceId = @ResourceId ");
                    sb.Append("       AND EffectiveDate = @EffectiveDate ");
                    // A row counts when at least one of the three ids differs from the fixed GUID;
                    // rows with all three equal to it are ignored.
                    sb.Append("       AND ((ReportToId != '11111111-1111-1111-1111-111111111111') ");
                    sb.Append("             OR (TimeApproverId != '11111111-1111-1111-1111-111111111111') ");
                    sb.Append("             OR (ExpenseApproverId != '11111111-1111-1111-1111-111111111111')) ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;
                    break;
                case "CHECK_FORCEPASSWORDCHANGE":
                    sb.Append("SELECT ForcePwdChange FROM PasswordSettings WITH (NOLOCK) ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    // Only the first row of PasswordSettings is read. With no row, the flag is
                    // false.
                    if (reader.Read())
                        this.bForcePasswordChange = reader.GetBoolean(0);
                    else
                        this.bForcePasswordChange = false;
                    break;
                case "EXISTS_EFFDATE_1":
                    sb.Append("SELECT HistoryId From WorkgroupHistoryMember with(nolock) ");
                    // Only un-updated "act" rows count. Both date conditions together need the
                    // input after F_DropTime of the server time and before the row's F_DropTime
                    // value.
                    sb.Append("WHERE ResourceId=@ResourceId and WorkgroupHistoryMemberType='act' And Updated = 0x0 ");
                    sb.Append("And dbo.F_DropTime(EffectiveDate) > @EffectiveDate AND dbo.F_DropTime(GetDate())< @EffectiveDate ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                        Found = true;
                    else
                        Found = false;

                    break;
                case "LICENSE_SIGNATURE":
                    // fDeleted records whether any feature or role row was removed. count sums the
                    // affected rows for the cache removal after the switch.
                    var fDeleted = false;
                    DbCommand deleteCmd = null;

                    sb.Append("SELECT FeatureCode, Signature FROM ResourceFeature  WITH (NOLOCK) WHERE ResourceId =@ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    while (reader.Read())
                    {
                        if (!reader.IsDBNull("Signature"))
                        {
                            // The expected signature is rebuilt from the resource id, the type "2"
                            // and the feature code. A NULL or differing stored value falls through
                            // to the delete.
                            if (reader.GetString("Signature") == FeaturesRolesCommand.CreateSignature(resourceId.ToString(), "2", reader.GetString("FeatureCode")).ReturnValue)
                            {
                                continue;
                            }
                        }

                        // This FeatureCode for the resource has an invalid signature, so we need to delete it
                        deleteCmd = CPUtilities.GetSqlStringCommand(m_database, "DELETE FROM ResourceFeature WHERE ResourceId = @ResourceId AND FeatureCode = @FeatureCode ");
                        // Deletes go through conn, which is opened at the first invalid row only.
                        // If every signature matches, it is never opened.
                        deleteCmd.Connection = conn;
                        m_database.AddInParameter(deleteCmd, "@ResourceId", DbType.Guid, resourceId);
                        m_database.AddInParameter(deleteCmd, "@FeatureCode", DbType.String, reader.GetString("FeatureCode"));
                        if (conn.State != ConnectionState.Open) conn.Open();
                        count += deleteCmd.ExecuteNonQuery();
                        fDeleted = true;
                        deleteCmd.Parameters.Clear();
                    }
                    // The feature reader is closed before the variable is reused for the role
                    // query, since the final dispose reaches only the last reader.
                    reader.Close();
                    reader.Dispose();

                    sb.Length = 0;
                    cmd.Parameters.Clear();
                    sb.Append("SELECT RoleId, Signature FROM ResourceRole WITH (NOLOCK) WHERE ResourceId = @ResourceId");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    cmd.Connection = conn;
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    while (reader.Read())
                    {
                        if (!reader.IsDBNull("Signature"))
                        {
                            // Role signatures use the type "3" with the role id as text. A
                            // mismatch deletes that role row for the resource.
                            if (reader.GetString("Signature") == FeaturesRolesCommand.CreateSignature(resourceId.ToString(), "3", reader.GetGuid("RoleId").ToString()).ReturnValue)
                            {
                                continue;
                            }
                        }

                        // This RoleId for the resource has an invalid signature, so we need to delete it
                        deleteCmd = CPUtilities.GetSqlStringCommand(m_database, "DELETE FROM ResourceRole WHERE ResourceId = @ResourceId AND RoleId = @RoleId ");
                        deleteCmd.Connection = conn;
                        m_database.AddInParameter(deleteCmd, "@ResourceId", DbType.Guid, resourceId);
                        m_database.AddInParameter(deleteCmd, "@RoleId", DbType.Guid, reader.GetGuid("RoleId"));
                        if (conn.State != ConnectionState.Open) conn.Open();
                        count += deleteCmd.ExecuteNonQuery();
                        fDeleted = true;
                        deleteCmd.Parameters.Clear();
                    }
                    // True if either pass deleted anything; count then carries the row total to
                    // the cache removal.
                    Found = fDeleted;
                    break;
                case "VERIFY_PASSWORD":
                    var session = new Session();
                    var errCode = 0;
                    var errDesc = string.Empty;
                    // The helper receives the type "R", the id as text and the password, plus the
                    // language and code id from the CSLA global context.
                    session.checkPasswordVerificationAtLogin("R", resourceId.ToString(), code1, ref errCode, ref errDesc, Csla.ApplicationContext.GlobalContext["Language"].ToString(), Csla.ApplicationContext.GlobalContext["CodeId"].ToString());
                    // The verbatim string @"\r" is a backslash followed by 'r', not a carriage
                    // return, so only that two-character sequence is stripped from the
                    // description.
                    OutputField = errDesc.Replace(@"\r", "");
                    break;
                case "FIELD_MANDATORY":
                    // Only the first metadata item for the field is consulted; an empty list gives
                    // false.
                    var metaDataItems = MetaDataEntityList.GetMetaDataItem("ResourceEntity", code1);

                    if (metaDataItems.Count > 0 && metaDataItems[0].IsFieldMandatory())
                    {
                        Found = true;
                    }
                    else
                    {
                        Found = false;
                    }
                    break;
                case "NOT_EDITABLE":
                    var ddObjs1 = MetaDataEntityList.GetMetaDataItem("ResourceEntity", code1);

                    // NotEditable is compared as text with "1"; any other value, or no item, gives
                    // false.
                    if (ddObjs1.Count > 0 && ddObjs1[0].NotEditable == "1")
                    {
                        Found = true;
                    }
                    else
                    {
                        Found = false;
                    }
                    break;

                case "UNAPPROVED_EXPENSE":
                    // Deleted = 0 and the status filter keep reports still in progress. ISNULL
                    // treats missing amounts as zero before the positive test.
                    sb.Append("Select Top 1 1 From ExpenseReport with(nolock) Where ResourceId=@ResourceId And Deleted = 0 ");
                    sb.Append("And ExpenseReportStatusId Not in ('A','R') And (Isnull(Advance,0)>0 Or Isnull(ReturnCash,0)>0 Or Isnull(ReturnedCurrencyAmount,0)>0)");

                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = true;
                    }
                    else
                    {
                        Found = false;
                    }
                    break;
                case "CHECK_WGHISTORY":
                    // Defaults: OutputField "0" reports no conflict, and when no row qualifies in
                    // the loop, status stays empty and EffectiveDate stays today.
                    OutputField = "0";
                    var status = string.Empty;
                    var EffectiveDate = DateTime.Today;
                    var LatestHistoryProcessed = false;

                    // Selects rows up to the input day, with F_DropTime on both sides, newest raw
                    // effective date first and then newest CreatedOn, so the first qualifying row
                    // is the most recent.
                    sb.Append("select WorkgroupHistoryMemberType , dbo.F_DropTime(EffectiveDate) as effectivedate, effectivedate as effdateorder, Updated ");
                    sb.Append("from WorkgroupHistoryMember with(nolock) where ResourceId = @ResourceId and dbo.F_Droptime(EffectiveDate)<= dbo.F_DropTime(@EffectiveDate) ");
                    sb.Append("order by effdateorder desc, CreatedOn desc");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));

                    while (reader.Read())
                    {
                        // Set by any row at all, even one the next test skips. The type branches
                        // use it to tell "no history up to this date" from "history without a
                        // qualifying row".
                        LatestHistoryProcessed = true;
                        // Skips rows that are both dated on or before today and not updated. The
                        // first row dated after today, or marked Updated, supplies status and
                        // EffectiveDate. For example, rows (today+2, not updated) then (yesterday,
                        // not updated) take status from the first; rows only of the second kind
                        // leave status empty.
                        if (!(reader.GetDateTime("EffectiveDate") <= DateTime.Today && !reader.GetBoolean("Updated")))
                        {
                            status = reader.GetString("WorkgroupHistoryMemberType");
                            EffectiveDate = reader.GetDateTime("EffectiveDate");
                            break;
                        }
                    }

                    // For "act": no history or an "uns" status gives "0", and the caller's updated
                    // flag gives "2". An "act" status on the same date gives "0", and anything
                    // else, including an empty status, gives "9".
                    if (code1 == "act")
                    {
                        if (!LatestHistoryProcessed || status == "uns")
                            break;

                        if (updated)
                        {
                            OutputField = "2";
                            break;
                        }

                        // The input goes through ToOADate and FromOADate, which keeps its time of
                        // day to the millisecond, before the exact equality test with the row's
                        // date.
                        if (status == "act" && EffectiveDate == DateTime.FromOADate(effectiveDate.ToOADate()))
                        {
                            break;
                        }

                        OutputField = "9";
                        break;
                    }

                    // For "trf" with history, a "del" or "uns" status gives "3", and any other
                    // status, including none, gives "0". With no history up to the date, the
                    // result is "5".
                    if (code1 == "trf")
                    {
                        if (LatestHistoryProcessed)
                        {
                            if (status != "del"
                                && status != "uns")
                            {
                                break;
                            }
                            OutputField = "3";
                            break;
                        }

                        OutputField = "5";
                        break;
                    }

                    // For "uns" with history, a "del" status gives "6" with its date, unless the
                    // caller's updated flag is false and the dates are equal. A later Updated
                    // "trf" or "act" row then overrides it with "4" and that row's date.
                    if (code1 == "uns")
                    {
                        if (LatestHistoryProcessed)
                        {
                            if (status == "del")
                            {
                                if (!(updated == false && EffectiveDate == DateTime.FromOADate(effectiveDate.ToOADate())))
                                {
                                    OutputField = "6";
                                    OutputDate = EffectiveDate;
                                }
                            }
                            // Parameters are cleared before cmd is replaced with the follow-up
                            // query. The first reader stays in the reader variable and is disposed
                            // after the switch.
                            cmd.Parameters.Clear();
                            sb.Length = 0;
                            sb.Append("select top 1 dbo.F_Droptime(effectiveDate) as effectiveDate from WorkgroupHistoryMember with(nolock) ");
                            sb.Append("where ResourceId = @ResourceId and Updated = 1 and WorkgroupHistoryMemberType in('trf','act') ");
                            sb.Append("and dbo.F_DropTime(EffectiveDate) > dbo.F_DropTime(@EffectiveDate) order by effectivedate desc");
                            cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                            m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                            m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                            // This reader lives only in this block, so it is disposed here; the
                            // cleanup after the switch does not reach it.
                            var laterTransferReader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                            if (laterTransferReader.Read())
                            {
                                OutputField = "4";
                                OutputDate = laterTransferReader.GetDateTime("effectiveDate");
                            }
                            laterTransferReader.Dispose();
                            laterTransferReader = null;
                            break;
                        }

                        // For "uns" without history: "10" when the resource has any history row at
                        // all. The first query saw only rows up to the input day, so a hit here is
                        // a row dated after it.
                        cmd.Parameters.Clear();
                        sb.Length = 0;
                        sb.Append("select 1 from WorkgroupHistoryMember with(nolock) where ResourceId = @ResourceId ");
                        cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                        m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                        m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                        var anyHistoryReader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                        if (anyHistoryReader.Read())
                        {
                            OutputField = "10";
                        }
                        anyHistoryReader.Dispose();
                        anyHistoryReader = null;
                        break;
                    }

                    // For "del": an input date of today or later gives "0"; otherwise "7" when an
                    // Updated row dated after the input exists. Any other code1 leaves "0".
                    if (code1 == "del")
                    {
                        if (DateTime.Today <= DateTime.FromOADate(effectiveDate.ToOADate()))
                        {
                            break;
                        }
                        cmd.Parameters.Clear();
                        sb.Length = 0;
                        sb.Append("select top 1 ResourceID from WorkgroupHistoryMember with(nolock) ");
                        sb.Append("where ResourceId = @ResourceId and Updated = 1 and dbo.F_DropTime(EffectiveDate) > dbo.F_DropTime(@EffectiveDate)");
                        cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                        m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                        m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                        var laterUpdateReader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                        if (laterUpdateReader.Read())
                        {
                            OutputField = "7";
                        }
                        laterUpdateReader.Dispose();
                        laterUpdateReader = null;
                        break;
                    }
                    break;
                case "ADVANCEBALANCE":
                    // ISNULL maps a NULL balance to zero. A missing payroll row also gives zero,
                    // but with Found false, so callers can tell the two apart.
                    sb.Append("SELECT ISNULL(AdvanceBalance, 0) 'AdvanceBalance' FROM ResourcePayroll WITH (NOLOCK) WHERE ResourceId = @ResourceId ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = true;
                        OutputDecimal = reader.GetDecimal("AdvanceBalance");
                    }
                    else
                    {
                        Found = false;
                        OutputDecimal = decimal.Zero;
                    }

                    break;

                case "UNLOCKRESOURCE":
                    sb.Append(" UPDATE\tResources ");
                    sb.Append(" SET\tFailedLoginAttempts = 0 ");
                    sb.Append("\t\t, DisableLogin = 0x0 ");
                    sb.Append("\t\t, PasswordSet = '1900-01-01' ");
                    sb.Append("\t\t, UpdatedOn = Getdate() ");
                    sb.Append("\t\t, UpdatedBy = @UpdatedBy ");
                    sb.Append(" WHERE\tResourceId = @ResourceId ");
                    // This update owns its command through using, so it is disposed here rather
                    // than by the cleanup after the switch.
                    using (var cmd1 = CPUtilities.GetSqlStringCommand(m_database, sb.ToString()))
                    {
                        m_database.AddInParameter(cmd1, "@ResourceId", DbType.Guid, resourceId);
                        m_database.AddInParameter(cmd1, "@UpdatedBy", DbType.Guid, loggedInUserId);
                        // ExecuteNonQuery returns the affected row count. Convert.ToBoolean turns
                        // any non-zero count into true, so an unknown resource id gives false.
                        Found = Convert.ToBoolean(m_database.ExecuteNonQuery(cmd1));
                    }
                    break;

                case "ENTERPRISEURL":
                    // A NULL URL reads back as a single space, while a missing settings row gives
                    // an empty string in the else branch.
                    sb.Append("SELECT ISNULL(EnterpriseURL, ' ') AS EnterpriseURL, EnableSSL FROM ServerSettings  WITH (NOLOCK)");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        Found = true;
                        OutputEnterpriseUrl = reader.GetString("EnterpriseURL");
                        OutputSSLEnabled = reader.GetBoolean("EnableSSL");
                    }
                    else
                    {
                        Found = false;
                        OutputEnterpriseUrl = string.Empty;
                        OutputSSLEnabled = false;
                    }
                    break;

                case "CHECK_USER_UNASSIGNED":
                    // Matches the resource only when it is not deleted and has no non-historical
                    // membership row; a deleted resource gives false.
                    sb.Append("SELECT TOP 1 1 FROM Resources r WITH(NOLOCK) WHERE r.deleted = 0 ");
                    sb.Append(" and not exists (SELECT TOP 1 1 FROM workgroupMember wm WITH(NOLOCK) WHERE wm.resourceid=r.resourceid and historical=0) ");
                    sb.Append(" and r.resourceid=@Resourceid ");
                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    Found = reader.Read() ? true : false;
                    break;
                case "LATEST_WGMEMBER_STATUS":
                    sb.Append(";WITH OrderedHistory AS");
                    sb.Append("  (");
                    // ROW_NUMBER numbers each resource's rows from the newest EffectiveDate down.
                    // Only rows strictly before the input date count, and ties on the date are
                    // ordered by the server.
                    sb.Append("     SELECT ResourceId, HistoryId, WorkGroupHistoryMemberType, EffectiveDate, ROW_NUMBER() OVER(PARTITION BY ResourceId ORDER BY EffectiveDate DESC) AS 'RowNumber' ");
                    sb.Append("     FROM WorkgroupHistoryMember whm WITH (NOLOCK)");
                    sb.Append("\t WHERE ResourceId=@Resourceid AND EffectiveDate<@EffectiveDate");
                    sb.Append("  ) ");
                    sb.Append(" SELECT oh.WorkGroupHistoryMemberType, oh.EffectiveDate FROM OrderedHistory oh");
                    sb.Append(" WHERE oh.RowNumber = 1");

                    cmd = CPUtilities.GetSqlStringCommand(m_database, sb.ToString());
                    m_database.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    m_database.AddInParameter(cmd, "@EffectiveDate", DbType.DateTime, effectiveDate);
                    reader = new CPSafeDataReader(m_database.ExecuteReader(cmd));
                    if (reader.Read())
                    {
                        // The history type is upper-cased. With no earlier row, both outputs keep
                        // their defaults. For example, rows "act" on day 1 and "trf" on day 5 with
                        // input day 4 yield "ACT" and day 1.
                        this.OutputField = reader.GetString(0).ToUpper();
                        this.OutputDate = reader.GetDateTime(1);
                    }
                    break;
            }

            // Only LICENSE_SIGNATURE adds to count, so the user-security cache entry, keyed by the
            // upper-case resource id, is removed only after signature deletions.
            if (count > 0)
            {
                MemCache.CacheRemove(resourceId.ToString().ToUpper(), CacheRegion.UserSecurity, true);
            }
            // Only the last reader assigned to reader is disposed here. Branches that run a second
            // query dispose their other reader themselves.
            reader?.Dispose();
            cmd?.Dispose();
            conn?.Dispose();
        }
        #endregion
        #endregion
    }
}

/*
 * Loads a ResourceEntity from the database through three CSLA DataPortal_Fetch overloads, each
 * selected by the type of criteria it receives. The full fetch calls the stored procedure
 * daResourceEdit_GetPK with the resource id and with the logged-in user and language read from
 * ApplicationContext.GlobalContext. It maps the first row through the private Fetch, then reads
 * the following result sets in a fixed order into child lists and resource-manager settings, and
 * finally sets up property tracking, checks rules and subscribes to Features and Roles changes.
 * The copy fetch runs the same procedure but passes no @AccessCheck, reads only up to billing
 * office access and does none of that final setup. The temporary-password fetch runs inline SQL
 * keyed by a token and fills only the password-reset fields.
 */
using System;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;


namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Resource Entity class
    /// </summary>
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
    {
        #region Data Access



        #region Fetch


        /// <summary>
        /// Retrieve the Resource
        /// </summary>
        /// <param name="criteria">ResourceCriteria object containing Resource Id</param>
        protected void DataPortal_Fetch(CriteriaGetResource criteria)
        {
            // Both setup calls run before anything is read, so every LoadProperty below writes
            // over whatever these initializers left in the same fields.
            InitializeIdentityFields();

            InitializeLists();

            // A new database object and command are created for each call; the command and reader
            // are disposed when their using blocks end, including when RecordNotFoundException is
            // thrown.
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "daResourceEdit_GetPK"))
            {
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // The logged-in user is converted through its string form, so the context value
                // must be a GUID-formatted string or the Guid constructor throws FormatException
                // before the procedure runs.
                database.AddInParameter(command, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                database.AddInParameter(command, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // Only this overload sends @AccessCheck, taken from the criteria; the copy
                // overload omits the parameter.
                database.AddInParameter(command, "@AccessCheck", DbType.Boolean, criteria.AccessCheck);

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // The first result set must hold the resource row; only its first row is
                    // mapped, and if it is empty the method throws before any child list is
                    // loaded.
                    if (reader.Read())
                        Fetch(reader);
                    else
                        throw new RecordNotFoundException();
                    // Each NextResult moves to the next result set, so the order of the loads must
                    // match the procedure's output order exactly: functions, qualifications,
                    // rates, roles, features, workgroup access, billing office access, manager
                    // flags, manager workgroups, manager resources. Inserting or removing a set in
                    // the procedure shifts every list after it.
                    reader.NextResult();
                    LoadProperty(FunctionsProperty, FunctionEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(QualificationsProperty, QualificationEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(RatesProperty, RateEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(RolesProperty, RoleEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(FeaturesProperty, FeatureEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(WorkgroupAccessProperty, WorkgroupAccessEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(BillingOfficeAccessProperty, BillingOfficeAccessEntityList.GetList(reader));
                    reader.NextResult();
                    // The manager-flags result set may have no row; in that case the three flags
                    // are not loaded and keep the values they had before this point.
                    if (reader.Read())
                    {
                        LoadProperty(ResourceManagerRestrictResourcesProperty, reader.GetBoolean("RestrictResources"));
                        LoadProperty(ResourceManagerIncludeExemptResourcesProperty, reader.GetBoolean("IncludeExemptResources"));
                        LoadProperty(ResourceManagerIncludeChildWorkgroupProperty, reader.GetBoolean("IncludeChildWorkgroup"));
                    }
                    reader.NextResult();
                    // The last two result sets are read only by this overload, not by the copy
                    // fetch.
                    LoadProperty(ResourceManagerWorkgroupsProperty, ResourceManagerWorkgroupRestrictionEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(ResourceManagerResourcesProperty, ResourceManagerResourceRestrictionEntityList.GetList(reader));
                }
            }

            // Property tracking, rule checking and the two event subscriptions run only after the
            // whole object graph is loaded, and only in this overload.
            SetupPropertyTracking();
            BusinessRules.CheckRules();
            // The handlers are attached to the list instances just loaded above; if either list
            // were later replaced through LoadProperty, the new instance would carry no handler.
            Features.CollectionChanged += Features_CollectionChanged;
            Roles.CollectionChanged += Roles_CollectionChanged;
        }

        /// <summary>
        /// Retrieve the Resource
        /// </summary>
        /// <param name="criteria">ResourceCriteria object containing Resource Id</param>
        protected void DataPortal_Fetch(CriteriaGetCopyResource criteria)
        {
            // Same setup as the full fetch: both initializers run before any value is loaded.
            InitializeIdentityFields();

            InitializeLists();

            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(database, "daResourceEdit_GetPK"))
            {
                // No @AccessCheck parameter is added here, unlike the full fetch.
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(command, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                database.AddInParameter(command, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // An empty first result set throws RecordNotFoundException; otherwise the
                    // first row is mapped by the shared Fetch.
                    if (reader.Read())
                        Fetch(reader);
                    else
                        throw new RecordNotFoundException();
                    // Reads the same first seven child result sets as the full fetch in the same
                    // order. The manager result sets that follow are left unread when the reader
                    // is disposed.
                    reader.NextResult();
                    LoadProperty(FunctionsProperty, FunctionEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(QualificationsProperty, QualificationEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(RatesProperty, RateEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(RolesProperty, RoleEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(FeaturesProperty, FeatureEntityList.GetList(reader));
                    reader.NextResult();
                    LoadProperty(WorkgroupAccessProperty, WorkgroupAccessEntityList.GetList(reader));
                    reader.NextResult();
                    // After the last load the method returns without property tracking, rule
                    // checks or collection-changed subscriptions, so a copied entity has none of
                    // these set up here.
                    LoadProperty(BillingOfficeAccessProperty, BillingOfficeAccessEntityList.GetList(reader));
                }
            }
        }

        /// <summary>
        /// Loads a Resource Entity From the reader
        /// </summary>
        /// <param name="reader">A data reader containing the necessary fields</param>
        private void Fetch(CPSafeDataReader reader)
        {
            // The caller must already have positioned the reader on a row with Read. Columns are
            // looked up by exact name, so renaming a column in the procedure output requires the
            // matching change here.
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // GetIdentityField combines an id column with its name and alternate-name columns;
            // CreatedBy uses the non-nullable form while UpdatedBy below uses the nullable one.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));

            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdateByAlternateName"));
            LoadProperty(nameProperty, reader.GetString("Name"));
            LoadProperty(firstNameProperty, reader.GetString("FirstName"));
            LoadProperty(middleNameProperty, reader.GetString("MiddleName"));
            LoadProperty(lastNameProperty, reader.GetString("LastName"));
            LoadProperty(descriptionProperty, reader.GetString("Description"));
            LoadProperty(userDefinedResourceIdProperty, reader.GetString("UserDefinedResourceId"));
            LoadProperty(titleProperty, reader.GetString("Title"));

            LoadProperty(languageProperty, reader.GetString("Language"));
            LoadProperty(baseCurrencyProperty, reader.GetString("BaseCurrency"));

            LoadProperty(webPasswordProperty, reader.GetString("WebPassword"));
            LoadProperty(mailURLProperty, reader.GetString("MailURL"));
            LoadProperty(signatureProperty, reader.GetString("Signature"));
            LoadProperty(deletedProperty, reader.GetBoolean("Deleted"));
            // GetCodeField pairs a code column with its description column, as do the other
            // GetCodeField calls for employee type, country, time zone and the payroll and
            // certification cycles.
            LoadProperty(resourceTypeProperty, reader.GetCodeField("ResourceType", "ResourceTypeDesc"));
            LoadProperty(licensedProperty, reader.GetBoolean("Licensed"));

            LoadProperty(reportsToProperty, reader.GetNullableIdentityField("ReportsTo", "ReportsToName", "ReportsToAltName"));
            LoadProperty(disableEmailProperty, reader.GetBoolean("DisableEmail"));
            LoadProperty(employeeTypeProperty, reader.GetCodeField("EmployeeType", "EmployeeTypeDesc"));
            LoadProperty(licenseProperty, reader.GetInt32("License"));
            LoadProperty(alternateNameProperty, reader.GetString("AlternateName"));
            LoadProperty(fullNameProperty, reader.GetString("FullName"));
            LoadProperty(allowGapsProperty, reader.GetBoolean("AllowGaps"));
            LoadProperty(lcidProperty, reader.GetInt16("LCID"));
            // FailedLoginAttempts is read as a nullable byte, so a NULL column stays distinct from
            // zero attempts.
            LoadProperty(failedLoginAttemptsProperty, reader.GetNullableByte("FailedLoginAttempts"));
            LoadProperty(disableLoginProperty, reader.GetBoolean("DisableLogin"));

            // The primary function, cost center, address location and province are read with two
            // columns only (id and name), without an alternate name.
            LoadProperty(primaryFunctionProperty, reader.GetIdentityField("PrimaryFunctionId", "FunctionName"));
            LoadProperty(hireDateProperty, reader.GetSmartDate("HireDate", true));
            LoadProperty(terminationDateProperty, reader.GetSmartDate("TerminationDate"));
            LoadProperty(costCenterProperty, reader.GetIdentityField("CostCenterId", "CostCenterName"));
            LoadProperty(managePersonalPortalProperty, reader.GetBoolean("ManagePersonalPortal"));
            LoadProperty(exemptFromResRequestProperty, reader.GetBoolean("ExemptFromResRequest"));

            LoadProperty(addressLocationProperty, reader.GetIdentityField("AddressLocationId", "AddressLocation"));
            LoadProperty(addressProperty, reader.GetString("Address"));
            LoadProperty(cityProperty, reader.GetString("City"));
            LoadProperty(provinceProperty, reader.GetIdentityField("Province", "ProvinceDesc"));
            LoadProperty(countryProperty, reader.GetCodeField("Country", "CountryDescription"));
            LoadProperty(postalCodeProperty, reader.GetString("PostalCode"));
            LoadProperty(officeNumberProperty, reader.GetString("OfficeNumber"));
            LoadProperty(emailAddressProperty, reader.GetString("EmailAddress"));
            LoadProperty(officeNumberExtProperty, reader.GetString("OfficeNumberExt"));
            LoadProperty(faxNumberProperty, reader.GetString("FaxNumber"));
            LoadProperty(mobileShowProperty, reader.GetBoolean("MobileShow"));

            LoadProperty(mobileNumberProperty, reader.GetString("MobileNumber"));
            LoadProperty(pagerShowProperty, reader.GetBoolean("PagerShow"));
            LoadProperty(pagerNumberProperty, reader.GetString("PagerNumber"));
            LoadProperty(homePhoneShowProperty, reader.GetBoolean("HomePhoneShow"));
            LoadProperty(homePhoneNumberProperty, reader.GetString("HomePhoneNumber"));
            LoadProperty(commentsProperty, reader.GetString("Comments"));
            LoadProperty(showPictureProperty, reader.GetBoolean("ShowPicture"));
            LoadProperty(inoutStatusProperty, reader.GetBoolean("InoutStatus"));
            LoadProperty(inoutMsgProperty, reader.GetString("InoutMsg"));
            LoadProperty(timeZoneProperty, reader.GetCodeField("TimeZone", "TimeZoneName"));

            LoadProperty(syncExchangeProperty, reader.GetByte("SyncExchange"));
            LoadProperty(dayStartTimeProperty, reader.GetDateTime("DayStartTime"));
            LoadProperty(dayEndTimeProperty, reader.GetDateTime("DayEndTime"));
            // HoursPerDay, lieu and holiday carry-over and advance balance are nullable decimals;
            // ConversionToDay, the annual targets and certification hours are non-nullable.
            LoadProperty(hoursPerDayProperty, reader.GetNullableDecimal("HoursPerDay"));
            LoadProperty(conversionToDayProperty, reader.GetDecimal("ConversionToDay"));
            LoadProperty(annualTargetHoursProperty, reader.GetDecimal("AnnualTargetHours"));
            LoadProperty(annualVacationHoursProperty, reader.GetDecimal("AnnualVacationHours"));
            LoadProperty(lieuTimeCarryOverProperty, reader.GetNullableDecimal("lieuTimeCarryOver"));
            LoadProperty(holidayCarryOverProperty, reader.GetNullableDecimal("holidayCarryOver"));

            LoadProperty(payrollGroupProperty, reader.GetString("PayrollGroup"));
            LoadProperty(firstPayrollProperty, reader.GetSmartDate("FirstPayroll", true));
            LoadProperty(payrollCycleProperty, reader.GetCodeField("PayrollCycle", "PayrollCycleName"));
            LoadProperty(payrollLagDaysProperty, reader.GetInt16("PayrollLagDays"));
            LoadProperty(certificationCycleProperty, reader.GetCodeField("CertificationCycle", "CertificationCycleName"));
            LoadProperty(certificationHoursProperty, reader.GetDecimal("CertificationHours"));
            LoadProperty(advanceBalanceProperty, reader.GetNullableDecimal("advanceBalance"));
            LoadProperty(ResourcePayrollUpdatedOnProperty, reader.GetSmartDate("ResourcePayrollUpdatedOn"));
            LoadProperty(ResourcePayrollUpdatedByProperty, reader.GetNullableIdentityField("ResourcePayrollUpdatedBy", "ResourcePayrollUpdatedByName", "ResourcePayrollUpdatedByAltName"));

            // Each approver and delegate approver is a nullable identity built from an id column
            // plus name and alternate-name columns.
            LoadProperty(timeApproverProperty, reader.GetNullableIdentityField("TimeApproverId", "TimeAppoverName", "TimeAppoverAlternateName"));
            LoadProperty(timeApprovalDelegatedProperty, reader.GetBoolean("TimeApprovalDelegated"));
            LoadProperty(delegateTimeApproverProperty, reader.GetNullableIdentityField("DelegateTimeApproverId", "DelegateTimeAppoverName", "DelegateTimeAppoverAlternateName"));
            LoadProperty(expenseApproverProperty, reader.GetNullableIdentityField("ExpenseApproverId", "ExpenseAppoverName", "ExpenseAppoverAlternateName"));
            LoadProperty(expenseApprovalDelegatedProperty, reader.GetBoolean("ExpenseApprovalDelegated"));
            LoadProperty(delegateExpenseApproverProperty, reader.GetNullableIdentityField("DelegateExpenseApproverId", "DelegateExpenseAppoverName", "DelegateExpenseAppoverAlternateName"));

            // These four delegate ids are nullable Guids, whereas the two invoice delegate ids
            // below are read with the non-nullable GetGuid.
            LoadProperty(myTimeDelegateIdProperty, reader.GetNullableGuid("MyTimeDelegateId"));
            LoadProperty(myAltTimeDelegateIdProperty, reader.GetNullableGuid("MyAltTimeDelegateId"));
            LoadProperty(myExpenseDelegateIdProperty, reader.GetNullableGuid("MyExpenseDelegateId"));
            LoadProperty(myAltExpenseDelegateIdProperty, reader.GetNullableGuid("MyAltExpenseDelegateId"));

            LoadProperty(invoiceApprovalDelegatedProperty, reader.GetBoolean("InvoiceApprovalDelegated"));
            LoadProperty(myInvoiceDelegateIdProperty, reader.GetGuid("MyInvoiceDelegateId"));
            LoadProperty(myInvoiceSLDelegateIdProperty, reader.GetGuid("MyInvoiceSLDelegateId"));

            LoadProperty(loginIdProperty, reader.GetString("LoginId"));
            LoadProperty(nTLoginIDProperty, reader.GetString("NTLoginID"));
            LoadProperty(globalWorkgroupProperty, reader.GetIdentityField("GlobalWorkgroupId", "GWGName"));
            LoadProperty(workgroupProperty, reader.GetIdentityField("WorkgroupId", "WGName", "WGAlternateName"));

            // NonWorkingDay is loaded as a plain Int32.
            LoadProperty(nonWorkingDayProperty, reader.GetInt32("NonWorkingDay"));

        }


        /// <summary>
        /// Gets the resource based on the temporary password id.
        /// </summary>
        /// <param name="criteria">The temporary password criteria</param>
        protected void DataPortal_Fetch(TemporaryPasswordCriteria criteria)
        {
            // Only identity fields are initialized here; no lists are set up or loaded by this
            // overload.
            InitializeIdentityFields();

            // The CTE finds the id that the token's ForgotPassword row points to, in either
            // Resources (IsResource 1) or Contact (IsResource 0). The final select joins back to
            // ForgotPassword to get the temporary password and its expiry. All reads use NOLOCK.
            // If the same id exists in both tables, two rows come back and only the first is read
            // below.
            const string SQL = @"  WITH CTE(Id, IsResource)
                            AS
                            (
                                SELECT ResourceId AS Id, CAST(1 AS BIT) AS IsResource 
		                            FROM Resources r WITH (NOLOCK) 
		                            INNER JOIN ForgotPassword fp WITH (NOLOCK) ON fp.Id = r.ResourceId AND fp.TokenId = @TokenId
                                UNION
                                SELECT ContactId AS Id, CAST(0 AS BIT) AS IsResource 
		                            FROM Contact c WITH (NOLOCK)
		                            INNER JOIN ForgotPassword fp WITH (NOLOCK) ON fp.Id = c.ContactId AND fp.TokenId = @TokenId
                            )
                            SELECT TemporaryWebPassword, ExpiresOn, c.IsResource, c.Id FROM ForgotPassword fp WITH (NOLOCK) INNER JOIN CTE c ON fp.Id = c.Id AND fp.TokenId = @TokenId;";

            SqlDatabase database = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, SQL))
            {
                // The single @TokenId parameter is used in all three places where the SQL filters
                // on the token.
                database.AddInParameter(command, "@TokenId", DbType.Guid, criteria.TokenId);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // Only the first row is used; no match raises RecordNotFoundException below.
                    if (reader.Read())
                    {
                        var expiresDate = reader.GetDateTime("ExpiresOn");
                        // PasswordTokenId receives the matched resource or contact id from the Id
                        // column, not the token itself; IsResource says which table it came from.
                        PasswordTokenId = reader.GetGuid("Id");
                        IsResource = reader.GetBoolean("IsResource");
                        TemporaryWebPassword = reader.GetString("TemporaryWebPassword");
                        // The password counts as expired only when ExpiresOn is strictly earlier
                        // than the local DateTime.Now. For example, ExpiresOn 10:00 checked at
                        // 10:01 gives Compare -1, which is expired; an exact match gives 0, which
                        // is not expired. No time zone conversion is applied.
                        IsPasswordExpired = DateTime.Compare(expiresDate, DateTime.Now) < 0;
                    }
                    else
                    {
                        // When no row matches the token, none of the password fields are set
                        // before the exception is thrown.
                        throw new RecordNotFoundException();
                    }
                }
            }
        }

        #endregion // Fetch

        #endregion //Data Access
    }
}

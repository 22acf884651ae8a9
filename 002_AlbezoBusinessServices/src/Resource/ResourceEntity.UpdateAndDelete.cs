/*
 * Persists, deletes and unassigns a resource inside SQL transactions, through the CSLA data portal
 * overrides and an unassign routine that reports a status string. DataPortal_Update runs the main
 * update procedure and then conditional follow-ups on one shared connection and transaction,
 * before committing. On any failure it rolls back and reverses the feature licence counts recorded
 * in the shared dictionaries. DataPortal_DeleteSelf routes to DataPortal_Delete, which
 * soft-deletes the row and records workgroup history. UnassignResource is run after a committed
 * update when the unassign flag is set; it terminates the resource, strips features and roles, and
 * clears its password and email.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Albezo.BusinessServices.Shared;
using Csla;
using Albezo.CommonServices;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Extensions;
using System.ComponentModel.DataAnnotations;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Represents a resource entity withits lifecycle.
    /// </summary>
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
    {
        #region Override DataPortal Methods

        #region DataPortal_Update

        /// <summary>
        /// Stamps UpdatedBy with the logged-in user before any database work, so every later
        /// parameter and helper sees that user; the Guid constructor throws if the GlobalContext
        /// "LoggedInUser" value is missing or not a Guid.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // User who is last updated the record should be same as the user logged in.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // A null or empty title effective date is filled before it is sent as
            // @TitleEffectiveDate, so the procedure always receives a date.
            if (ReadProperty(TitleEffectiveDateProperty) == null || ReadProperty(TitleEffectiveDateProperty).IsEmpty)
            {
                // A new resource gets today; an existing one gets its hire date, or today if that
                // is empty. For example, an existing resource hired on 3 March with no title date
                // is saved with 3 March.
                LoadProperty(TitleEffectiveDateProperty, IsNew ? SmartDate.Today : (HireDate == null || HireDate.IsEmpty ? SmartDate.Today : HireDate));
            }

            if (ReadProperty(OrganizationalInfoEffectiveDateProperty) == null || ReadProperty(OrganizationalInfoEffectiveDateProperty).IsEmpty)
            {
                // Same defaulting rule as the title date, applied to the organizational effective
                // date that the workgroup history logic below compares with today.
                LoadProperty(OrganizationalInfoEffectiveDateProperty, IsNew ? SmartDate.Today : (HireDate == null || HireDate.IsEmpty ? SmartDate.Today : HireDate));
            }

            SqlDatabase db = CPUtilities.CreateDatabase();

            // Get database connection and open connection
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                // This one transaction is handed to every command here and to each helper that
                // takes tx, so the update commits or rolls back as a single unit.
                DbTransaction tx = connection.BeginTransaction();
                
                // Any exception from here to the commit rolls back the transaction and reverses
                // recorded licence count changes, then is rethrown.
                try
                {
                    string spName = "daResource_Update";
                    
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(db, spName))
                    {
                        // With a local transaction pending, SqlClient refuses to run a command
                        // whose Transaction does not match the connection's, so both the
                        // connection and tx must be assigned.
                        command.Connection = connection;
                        command.Transaction = tx;
                        
                        // Add Parameters.
                        db.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                        // Nullable and lookup-style properties pass their DBValue, which carries a
                        // database null when unset; plain strings and numbers are passed as read.
                        db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(command, "@FirstName", DbType.String, ReadProperty(firstNameProperty));
                        db.AddInParameter(command, "@MiddleName", DbType.String, ReadProperty(middleNameProperty));
                        db.AddInParameter(command, "@LastName", DbType.String, ReadProperty(lastNameProperty));
                        db.AddInParameter(command, "@Name", DbType.String, ReadProperty(nameProperty));
                        db.AddInParameter(command, "@AlternateName", DbType.String, ReadProperty(alternateNameProperty));
                        db.AddInParameter(command, "@Description", DbType.String, ReadProperty(descriptionProperty));
                        db.AddInParameter(command, "@EmployeeType", DbType.AnsiString, ReadProperty(employeeTypeProperty).DBValue);
                        db.AddInParameter(command, "@UserDefinedResourceId", DbType.String, ReadProperty(userDefinedResourceIdProperty));
                        db.AddInParameter(command, "@BaseCurrency", DbType.AnsiString, ReadProperty(baseCurrencyProperty));
                        db.AddInParameter(command, "@AllowGaps", DbType.Boolean, ReadProperty(allowGapsProperty));
                        db.AddInParameter(command, "@HireDate", DbType.DateTime, ReadProperty(hireDateProperty).DBValue);
                        db.AddInParameter(command, "@Title", DbType.String, ReadProperty(titleProperty));
                        db.AddInParameter(command, "@TitleEffectiveDate", DbType.DateTime, ReadProperty(TitleEffectiveDateProperty).DBValue);
                        db.AddInParameter(command, "@ManagePersonalPortal", DbType.Boolean, ReadProperty(managePersonalPortalProperty));
                        db.AddInParameter(command, "@ExemptFromResRequest", DbType.Boolean, ReadProperty(exemptFromResRequestProperty));
                        db.AddInParameter(command, "@CostCenter", DbType.Guid, ReadProperty(costCenterProperty).DBValue);
                        db.AddInParameter(command, "@Address", DbType.String, ReadProperty(addressProperty));
                        db.AddInParameter(command, "@City", DbType.String, ReadProperty(cityProperty));
                        db.AddInParameter(command, "@Country", DbType.AnsiString, ReadProperty(countryProperty).DBValue);
                        db.AddInParameter(command, "@Province", DbType.Guid, ReadProperty(provinceProperty).DBValue);
                        db.AddInParameter(command, "@PostalCode", DbType.String, ReadProperty(postalCodeProperty));
                        db.AddInParameter(command, "@LocationId", DbType.Guid, ReadProperty(addressLocationProperty).DBValue);
                        db.AddInParameter(command, "@EmailAddress", DbType.AnsiString, ReadProperty(emailAddressProperty));
                        db.AddInParameter(command, "@MobileNumber", DbType.String, ReadProperty(mobileNumberProperty));
                        db.AddInParameter(command, "@OfficeNumber", DbType.String, ReadProperty(officeNumberProperty));
                        db.AddInParameter(command, "@OfficeNumberExt", DbType.String, ReadProperty(officeNumberExtProperty));
                        db.AddInParameter(command, "@FaxNumber", DbType.String, ReadProperty(faxNumberProperty));
                        db.AddInParameter(command, "@HomePhoneNumber", DbType.String, ReadProperty(homePhoneNumberProperty));
                        db.AddInParameter(command, "@PagerNumber", DbType.String, ReadProperty(pagerNumberProperty));
                        db.AddInParameter(command, "@TimeZone", DbType.AnsiString, ReadProperty(timeZoneProperty).DBValue);
                        db.AddInParameter(command, "@DayStartTime", DbType.DateTime, ReadProperty(dayStartTimeProperty));
                        db.AddInParameter(command, "@DayEndTime", DbType.DateTime, ReadProperty(dayEndTimeProperty));
                        db.AddInParameter(command, "@LoginId", DbType.String, ReadProperty(loginIdProperty));
                        db.AddInParameter(command, "@NTLoginID", DbType.String, ReadProperty(nTLoginIDProperty));
                        db.AddInParameter(command, "@HoursPerDay", DbType.Decimal, ReadProperty(hoursPerDayProperty));
                        db.AddInParameter(command, "@ConversionToDay", DbType.Decimal, ReadProperty(conversionToDayProperty));
                        db.AddInParameter(command, "@PayrollGroup", DbType.String, ReadProperty(payrollGroupProperty));
                        // An empty first payroll date is sent explicitly as DBNull.Value, so the
                        // column is nulled rather than given a default date.
                        db.AddInParameter(command, "@FirstPayroll", DbType.DateTime, ReadProperty(firstPayrollProperty).IsEmpty ? System.DBNull.Value : ReadProperty(firstPayrollProperty).DBValue);
                        db.AddInParameter(command, "@PayrollCycle", DbType.AnsiString, ReadProperty(payrollCycleProperty).DBValue);
                        db.AddInParameter(command, "@PayrollLagDays", DbType.Int16, ReadProperty(payrollLagDaysProperty));
                        db.AddInParameter(command, "@CertificationCycle", DbType.AnsiString, ReadProperty(certificationCycleProperty).DBValue);
                        db.AddInParameter(command, "@CertificationHours", DbType.Decimal, ReadProperty(certificationHoursProperty));
                        db.AddInParameter(command, "@NonWorkingDay", DbType.Int32, ReadProperty(nonWorkingDayProperty));
                        command.ExecuteNonQuery();

                        // After the row is written, three Resource-region cache entries are
                        // dropped: two keyed by the cache prefix joined to ResourceId, plus the
                        // shared workgroup member info entry. terminateResource clears the same
                        // three.
                        MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, ResourceId), CacheRegion.Resource, true);
                        MemCache.CacheRemove(String.Format("{0}{1}", CacheKeys.ResourceInformationNameValueList, ResourceId), CacheRegion.Resource, true);
                        MemCache.CacheRemove(CacheKeys.WorkgroupMemberInfo, CacheRegion.Resource, true);                        
                    }
                    // Availability is recomputed only when the stored time zone was non-empty, the
                    // new one is non-empty, and the two differ. Assigning a first time zone or
                    // clearing it skips this step. OriginalValues must hold a "TimeZone" entry.
                    if (((OriginalValues)["TimeZone"].Value).ToString() != String.Empty &&  TimeZone.Id != String.Empty  && (!((OriginalValues)["TimeZone"].Value).Equals(ReadProperty(timeZoneProperty).DBValue)))
                    {
                        // Update resource availability for off working days.
                        string updateResAvailSP = "UpdateResAvailByNewTimeZone";
                        using (DbCommand command = CPUtilities.GetStoredProcCommand(db, updateResAvailSP))
                        {
                            // Set connection for command.
                            command.Connection = connection;
                            command.Transaction = tx;
                            db.AddInParameter(command, "@Resourceid", DbType.Guid, ResourceId);
                            // The old zone is taken from OriginalValues and the new one from
                            // TimeZone.Id, so the procedure can shift availability from one to the
                            // other.
                            db.AddInParameter(command, "@TimeZoneFrom", DbType.String, (OriginalValues)["TimeZone"].Value);
                            db.AddInParameter(command, "@TimeZoneTo", DbType.String, TimeZone.Id);
                            command.ExecuteNonQuery();
                        }
                    }

                    // Update the Payroll Confidential flag according to PayrollGroup setting in EE Readonly view.
                    UpdatePayrollConfidential(tx);

                    // HistoryId is a fresh Guid string when security tracking is on and empty
                    // otherwise; the history insert below only runs in the tracked case.
                    HistoryId = securityTracking ? Guid.NewGuid().ToString() : string.Empty;
                    if (securityTracking)
                    {
                        FeaturesRolesCommand.ResourceSecurityHistoryInsert(Convert.ToString(ResourceId), HistoryId, tx);
                    }

                    // Licence and cached type updates run only when the resource type differs from
                    // its original value.
                    if (((OriginalValues)["ResourceType"].Value).ToString() != ResourceType.Id)
                    {
                        // Moving to type "E" sets isUndefinedToEnterprise to true and any other
                        // type sets it to false. The call below gets no tx; its changes go into
                        // oldFeaturesLicenced, which the catch block reverses on failure.
                        isUndefinedToEnterprise = ResourceType.Id == "E";
                        FeaturesRolesCommand.UpdateResourceLicenses(Convert.ToString(ResourceId), (bool)isUndefinedToEnterprise, ref oldFeaturesLicenced);

                        //update the cached LM_ResourceType short object 
                        UpdateResourceTypeShort(tx);
                    }


                    // Update all children.
                    FieldManager.UpdateChildren(tx);

                    // The original PrimaryFunctionId value must be an IdentityField<Guid>, or the
                    // cast throws; the primary function is rewritten only when its Id changed.
                    if (!((IdentityField<Guid>)OriginalValues["PrimaryFunctionId"].Value).Id.Equals(PrimaryFunction.Id))
                    {
                        UpdatePrimaryFunction(tx);
                    }

                    // Workgroup handling needs both a global workgroup and a workgroup with
                    // non-empty ids; otherwise the membership tables are left as they are.
                    if (GlobalWorkgroup != null && !GlobalWorkgroup.Id.Equals(Guid.Empty) && Workgroup.Id != null && !Workgroup.Id.Equals(Guid.Empty))
                    {
                        Guid currentGlobalWorkgroupId = Guid.Empty;
                        Guid currentWorkgroupId = Guid.Empty;
                        string currentWorkgroupDescription = string.Empty;
                        // Fills the three ref variables with the workgroup currently stored for
                        // this resource, so they can be compared with the values being saved.
                        GetCurrentWorkgroup(ref currentGlobalWorkgroupId, ref currentWorkgroupId, ref currentWorkgroupDescription, 1);

                        // Update omahaente if workgroup has been modified.
                        if (!GlobalWorkgroup.Id.Equals(currentGlobalWorkgroupId) || !Workgroup.Id.Equals(currentWorkgroupId))
                        {
                            // The history check runs through ResourceCommand rather than this
                            // transaction; an OutputField of "0" allows a history row to be
                            // written at the organizational effective date.
                            var dsCheckWorkgroupMember = ResourceCommand.CheckUpdateWorkgroupHistoryMember(GlobalWorkgroup.Id, Workgroup.Id, ResourceId, OrganizationalInfoEffectiveDate, currentWorkgroupDescription, true);
                            if (Convert.ToString(dsCheckWorkgroupMember.OutputField) == "0")
                            {
                                // The last argument is true only when the effective date is today
                                // or earlier. A date of next week is therefore recorded in history
                                // but not made current.
                                UpdateWorkgroupHistoryMember(tx, GlobalWorkgroup.Id, Workgroup.Id, ResourceId, currentWorkgroupDescription, OrganizationalInfoEffectiveDate, OrganizationalInfoEffectiveDate <= DateTime.Today);
                            }
                            // Update omhawkg only if effective date is todys's or the past's.
                            // Because omhawkg stores the resources who are just assigned without effective date.
                            if (OrganizationalInfoEffectiveDate <= DateTime.Today)
                            {
                                if (!GlobalWorkgroup.Id.Equals(currentGlobalWorkgroupId) || !Workgroup.Id.Equals(currentWorkgroupId))
                                {
                                    UpdateWorkgroup(tx, currentWorkgroupId, currentWorkgroupDescription);
                                }
                            }
                            
                        }
                    }

                    // Organizational info and assignment restrictions are saved on every update,
                    // whether or not the workgroup changed.
                    UpdateResourceOrganizationalInfo(tx);

                    UpdateResourceAssignmentRestrictions(tx);

                    // Restricted resources and workgroups are removed from workforce settings only
                    // when the manager-restrict flag is set.
                    if (ReadProperty(ResourceManagerRestrictResourcesProperty))
                    {
                        RemoveRestrictedResourcesWorkgroupsFromWorkforceSettings(tx);
                    }
                    
                    // The commit comes after every step above, so a failure in any of them leaves
                    // nothing written by this transaction.
                    tx.Commit();
                    connection.Close();
                }
                catch (Exception ex)
                {
                    // A LicenseException nested anywhere in the inner-exception chain replaces the
                    // outer exception, so the caller sees the licence error itself.
                    LicenseException licExp = getLicenceException(ex);

                    if (licExp != null)
                    {
                        ex = licExp;
                    }

                    tx.Rollback();

                    // All three recorded dictionaries are reversed and emptied, covering feature
                    // additions, deletions and the type-change licence update.
                    rollbackFeatureLicenceCounts(addedFeaturesLicenced);
                    rollbackFeatureLicenceCounts(deletedFeaturesLicenced);
                    rollbackFeatureLicenceCounts(oldFeaturesLicenced);

                    // The rethrow happens only after the rollback and the licence reversals, so
                    // the caller gets the error once the data is back in its earlier state.
                    throw (ex);
                }
            
            }
            // These run after the update transaction has committed and in their own work. A set
            // unassign flag terminates the resource as of TerminationDate. Otherwise the password
            // is saved only when the property differs from the fixed placeholder string.
            if (ReadProperty(UnassignResProperty))
            {
                UnassignResource("",  TerminationDate);
            }
            else
            if (ReadProperty(webPasswordProperty) != "ZzZzZzZzZzZzZzZz")
            {
                UpdatePassword(0);
            }
        }


        /// <summary>
        /// Walks the inner-exception chain recursively and returns the first exception whose
        /// runtime type is exactly LicenseException. A derived type does not match, and null comes
        /// back when the chain ends without one.
        /// </summary>
        private LicenseException getLicenceException(Exception ex)
        {
            if (ex.GetType().Equals(typeof(LicenseException)))
            {
                return (LicenseException)ex;
            }
            if (ex.InnerException == null)
            {
                return null;
            }
            return getLicenceException(ex.InnerException);
        }

        /// <summary>
        /// Each entry maps a feature code to the direction its count was changed;
        /// UpdateFeatureLicense is called with the negated flag to undo it. For example, ("X",
        /// false) becomes UpdateFeatureLicense("X", true).
        /// </summary>
        private void rollbackFeatureLicenceCounts(Dictionary<string, bool> featuresLicenced)
        {
            FeaturesRolesCommand featuresRolesCommand = new FeaturesRolesCommand();
            foreach (var featureLic in featuresLicenced)
            {
                featuresRolesCommand.UpdateFeatureLicense(featureLic.Key, !featureLic.Value);
            }
            // Clearing the dictionary means a later rollback or save will not reverse the same
            // entries a second time.
            featuresLicenced.Clear();
        }

        #endregion

        #region DataPortal_DeleteSelf

        /// <summary>
        /// Delete of the object itself reuses the criteria-based delete, passing the current
        /// ResourceId.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            DataPortal_Delete(new SingleCriteria<ResourceEntity, Guid>(ReadProperty(ResourceIdProperty)));
        }

        #endregion

        #region DataPortal_Delete

        /// <summary>
        /// Soft-deletes the resource row and records a "del" workgroup history entry dated today,
        /// both inside one transaction.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<ResourceEntity, Guid> criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            // UpdatedBy is set from the logged-in user before the UPDATE, because the statement
            // writes it into the row.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            // Get database connection and open connection
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    // The row is kept and flagged Deleted; its license fields are zeroed, its
                    // signature is emptied and the server time is stamped, all for the ResourceId
                    // given in the criteria.
                    String sSql = "UPDATE Resources Set Deleted = 1, Licensed=0, License=0, Signature = '', UpdatedOn = GetDate(), UpdatedBy = @UpdatedBy  WHERE ResourceId = @ResourceId";

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sSql))
                    {
                        command.Connection = connection;
                        command.Transaction = tx;
                        db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.Value);
                        db.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        command.ExecuteNonQuery();
                    }
                    // The history check is run with empty workgroup ids and the "del" marker. Only
                    // an OutputField of "0" writes the history row; any other value throws
                    // RecordNotDeletedWarning, so the soft delete is rolled back.
                    var dsCheckWorkgroupMember = ResourceCommand.CheckUpdateWorkgroupHistoryMember(Guid.Empty, Guid.Empty, criteria.Value, DateTime.Today, "del", true);
                    if (Convert.ToString(dsCheckWorkgroupMember.OutputField) == "0")
                    {
                        UpdateWorkgroupHistoryMember(tx, Guid.Empty, Guid.Empty, criteria.Value, "del", DateTime.Today, true);
                    }
                    else
                    {
                        // When the history check does not return "0", an exception is raised
                        // without committing, so the soft delete is rolled back and reported.
                        throw new RecordNotDeletedWarning();
                    }

                    Convert.ToBoolean(1);

                    // Commit the transaction
                    tx.Commit();
                    connection.Close();
                    
                }
                catch (Exception exception)
                {
                    // The rollback undoes the flagged row as well, and the exception is then
                    // passed on to the caller.
                    tx.Rollback();
                    throw (exception);
                }
            }


        }

        #endregion

        #endregion

        #region Instance methods

        /// <summary>
        /// Returns a status string and also stores it in UnassignResult. The CheckIfCanUnassign
        /// output is returned directly when nonzero; "-1" means it completed; "2" means the
        /// post-commit password or email step failed; a licence error gives the first "|"-separated
        /// part of its message; any other error gives "0".
        /// </summary>
        public string UnassignResource(string _resourceId, DateTime dEffectiveDate)
        {
            string _status = "-1";
            ResourceUnassignCommand resUnassignCmd;
            bool unassign_now = false;
            // A nonzero answer returns at once, before any database work, and UnassignResult is
            // not set on that path.
            resUnassignCmd = ResourceUnassignCommand.CheckIfCanUnassign(ResourceId, dEffectiveDate);
            if (resUnassignCmd.CanUnassignOutput != 0)
            {
                return resUnassignCmd.CanUnassignOutput.ToString();
            }

            // Unassignment takes effect immediately only when the effective date is today or
            // earlier. A future date records history and clears the workgroup but skips
            // termination and security removal.
            unassign_now = DateTime.FromOADate(dEffectiveDate.ToOADate()) <= DateTime.Today ? true : false;

            SqlDatabase db = CPUtilities.CreateDatabase();

            // Get database connection and open connection
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                // Begin transaction
                DbTransaction tx = connection.BeginTransaction();

                try
                {
                    // The "uns" history row is written with empty workgroup ids, either way; the
                    // last argument marks whether it applies now.
                    UpdateWorkgroupHistoryMember(tx, Guid.Empty, Guid.Empty, ResourceId, "uns", dEffectiveDate, unassign_now);

                    // The current workgroup membership is replaced with an empty workgroup id and
                    // description.
                    UpdateWorkgroup(tx, Guid.Empty, string.Empty);

                    if (unassign_now)
                    {
                        terminateResource(dEffectiveDate, db, connection, tx);

                        removeApprovers(db, connection, tx);

                        //unassigns features and roles
                        HistoryId = securityTracking ? Guid.NewGuid().ToString() : string.Empty;
                        if (securityTracking)
                        {
                            FeaturesRolesCommand.ResourceSecurityHistoryInsert(Convert.ToString(ResourceId), HistoryId, tx);
                        }

                        // Every assigned feature is deleted. When licences are counted, each
                        // feature code is recorded once as a decrement in deletedFeaturesLicenced,
                        // so a later failure can restore the count.
                        foreach (FeatureEntity feature in Features)
                        {
                            FeaturesRolesCommand.DeleteFeature(Convert.ToString(ResourceId), HistoryId, securityTracking, feature.FeatureCode, CountLicense, tx);
                            
                            if(CountLicense && !deletedFeaturesLicenced.ContainsKey(feature.FeatureCode))
                            {
                                deletedFeaturesLicenced.Add(feature.FeatureCode, false);
                            }
                        }
                        // Roles are removed with the same HistoryId and transaction, and
                        // DeleteRole adds its own licence changes to deletedFeaturesLicenced by
                        // reference.
                        foreach (RoleEntity role in Roles)
                        {
                            FeaturesRolesCommand.DeleteRole(Convert.ToString(ResourceId), HistoryId, securityTracking, Convert.ToString(role.RoleId), CountLicense, ref deletedFeaturesLicenced, false, tx);
                        }
                    }

                    // Commit the transaction
                    tx.Commit();

                    // These account changes run after the commit and outside the transaction, so
                    // their failure cannot undo the unassignment; it only sets the status to "2".
                    if (unassign_now)
                    {
                        try
                        {
                            // Password and email are blanked on the object first, because the
                            // update calls that follow save them from these properties.
                            this.LoadProperty(webPasswordProperty, string.Empty);
                            this.LoadProperty(emailAddressProperty, string.Empty);
                            this.UpdatePassword(1);
                            this.UpdateEmailAddress();
                            this.UpdateNTLoginId();
                        }
                        catch (Exception)
                        {
                            _status = "2";
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions here are not rethrown. They are turned into a status, the
                    // transaction is rolled back, and the deletion licence counts are restored.
                    LicenseException licExp = getLicenceException(ex);

                    if (licExp != null)
                    {
                        ex = licExp;
                        // For a licence error the status is the text before the first "|" in its
                        // message; a message of "5|no licences" would give "5".
                        _status = ex.Message.Split("|".ToCharArray())[0];
                    }
                    else
                    {
                        _status = "0";
                    }

                    tx.Rollback();

                    rollbackFeatureLicenceCounts(deletedFeaturesLicenced);
                }
            }
            // The result is stored for the caller to read, even when an error was caught above.
            this.LoadProperty<string>(UnassignResultProperty, _status);
            return _status;
        }

        /// <summary>
        /// Runs the termination procedure as of the effective date within the caller's transaction,
        /// stamping the logged-in user as updater. It then drops the same three cache entries that
        /// the update clears.
        /// </summary>
        private void terminateResource(DateTime dEffectiveDate, SqlDatabase db, SqlConnection connection, DbTransaction tx)
        {
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "TerminateResource"))
            {
                // Set connection for command.
                command.Connection = connection;
                command.Transaction = tx;

                db.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                db.AddInParameter(command, "@TerminationDate", DbType.DateTime, dEffectiveDate);
                db.AddInParameter(command, "@UpdatedBy", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                command.ExecuteNonQuery();
            }
            MemCache.CacheRemove(string.Format("{0}{1}", CacheKeys.ResInfo, ResourceId), CacheRegion.Resource, true);

            MemCache.CacheRemove(String.Format("{0}{1}", CacheKeys.ResourceInformationNameValueList, ResourceId), CacheRegion.Resource, true);
            MemCache.CacheRemove(CacheKeys.WorkgroupMemberInfo, CacheRegion.Resource, true);
        }
        /// <summary>
        /// Deletes the approver links for this resource through a stored procedure inside the
        /// caller's transaction. UnassignResource calls it only when unassigning takes effect now.
        /// </summary>
        private void removeApprovers(SqlDatabase db, SqlConnection connection, DbTransaction tx)
        {
            //Remove Approvers related to this Resource
            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "UnassignResource_RemoveApprovers"))
            {
                // Set connection for command.
                command.Connection = connection;
                command.Transaction = tx;

                db.AddInParameter(command, "@ResourceId", DbType.Guid, ResourceId);
                command.ExecuteNonQuery();
            }
        }

        #endregion
    }
}

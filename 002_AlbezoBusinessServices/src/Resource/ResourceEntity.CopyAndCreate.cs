/*
 * Copies selected groups of settings from one resource onto this resource, and creates new
 * resources seeded from a global workgroup or from a workgroup. CopyValues works through up to
 * seven sections, each switched on by a flag in the copy criteria. Most scalar fields are copied
 * only when the metadata entry named after the field does not report it disabled, given a value
 * that reflects this resource's current data. Child lists (rates, qualifications, functions,
 * roles, features, access entries) are merged into this resource's own lists rather than replaced
 * wholesale. The two DataPortal_Create overloads load defaults and identity fields, set up
 * property tracking, run the business rules and only then attach the collection-changed handlers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Serialization;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Resource
{
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>
    {
        #region method overrides

        /// <summary>
        /// Copies the sections chosen in criteria from copyResource onto this instance. Fields are
        /// set with LoadProperty. Each metadata check is keyed "Resource|&lt;field&gt;" and is
        /// passed either 0 or 1 for empty or filled identity fields, or the current string length
        /// or list count, so the result can depend on whether this resource already has a value.
        /// </summary>
        private void CopyValues(CriteriaCopyResource criteria, ResourceEntity copyResource)
        {
            MetaDataEntityList metadata = MetaData;
            // Scratch value reused by several sections as the state passed to IsDisabled; each
            // section sets it again before reading it.
            int value;

            if (criteria.ResourceInformation)
            {
                // Employee type is gated by metadata, but the portal, request-exemption, time zone
                // and working-day fields below are copied without any metadata check. Only the Id
                // of the time zone is carried over.
                if (!metadata["Resource|Type"].IsDisabled(this.EmployeeType.IsEmpty ? 0 : 1)) LoadProperty(employeeTypeProperty, new IdentityField<String>(copyResource.EmployeeType.Id, copyResource.EmployeeType.Name));
                LoadProperty(managePersonalPortalProperty, copyResource.ManagePersonalPortal);
                LoadProperty(exemptFromResRequestProperty, copyResource.ExemptFromResRequest);
                LoadProperty(timeZoneProperty, new IdentityField<String>(copyResource.TimeZone.Id));
                LoadProperty(dayStartTimeProperty, copyResource.DayStartTime);
                LoadProperty(dayEndTimeProperty, copyResource.DayEndTime);
            }

            if (criteria.UserManagedInformation)
            {
                if (!metadata["Resource|Country"].IsDisabled(this.Country.IsEmpty ? 0 : 1)) LoadProperty(countryProperty, new IdentityField<String>(copyResource.Country.Id, copyResource.Country.Name));
                if (!metadata["Resource|Address"].IsDisabled(this.Address.Length)) LoadProperty(addressProperty, copyResource.Address);
                if (!metadata["Resource|City"].IsDisabled(this.City.Length)) LoadProperty(cityProperty, copyResource.City);
                if (!metadata["Resource|Prov"].IsDisabled(this.Province.IsEmpty ? 0 : 1)) LoadProperty(provinceProperty, new IdentityField<Guid>(copyResource.Province.Id, copyResource.Province.Name));
                if (!metadata["Resource|Postal"].IsDisabled(this.PostalCode.Length)) LoadProperty(postalCodeProperty, copyResource.PostalCode);
                // Title and its effective date are copied together, and only when the source title
                // is already in effect. For example, a source title effective tomorrow is skipped
                // entirely, leaving this resource's title and date unchanged.
                if (copyResource.TitleEffectiveDate.Date <= System.DateTime.Now.Date && !metadata["Resource|Title"].IsDisabled(this.Title.Length))
                {
                    LoadProperty(titleProperty, copyResource.Title);
                    LoadProperty(TitleEffectiveDateProperty, copyResource.TitleEffectiveDate);
                }
                if (!metadata["Resource|AddressLocation"].IsDisabled(this.AddressLocation.IsEmpty ? 0 : 1)) LoadProperty(addressLocationProperty, new IdentityField<Guid>(copyResource.AddressLocation.Id, copyResource.AddressLocation.Name));
                if (!metadata["Resource|OfficePh"].IsDisabled(this.OfficeNumber.Length)) LoadProperty(officeNumberProperty, copyResource.OfficeNumber);
                if (!metadata["Resource|OfficeExt"].IsDisabled(this.OfficeNumberExt.Length)) LoadProperty(officeNumberExtProperty, copyResource.OfficeNumberExt);
                if (!metadata["Resource|Fax"].IsDisabled(this.FaxNumber.Length)) LoadProperty(faxNumberProperty, copyResource.FaxNumber);
            }

            if (criteria.PayrollInformation)
            {
                // Base currency changes only when three conditions hold: metadata allows it, there
                // is no positive advance balance (null or zero both pass), and the resource has no
                // unapproved expense report according to ResourceCommand.
                if (!metadata["Resource|Currency"].IsDisabled(this.BaseCurrency.Length))
                {
                    //Only if the resource doesn't have an unapproved expense report, and what if expense report has not been paid back by resource
                    if (AdvanceBalance == null || !(AdvanceBalance > 0))
                        if (!ResourceCommand.CheckHaveUnapprovedExpense(this.ResourceId).Found)
                            LoadProperty(baseCurrencyProperty, copyResource.BaseCurrency);
                }
                if (!metadata["Resource|PayrollGroup"].IsDisabled(this.PayrollGroup.Length)) LoadProperty(payrollGroupProperty, copyResource.PayrollGroup);
                if (!metadata["Resource|CostCenter"].IsDisabled(this.CostCenter.IsEmpty ? 0 : 1)) LoadProperty(costCenterProperty, new IdentityField<Guid>(copyResource.CostCenter.Id, copyResource.CostCenter.Name));
                // First payroll date counts as empty (0) for a new resource, or when it equals a
                // SmartDate built from a null DateTime, or when it reports IsEmpty; otherwise 1.
                if (IsNew || this.FirstPayroll == (SmartDate)(DateTime?)null || this.FirstPayroll.IsEmpty) value = 0; else value = 1;
                if (!metadata["Resource|PayrollEndDate"].IsDisabled(value)) LoadProperty(firstPayrollProperty, copyResource.FirstPayroll);
                if (!metadata["Resource|PayFreq"].IsDisabled(this.PayrollCycle.IsEmpty ? 0 : 1)) LoadProperty(payrollCycleProperty, new IdentityField<String>(copyResource.PayrollCycle.Id));
                // From here on value is 0 for a new resource and 1 for an existing one. Pay lag,
                // full-day hours, conversion, certification hours and allow-gaps are all checked
                // with this state.
                if (IsNew) value = 0; else value = 1;
                if (!metadata["Resource|PayLag"].IsDisabled(value)) LoadProperty(payrollLagDaysProperty, copyResource.PayrollLagDays);
                if (!metadata["Resource|FullDayHrs"].IsDisabled(value)) LoadProperty(hoursPerDayProperty, copyResource.HoursPerDay);
                if (!metadata["Resource|ConversionToDay"].IsDisabled(value)) LoadProperty(conversionToDayProperty, copyResource.ConversionToDay);
                if (!metadata["Resource|SubCycle"].IsDisabled(this.CertificationCycle.IsEmpty ? 0 : 1)) LoadProperty(certificationCycleProperty, new IdentityField<String>(copyResource.CertificationCycle.Id));
                if (!metadata["Resource|SubHrs"].IsDisabled(value)) LoadProperty(certificationHoursProperty, copyResource.CertificationHours);
                if (!metadata["Resource|SubHrs"].IsDisabled(value)) LoadProperty(allowGapsProperty, copyResource.AllowGaps);
                // Non-working days are copied with no metadata check.
                LoadProperty(nonWorkingDayProperty, copyResource.NonWorkingDay);
            }

            if (criteria.Confidential)
            {
                // Vacation and annual target hours use the same new-versus-existing state as the
                // payroll section.
                if (IsNew) value = 0; else value = 1;
                if (!metadata["Resource|VacHrs"].IsDisabled(value)) LoadProperty(annualVacationHoursProperty, copyResource.AnnualVacationHours);
                if (!metadata["Resource|AnnualHrs"].IsDisabled(value)) LoadProperty(annualTargetHoursProperty, copyResource.AnnualTargetHours);

                // Only the source's active rates are copied; inactive history stays behind.
                List<RateEntity> activeCopyRates = copyResource.Rates.Where(s => s.Active).Select(r => r).ToList();
                RateEntity[] activeCopyRateArray = new RateEntity[activeCopyRates.Count];
                activeCopyRates.CopyTo(activeCopyRateArray, 0);
                // Existing rates are deactivated only when the source has at least one active
                // rate, so copying from a source with no active rates leaves this resource's rates
                // as they are. Every existing rate then has its rule checks suppressed, and any
                // rate switched off is flagged ActiveChanged.
                if (activeCopyRateArray.Length > 0)
                {
                    foreach (RateEntity rate in Rates)
                    {
                        if (rate.Active)
                        {
                            rate.Active = false;
                            rate.ActiveChanged = true;
                        }
                        rate.SuppressRuleCheck = true;
                    }
                }

                // Each active source rate becomes a new rate on this resource with the same dates
                // and amounts. Example: this resource has 2 rates with 1 active, and the source
                // has 3 active; afterwards there are 5 rates, and only the 3 new copies are
                // active.
                for (int i = 0; i < activeCopyRateArray.Length; i++)
                {
                    RateEntity add = Rates.AddNew();
                    add.ResourceId = this.ResourceId;
                    add.EffectiveDate = activeCopyRateArray[i].EffectiveDate;
                    add.HourlyBillRate = activeCopyRateArray[i].HourlyBillRate;
                    add.HourlyCostRate = activeCopyRateArray[i].HourlyCostRate;
                    add.Rate1 = activeCopyRateArray[i].Rate1;
                    add.Rate2 = activeCopyRateArray[i].Rate2;
                    add.Rate3 = activeCopyRateArray[i].Rate3;
                    add.DailyBillRate = activeCopyRateArray[i].DailyBillRate;
                    add.DailyCostRate = activeCopyRateArray[i].DailyCostRate;
                    add.Currency = activeCopyRateArray[i].Currency;
                    add.OvertimeBillRate = activeCopyRateArray[i].OvertimeBillRate;
                    add.OvertimeCostRate = activeCopyRateArray[i].OvertimeCostRate;
                    add.Active = activeCopyRateArray[i].Active;
                }

                // Reloads the rates property with the same list instance after the additions
                // above.
                LoadProperty(ResourceEntity.RatesProperty, this.Rates);
            }

            if (criteria.Qualifications)
            {
                // Primary function and its effective date travel together, and only when the
                // source's qualification effective date is today or earlier and metadata allows
                // the field.
                if (copyResource.QEffectiveDate.Date <= System.DateTime.Now.Date)
                {
                    if (!metadata["Resource|PrimaryFunction"].IsDisabled(this.PrimaryFunction.IsEmpty ? 0 : 1))
                    {
                        LoadProperty(primaryFunctionProperty, new IdentityField<Guid>(copyResource.PrimaryFunction.Id, copyResource.PrimaryFunction.Name));
                        LoadProperty(QEffectiveDateProperty, copyResource.QEffectiveDate);
                    }
                }

                // Qualifications are matched on the triple of skill category, skill and competency
                // codes. A match has only its years of experience and last-used date overwritten;
                // an unmatched source entry is added as a new qualification. Nothing is removed
                // here.
                foreach (QualificationEntity qualificationCopy in copyResource.Qualifications)
                {
                    QualificationEntity qualification = Qualifications.Where(p =>
                                                                    (p.SkillCategoryCode == qualificationCopy.SkillCategoryCode &&
                                                                     p.SkillCode == qualificationCopy.SkillCode &&
                                                                     p.CompetencyCode == qualificationCopy.CompetencyCode)
                                                                ).FirstOrDefault();
                    if (qualification == null)
                    {
                        qualification = Qualifications.AddNew();
                        qualification.ResourceId = ResourceId;
                        qualification.SkillCategoryCode = qualificationCopy.SkillCategoryCode;
                        qualification.SkillCode = qualificationCopy.SkillCode;
                        qualification.CompetencyCode = qualificationCopy.CompetencyCode;
                        qualification.YearsExperience = qualificationCopy.YearsExperience;
                        qualification.LastUsed = qualificationCopy.LastUsed;
                    }
                    else
                    {
                        qualification.YearsExperience = qualificationCopy.YearsExperience;
                        qualification.LastUsed = qualificationCopy.LastUsed;
                    }
                }

                // Any existing function with the same FunctionId as a source function is removed
                // first. The loop after this one then adds a fresh entry for every source
                // function. The result is the source's functions plus any of this resource's
                // functions that the source lacks. Example: this resource has A and B and the
                // source has B and C; afterwards the list holds A, B and C, with B recreated.
                foreach (FunctionEntity functionCopy in copyResource.Functions)
                {
                    FunctionEntity function = Functions.Where(p => p.FunctionId == functionCopy.FunctionId).FirstOrDefault();
                    Functions.Remove(function); // Delete existing function entries
                }

                foreach (FunctionEntity copyFunction in copyResource.Functions)
                {
                    FunctionEntity dto = this.Functions.NewItem();
                    dto.ResourceId = ResourceId;
                    dto.FunctionId = copyFunction.FunctionId;
                }
            }

            // Roles, features, workgroup access and billing office access are merged additively.
            // Entries are keyed by id or code, existing entries are left untouched, and nothing is
            // removed.
            if (criteria.SecurityAccess)
            {
                // The role and feature merges are gated by metadata, passed the current count of
                // each list. The workgroup and billing office merges below run whenever this
                // section is selected.
                if (!metadata["Resource|Roles"].IsDisabled(this.Roles.Count))
                    foreach (RoleEntity roleCopy in copyResource.Roles)
                    {
                        RoleEntity role = Roles.Where(p => p.RoleId == roleCopy.RoleId).FirstOrDefault();
                        if (role == null)
                        {
                            role = Roles.NewItem();
                            // A new role takes the source role's Signature together with its id
                            // and name.
                            role.Signature = roleCopy.Signature;
                            role.ResourceId = ResourceId;
                            role.RoleId = roleCopy.RoleId;
                            role.RoleName = roleCopy.RoleName;
                        }
                    }

                if (!metadata["Resource|Features"].IsDisabled(this.Features.Count))
                    foreach (FeatureEntity featureCopy in copyResource.Features)
                    {
                        FeatureEntity feature = Features.Where(p => p.FeatureCode == featureCopy.FeatureCode).FirstOrDefault();
                        if (feature == null)
                        {
                            feature = Features.NewItem();
                            feature.Signature = featureCopy.Signature;
                            feature.ResourceId = ResourceId;
                            feature.FeatureCode = featureCopy.FeatureCode;
                        }
                    }

                foreach (WorkgroupAccessEntity wgAccessCopy in copyResource.WorkgroupAccess)
                {
                    WorkgroupAccessEntity wgAccessEntry = WorkgroupAccess.Where(p => p.WorkgroupId == wgAccessCopy.WorkgroupId).FirstOrDefault();
                    if (wgAccessEntry == null)
                    {
                        wgAccessEntry = WorkgroupAccess.NewItem();
                        wgAccessEntry.WorkgroupId = wgAccessCopy.WorkgroupId;
                        wgAccessEntry.WorkgroupAccessResourceId = ResourceId;
                    }
                }

                //Workgroup have to come first then Billing office
                foreach (BillingOfficeAccessEntity boaEntityCopy in copyResource.BillingOfficeAccess)
                {
                    BillingOfficeAccessEntity boaEntry = this.BillingOfficeAccess.Where(p => p.BillingOfficeId == boaEntityCopy.BillingOfficeId).FirstOrDefault();
                    if (boaEntry == null)
                    {
                        boaEntry = this.BillingOfficeAccess.AddNew();
                        boaEntry.BillingOfficeId = boaEntityCopy.BillingOfficeId;
                        boaEntry.AccessResourceID = ResourceId;
                    }
                }                    
            }

            if (criteria.Organizational)
            {
                // Workgroup fields are copied only when the logged-in user has full access, or has
                // access to the source's workgroup. The user id is read from the global context
                // entry "LoggedInUser", so that entry must be present and hold a Guid string, or
                // constructing the Guid throws.
                if (ResourceCommand.CheckUserFullAccess(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())).Found ||
                    ResourceCommand.CheckUserAccessWorkgroup(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), copyResource.Workgroup.Id).Found)
                {
                    //Workgroup should be only updated if resource is not new or test resource  we don't need to call isnew rule as it is called in workgroup copy rule
                    if (!metadata["Resource|Workgroup"].IsDisabled(this.Workgroup.IsEmpty || IsNew ? 0 : 1))
                    {
                        LoadProperty(globalWorkgroupProperty, new IdentityField<Guid>(copyResource.GlobalWorkgroup.Id, copyResource.GlobalWorkgroup.Name));
                        LoadProperty(workgroupProperty, new IdentityField<Guid>(copyResource.Workgroup.Id, copyResource.Workgroup.Name));
                    }
                }
                // Reports-to is copied with its alternate name. The approver fields below carry
                // only the Id.
                if (!metadata["Resource|ReportsTo"].IsDisabled(this.ReportsTo.IsEmpty ? 0 : 1)) LoadProperty(reportsToProperty, new IdentityField<Guid?>(copyResource.ReportsTo.Id, copyResource.ReportsTo.Name, copyResource.ReportsTo.AlternateName));
                // Organizational effective date uses the same empty test as the first payroll
                // date: new, null-equivalent or IsEmpty gives 0.
                if (IsNew || this.OrganizationalInfoEffectiveDate == (SmartDate)(DateTime?)null || this.OrganizationalInfoEffectiveDate.IsEmpty) value = 0; else value = 1;
                if (!metadata["Resource|OrganizationalInfoEffDate"].IsDisabled(value)) LoadProperty(OrganizationalInfoEffectiveDateProperty, copyResource.OrganizationalInfoEffectiveDate);
                if (!metadata["Resource|TimeApp"].IsDisabled(this.TimeApprover.IsEmpty ? 0 : 1)) LoadProperty(timeApproverProperty, new IdentityField<Guid?>(copyResource.TimeApprover.Id));
                if (!metadata["Resource|AltTimeApp"].IsDisabled(this.DelegateTimeApprover.IsEmpty ? 0 : 1)) LoadProperty(delegateTimeApproverProperty, new IdentityField<Guid?>(copyResource.DelegateTimeApprover.Id));
                // The time and expense "delegated" flags are copied without a metadata check, even
                // when the delegate approver itself was not copied.
                LoadProperty(timeApprovalDelegatedProperty, copyResource.TimeApprovalDelegated);
                if (!metadata["Resource|ExpApp"].IsDisabled(this.ExpenseApprover.IsEmpty ? 0 : 1)) LoadProperty(expenseApproverProperty, new IdentityField<Guid?>(copyResource.ExpenseApprover.Id));
                if (!metadata["Resource|AltExpApp"].IsDisabled(this.DelegateExpenseApprover.IsEmpty ? 0 : 1)) LoadProperty(delegateExpenseApproverProperty, new IdentityField<Guid?>(copyResource.DelegateExpenseApprover.Id));
                LoadProperty(expenseApprovalDelegatedProperty, copyResource.ExpenseApprovalDelegated);
            }

        }
        #endregion


        /// <summary>
        /// Creates a new resource under a global workgroup. It sets the supplied resource id, turns
        /// on allow-gaps, and sets a default working day. No workgroup is assigned.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromGlobalWorkgroup criteria)
        {
            // Identity fields and child lists are initialized before any LoadProperty call that
            // depends on them.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(ResourceIdProperty, criteria.NewResourceId);
            LoadProperty(allowGapsProperty, true);
            // The global workgroup's display name is looked up by id through GetDescriptionCommand
            // with entity code "GWG".
            LoadProperty(globalWorkgroupProperty, new IdentityField<Guid>(criteria.GlobalWorkgroupId, Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetEntityName("GWG", criteria.GlobalWorkgroupId.ToString()).Description));
            // Only the time of day on the fixed 1900-01-01 date carries information here: the day
            // runs 08:00 to 17:00.
            LoadProperty(dayStartTimeProperty, new DateTime(1900, 1, 1, 8, 0, 0));
            LoadProperty(dayEndTimeProperty, new DateTime(1900, 1, 1, 17, 0, 0));

            // Property tracking is set up after all defaults are loaded, and the business rules
            // are then run once on the complete state.
            SetupPropertyTracking();
            this.BusinessRules.CheckRules();

            // The Features and Roles handlers are attached last, so none of the loading above
            // happens while they are subscribed.
            Features.CollectionChanged += Features_CollectionChanged;
            Roles.CollectionChanged += Roles_CollectionChanged;
        }

        /// <summary>
        /// Creates a new resource under a specific workgroup. It follows the global-workgroup
        /// overload but also reads the workgroup's default approvers, hours per day and day
        /// conversion from the database.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromWorkgroup criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(ResourceIdProperty, criteria.NewResourceId);
            LoadProperty(allowGapsProperty, true);
            // Both approver joins are LEFT OUTER, so a workgroup with no default approver, or one
            // whose approver resource is deleted, still returns a row, with null approver names.
            // The WHERE clause requires the workgroup to belong to the given global workgroup and
            // not be deleted.
            sb.Append("SELECT w.DefaultTimeApprover, r.Name as TName, r.AlternateName as TAlt, w.DefaultExpenseApprover, r2.Name as EName, r2.AlternateName as EAlt, w.Name, w.HoursPerDay, w.ConversionToDay ");
            sb.Append("FROM WorkGroup w with(nolock) ");
            sb.Append("LEFT OUTER JOIN Resources r with(nolock) ON w.DefaultTimeApprover = r.ResourceId AND r.Deleted=0x0 ");
            sb.Append("LEFT OUTER JOIN Resources r2 with(nolock) ON w.DefaultExpenseApprover = r2.ResourceId AND r2.Deleted=0x0 ");
            sb.Append("WHERE w.WorkGroupId=@WorkGroupId And w.GlobalWorkGroupID=@GlobalWorkGroupID AND w.Deleted=0");
            string workgroupName;
            Albezo.CommonServices.BO.Data.CPSafeDataReader reader;
            using (var command = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // Both ids are bound as Guid parameters rather than concatenated into the SQL
                // text.
                db.AddInParameter(command, "@WorkGroupId", DbType.Guid, criteria.WorkgroupId);
                db.AddInParameter(command, "@GlobalWorkGroupID", DbType.Guid, criteria.GlobalWorkgroupId);
                // Stays empty when no matching workgroup row is found, so the workgroup identity
                // field below then gets the id with an empty name.
                workgroupName = String.Empty;
                reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(command));
            }

            using (reader)
            {
                // Only the first row is read. When there is no row, approvers, hours per day and
                // conversion keep the defaults set by initialization.
                if (reader.Read())
                {
                    LoadProperty(timeApproverProperty, new IdentityField<Guid?>(reader.GetNullableGuid("DefaultTimeApprover"), reader.GetString("TName"), reader.GetString("TAlt")));
                    // The changed flags are raised for both approvers, since they are set here
                    // from workgroup defaults rather than by user edits.
                    LoadProperty(primaryTimeApproverChangedProperty, true);
                    LoadProperty(expenseApproverProperty, new IdentityField<Guid?>(reader.GetNullableGuid("DefaultExpenseApprover"), reader.GetString("EName"), reader.GetString("EAlt")));
                    LoadProperty(primaryExpenseApproverChangedProperty, true);
                    // Hours per day is read as nullable, but ConversionToDay is read with
                    // GetDecimal.
                    LoadProperty(hoursPerDayProperty, reader.GetNullableDecimal("HoursPerDay"));
                    LoadProperty(conversionToDayProperty, reader.GetDecimal("ConversionToDay"));
                    workgroupName = reader.GetString("Name");
                }
            }

            // The workgroup identity field is set whether or not the query matched a row, using
            // criteria.WorkgroupId and whatever name was read.
            LoadProperty(workgroupProperty, new IdentityField<Guid>(criteria.WorkgroupId, workgroupName));
            LoadProperty(globalWorkgroupProperty, new IdentityField<Guid>(criteria.GlobalWorkgroupId, Albezo.CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetEntityName("GWG", criteria.GlobalWorkgroupId.ToString()).Description));
            LoadProperty(dayStartTimeProperty, new DateTime(1900, 1, 1, 8, 0, 0));
            LoadProperty(dayEndTimeProperty, new DateTime(1900, 1, 1, 17, 0, 0));
            // The same closing order as the other overload applies: tracking, then the rule check,
            // then the Features and Roles handlers.
            SetupPropertyTracking();
            this.BusinessRules.CheckRules();
            Features.CollectionChanged += Features_CollectionChanged;
            Roles.CollectionChanged += Roles_CollectionChanged;
        }
    }
}
#pragma warning restore 1591

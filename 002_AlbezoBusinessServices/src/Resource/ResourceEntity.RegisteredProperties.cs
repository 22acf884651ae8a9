using System;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Logging;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Albezo.BusinessServices.Shared;
using Albezo.BusinessServices.TeamFolder;
using Dapper;

namespace Albezo.BusinessServices.Resource
{
  /// <summary>
  /// Encapsulated version of the Resource database table.
  /// </summary>
  public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
  {
    #region [---Properties---]

    /// <summary>
    /// The Primary Key GUID. For internal identification purposes only, not forename.
    /// </summary>
    public static readonly PropertyInfo<Guid>
        ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);
    /// <summary>
    /// When the record was created.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
    /// <summary>
    /// Who created the record.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
    /// <summary>
    /// When the record was last updated.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
    /// <summary>
    /// Who last updated the record.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);

    /// <summary>
    /// User's login ID.
    /// </summary>
    public static readonly PropertyInfo<String>
        nameProperty = RegisterProperty<String>(p => p.Name);
    /// <summary>
    /// Not Used. (Intended for CP1)
    /// </summary>
    public static readonly PropertyInfo<String>
        firstNameProperty = RegisterProperty<String>(p => p.FirstName);
    /// <summary>
    /// Not Used. (Intended for CP1)
    /// </summary>
    public static readonly PropertyInfo<String>
        middleNameProperty = RegisterProperty<String>(p => p.MiddleName);
    /// <summary>
    /// Not Used. (Intended for CP1)
    /// </summary>
    public static readonly PropertyInfo<String>
        lastNameProperty = RegisterProperty<String>(p => p.LastName);
    /// <summary>
    /// A short description of the user. (Not Used)
    /// </summary>
    public static readonly PropertyInfo<String>
        descriptionProperty = RegisterProperty<String>(p => p.Description);
    /// <summary>
    /// Staff ID.
    /// </summary>
    public static readonly PropertyInfo<String>
        userDefinedResourceIdProperty = RegisterProperty<String>(p => p.UserDefinedResourceId);
    /// <summary>
    /// User's job title.
    /// </summary>
    public static readonly PropertyInfo<String>
        titleProperty = RegisterProperty<String>(p => p.Title);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        languageProperty = RegisterProperty<String>(p => p.Language);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        baseCurrencyProperty = RegisterProperty<String>(p => p.BaseCurrency);
    /// <summary>
    /// Hashed copy of the user's password.
    /// </summary>
    public static readonly PropertyInfo<String>
        webPasswordProperty = RegisterProperty<String>(p => p.WebPassword);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        mailURLProperty = RegisterProperty<String>(p => p.MailURL);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        signatureProperty = RegisterProperty<String>(p => p.Signature);
    /// <summary>
    /// If the record has been deleted.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        deletedProperty = RegisterProperty<Boolean>(p => p.Deleted);

    /// <summary>
    /// Login type (either "Windows" or "User Defined")
    /// </summary>
    public static readonly PropertyInfo<IdentityField<String>>
         resourceTypeProperty = RegisterProperty<IdentityField<String>>(p => p.ResourceType);

    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        licensedProperty = RegisterProperty<Boolean>(p => p.Licensed);

    /// <summary>
    /// User's manager in Resource Management.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        reportsToProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ReportsTo);

    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        disableEmailProperty = RegisterProperty<Boolean>(p => p.DisableEmail);
    /// <summary>
    /// User's Employee Group. To set, see the ResourceGroupMember entity.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<String>>
        employeeTypeProperty = RegisterProperty<IdentityField<String>>(p => p.EmployeeType);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Int32>
        licenseProperty = RegisterProperty<Int32>(p => p.License);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        alternateNameProperty = RegisterProperty<String>(p => p.AlternateName);
    /// <summary>
    /// Read only, concatenation of Staff ID and Name.
    /// </summary>
    public static readonly PropertyInfo<String>
        fullNameProperty = RegisterProperty<String>(p => p.FullName);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        allowGapsProperty = RegisterProperty<Boolean>(p => p.AllowGaps);
    /// <summary>
    /// User's Locale. To set, see the ResourceLocale entity.
    /// </summary>
    public static readonly PropertyInfo<Int16>
        lcidProperty = RegisterProperty<Int16>(p => p.Lcid);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Byte?>
        failedLoginAttemptsProperty = RegisterProperty<Byte?>(p => p.FailedLoginAttempts);
    /// <summary>
    /// If set, the user cannot login to the plug-in, expense, or web-platform.
    /// This is used when the user is no longer going to access Albezo via those interfaces, but must remain in the system for data purposes.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        disableLoginProperty = RegisterProperty<Boolean>(p => p.DisableLogin);
    /// <summary>
    /// The user's ResourceFunction. To set, see the ResourceFunctionMember entity.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        primaryFunctionProperty = RegisterProperty<IdentityField<Guid>>(p => p.PrimaryFunction);
    /// <summary>
    /// The date the resource joined the firm. Used to calculate working periods.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        hireDateProperty = RegisterProperty<SmartDate>(p => p.HireDate);
    /// <summary>
    /// If the user has left, when their last day was. (Not currently used).
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        terminationDateProperty = RegisterProperty<SmartDate>(p => p.TerminationDate);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        UnassignResProperty = RegisterProperty<Boolean>(p => p.UnassignRes);
    /// <summary>
    /// A reference to the user's ResourceCostCenter entity.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        costCenterProperty = RegisterProperty<IdentityField<Guid>>(p => p.CostCenter);

    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        managePersonalPortalProperty = RegisterProperty<Boolean>(p => p.ManagePersonalPortal);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        exemptFromResRequestProperty = RegisterProperty<Boolean>(p => p.ExemptFromResRequest);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        addressLocationProperty = RegisterProperty<IdentityField<Guid>>(p => p.AddressLocation);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        addressProperty = RegisterProperty<String>(p => p.Address);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        cityProperty = RegisterProperty<String>(p => p.City);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        provinceProperty = RegisterProperty<IdentityField<Guid>>(p => p.Province);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<String>>
        countryProperty = RegisterProperty<IdentityField<String>>(p => p.Country);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        postalCodeProperty = RegisterProperty<String>(p => p.PostalCode);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        officeNumberProperty = RegisterProperty<String>(p => p.OfficeNumber);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        emailAddressProperty = RegisterProperty<String>(p => p.EmailAddress);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        officeNumberExtProperty = RegisterProperty<String>(p => p.OfficeNumberExt);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        faxNumberProperty = RegisterProperty<String>(p => p.FaxNumber);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        mobileShowProperty = RegisterProperty<Boolean>(p => p.MobileShow);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        mobileNumberProperty = RegisterProperty<String>(p => p.MobileNumber);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        pagerShowProperty = RegisterProperty<Boolean>(p => p.PagerShow);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        pagerNumberProperty = RegisterProperty<String>(p => p.PagerNumber);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        homePhoneShowProperty = RegisterProperty<Boolean>(p => p.HomePhoneShow);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        homePhoneNumberProperty = RegisterProperty<String>(p => p.HomePhoneNumber);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<String>
        commentsProperty = RegisterProperty<String>(p => p.Comments);
    /// <summary>
    /// Not a database property. Used to fill in the Work Location of the user.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        showPictureProperty = RegisterProperty<Boolean>(p => p.ShowPicture);

    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        inoutStatusProperty = RegisterProperty<Boolean>(p => p.InoutStatus);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        inoutMsgProperty = RegisterProperty<String>(p => p.InoutMsg);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Byte>
         syncExchangeProperty = RegisterProperty<Byte>(p => p.SyncExchange);
    /// <summary>
    /// The start time of the user's work day. Used when billing events that span multiple hours.
    /// </summary>
    public static readonly PropertyInfo<DateTime>
        dayStartTimeProperty = RegisterProperty<DateTime>(p => p.DayStartTime);
    /// <summary>
    /// The end time of the user's work day. Used when billing events that span multiple hours.
    /// </summary>
    public static readonly PropertyInfo<DateTime>
        dayEndTimeProperty = RegisterProperty<DateTime>(p => p.DayEndTime);
    /// <summary>
    /// The user's default time zone.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<String>>
         timeZoneProperty = RegisterProperty<IdentityField<String>>(p => p.TimeZone);
    /// <summary>
    /// The format to show time in Albezo. 0 (Default) is hh:mm AM/PM, 1 is hours in decimal format (e.g. 1.5 hours)
    /// </summary>
    public static readonly PropertyInfo<byte>
         timeFormatProperty = RegisterProperty<byte>(p => p.TimeFormat);
    /// <summary>
    /// The standard hours per day. Used when convering an event into a day.
    /// </summary>
    public static readonly PropertyInfo<decimal?>
        hoursPerDayProperty = RegisterProperty<decimal?>(p => p.HoursPerDay);
    /// <summary>
    /// Not Used. (Intended for International use)
    /// </summary>
    public static readonly PropertyInfo<Decimal>
        conversionToDayProperty = RegisterProperty<Decimal>(p => p.ConversionToDay);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Decimal>
        annualTargetHoursProperty = RegisterProperty<Decimal>(p => p.AnnualTargetHours);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Decimal>
        annualVacationHoursProperty = RegisterProperty<Decimal>(p => p.AnnualVacationHours);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Decimal?>
            lieuTimeCarryOverProperty = RegisterProperty<Decimal?>(p => p.LieuTimeCarryOver);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Decimal?>
            holidayCarryOverProperty = RegisterProperty<Decimal?>(p => p.HolidayCarryOver);
    /// <summary>
    /// The user's payroll group (e.g. Weekly, Bi-Weekly, Monthly)
    /// </summary>
    public static readonly PropertyInfo<String>
            payrollGroupProperty = RegisterProperty<String>(p => p.PayrollGroup);
    /// <summary>
    /// The start date of payroll.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        firstPayrollProperty = RegisterProperty<SmartDate>(p => p.FirstPayroll);
    /// <summary>
    /// A reference to the user's payroll cycle entity (e.g Biweekly, E - where the day starts on Monday).
    /// </summary>
    public static readonly PropertyInfo<IdentityField<String>>
        payrollCycleProperty = RegisterProperty<IdentityField<String>>(p => p.PayrollCycle);
    /// <summary>
    /// The lag days in payroll.
    /// </summary>
    public static readonly PropertyInfo<Int16>
        payrollLagDaysProperty = RegisterProperty<Int16>(p => p.PayrollLagDays);
    /// <summary>
    /// A reference to the user's certification cycle entity (e.g Biweekly, E - where the day starts on Monday).
    /// </summary>
    public static readonly PropertyInfo<IdentityField<String>>
        certificationCycleProperty = RegisterProperty<IdentityField<String>>(p => p.CertificationCycle);
    /// <summary>
    /// Hours required to be entered of each payroll.
    /// </summary>
    public static readonly PropertyInfo<Decimal>
        certificationHoursProperty = RegisterProperty<Decimal>(p => p.CertificationHours);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Decimal?>
        advanceBalanceProperty = RegisterProperty<Decimal?>(p => p.AdvanceBalance);
    /// <summary>
    /// When the payroll data was last updated.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        ResourcePayrollUpdatedOnProperty = RegisterProperty<SmartDate>(p => p.ResourcePayrollUpdatedOn);
    /// <summary>
    /// Who last updated the payroll data.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        ResourcePayrollUpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ResourcePayrollUpdatedBy);
    /// <summary>
    /// Who approves this user's time sheets.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        timeApproverProperty = RegisterProperty<IdentityField<Guid?>>(p => p.TimeApprover);

    /// <summary>
    /// If a user has gone on leave (ungoing) and is delegating their time approvals to another user (Use MyTimeDelegate).
    /// This field is used on the UI to indicate which approver is set to be the current delegate.
    /// 
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        timeApprovalDelegatedProperty = RegisterProperty<Boolean>(p => p.TimeApprovalDelegated);

    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        delegateTimeApproverProperty = RegisterProperty<IdentityField<Guid?>>(p => p.DelegateTimeApprover);
    /// <summary>
    /// Who this user is currently delegating their Expense approvals to (if they have gone on leave).
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        expenseApproverProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ExpenseApprover);
    /// <summary>
    /// If a user has gone on leave (on going) and is delegating their Expense approvals to another user (Use MyExpenseDelegate).
    /// This field is used on the UI to indicate which approver is set to be the current delegate.
    /// 
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        expenseApprovalDelegatedProperty = RegisterProperty<Boolean>(p => p.ExpenseApprovalDelegated);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid?>>
        delegateExpenseApproverProperty = RegisterProperty<IdentityField<Guid?>>(p => p.DelegateExpenseApprover);
    /// <summary>
    /// Who this user is currently delegating their time approvals to (if they have gone on leave).
    /// </summary>
    public static readonly PropertyInfo<Guid?>
        myTimeDelegateIdProperty = RegisterProperty<Guid?>(p => p.MyTimeDelegateId);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Guid?>
        myAltTimeDelegateIdProperty = RegisterProperty<Guid?>(p => p.MyAltTimeDelegateId);
    /// <summary>
    /// Who this user is currently delegating their Expense approvals to (if they have gone on leave).
    /// </summary>
    public static readonly PropertyInfo<Guid?>
        myExpenseDelegateIdProperty = RegisterProperty<Guid?>(p => p.MyExpenseDelegateId);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Guid?>
        myAltExpenseDelegateIdProperty = RegisterProperty<Guid?>(p => p.MyAltExpenseDelegateId);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<Boolean>
        invoiceApprovalDelegatedProperty = RegisterProperty<Boolean>(p => p.InvoiceApprovalDelegated);
    /// <summary>
    /// Who is able to approve invoices on the behalf of this user.
    /// </summary>
    public static readonly PropertyInfo<Guid>
        myInvoiceDelegateIdProperty = RegisterProperty<Guid>(p => p.MyInvoiceDelegateId);
    /// <summary>
    /// Who is able to approve second level invoice approvals on the behalf of this user.
    /// </summary>
    public static readonly PropertyInfo<Guid>
        myInvoiceSLDelegateIdProperty = RegisterProperty<Guid>(p => p.MyInvoiceSLDelegateId);

    /// <summary>
    /// Same as Name. (Not Used)
    /// </summary>
    public static readonly PropertyInfo<String>
        loginIdProperty = RegisterProperty<String>(p => p.LoginId);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<String>
        nTLoginIDProperty = RegisterProperty<String>(p => p.NTLoginID);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        globalWorkgroupProperty = RegisterProperty<IdentityField<Guid>>(p => p.GlobalWorkgroup);
    /// <summary>
    /// User's workgroup.
    /// </summary>
    public static readonly PropertyInfo<IdentityField<Guid>>
        workgroupProperty = RegisterProperty<IdentityField<Guid>>(p => p.Workgroup);

    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<bool>
            ResourceManagerRestrictResourcesProperty = RegisterProperty<bool>(p => p.ResourceManagerRestrictResources);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<bool>
            ResourceManagerIncludeExemptResourcesProperty = RegisterProperty<bool>(p => p.ResourceManagerIncludeExemptResources);
    /// <summary>
    /// Not Used.
    /// </summary>
    public static readonly PropertyInfo<bool>
            ResourceManagerIncludeChildWorkgroupProperty = RegisterProperty<bool>(p => p.ResourceManagerIncludeChildWorkgroup);

    /// <summary>
    /// Not Used. Intended for Recruitment.
    /// </summary>
    public static readonly PropertyInfo<Guid?>
            CandidateIdProperty = RegisterProperty<Guid?>(c => c.CandidateId);
    /// <summary>
    /// The day of the week that represents the start of a new week.
    /// 
    /// Note, this will only affect user actions in the Employee Portal, time in Work Orders and WorkPlans will be stored with this as Monday. Time displayed in OC Timesheets will be displayed with this as the Week Start.
    /// 
    /// Sunday = 0
    /// Monday = 1
    /// Tuesday = 2
    /// Wednesday = 3
    /// Thursday = 4
    /// Friday = 5
    /// Saturday = 6
    /// </summary>
    public static readonly PropertyInfo<Int32>
        nonWorkingDayProperty = RegisterProperty<Int32>(p => p.NonWorkingDay);
    /// <summary>
    /// Effective date of when the Title and ResourceFunction, if selected, will be changed to the corresponding value.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        TitleEffectiveDateProperty = RegisterProperty<SmartDate>(p => p.TitleEffectiveDate);
    /// <summary>
    /// Effective Date of when the Workgroup and Reports to, if selected, will be changed to the corresponding value.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        QEffectiveDateProperty = RegisterProperty<SmartDate>(p => p.QEffectiveDate);
    /// <summary>
    /// A string representation of the WorkGroupMemberType Literal value.
    /// </summary>
    public static readonly PropertyInfo<String>
        WorkGroupHistoryMemberTypeProperty = RegisterProperty<String>(p => p.WorkGroupHistoryMemberType);

    /// <summary>
    /// Effective Date of when the Cost Center, Manager and Time Zone, if selected, will be changed to the corresponding value.
    /// </summary>
    public static readonly PropertyInfo<SmartDate>
        OrganizationalInfoEffectiveDateProperty = RegisterProperty<SmartDate>(p => p.OrganizationalInfoEffectiveDate);

    /// <summary>
    /// Registers the flag for a change of primary time approver. It pairs with
    /// primaryExpenseApproverChangedProperty and ReportsToChangedProperty below. CSLA takes the
    /// registered name from the member in the lambda, so this name is lowercase like its backing
    /// member. Renaming the member also renames the property that any code keyed on the name will
    /// look up.
    /// </summary>
    public static readonly PropertyInfo<bool>
        primaryTimeApproverChangedProperty = RegisterProperty<bool>(p => p.primaryTimeApproverChanged);
    /// <summary>
    /// Flag to force an update to the multi-level approver settings for a user.
    /// 
    /// Changes to this need to cascade to:
    /// The RoleRestriction table, Expense and Billing roles
    /// The RoleRestriction table, Time role
    /// The RoleRestriction table, Invoice role
    /// 
    /// </summary>
    public static readonly PropertyInfo<bool>
        primaryExpenseApproverChangedProperty = RegisterProperty<bool>(p => p.primaryExpenseApproverChanged);

    /// <summary>
    /// Flag to force an update to the multi-level approver settings for a user.
    /// This is similar to TimeApproverChanged, but is specific for when the ReporstTo changes.
    /// In this case, the user may have TimeApprover set to that manager, or ExpenseApprover, or both. This would also need to update.
    /// </summary>
    public static readonly PropertyInfo<bool>
            ReportsToChangedProperty = RegisterProperty<bool>(c => c.ReportsToChanged);

    /// <summary>
    /// A string field with no documented meaning. As with every registration here, the name comes
    /// from the lambda (ReturnValue), so renaming the member changes what is registered.
    /// </summary>
    public static readonly PropertyInfo<String>
            ReturnValueProperty = RegisterProperty<String>(c => c.ReturnValue);

    /// <summary>
    /// A string field paired in name with UnassignResProperty above. It is registered from the
    /// UnassignResult member, so that member and this field must keep matching names.
    /// </summary>
    public static readonly PropertyInfo<String>
            UnassignResultProperty = RegisterProperty<String>(c => c.UnassignResult);

    #region [---Child Objects---]

    /// <summary>
    /// ResourceFunction and Role information.
    /// </summary>
    public static readonly PropertyInfo<FunctionEntityList>
            FunctionsProperty = RegisterProperty<FunctionEntityList>(c => c.Functions);

    /// <summary>
    /// Staff member's qualifications relevant to the percent complete daily rules.
    /// May also be used for reference.
    /// </summary>
    public static readonly PropertyInfo<QualificationEntityList>
            QualificationsProperty = RegisterProperty<QualificationEntityList>(c => c.Qualifications);

    /// <summary>
    /// Ratesheets. Not Used.
    /// </summary>
    public static readonly PropertyInfo<RateEntityList>
            RatesProperty = RegisterProperty<RateEntityList>(c => c.Rates);

    /// <summary>
    /// Security Roles this user is in.
    /// </summary>
    public static readonly PropertyInfo<RoleEntityList>
            RolesProperty = RegisterProperty<RoleEntityList>(c => c.Roles);

    /// <summary>
    /// User Login restrictions (through Session Type Settings).
    /// </summary>
    public static readonly PropertyInfo<FeatureEntityList>
            FeaturesProperty = RegisterProperty<FeatureEntityList>(c => c.Features);

    /// <summary>
    /// Optional restrictions for the User's access to Client Workgroups.
    /// </summary>
    public static readonly PropertyInfo<WorkgroupAccessEntityList>
            WorkgroupAccessProperty = RegisterProperty<WorkgroupAccessEntityList>(c => c.WorkgroupAccess);

    /// <summary>
    /// Optional restrictions on the user's ability to reassign users from one Workgroup to another, depending on the Workgroups they originate and are destined to.
    /// </summary>
    public static readonly PropertyInfo<BillingOfficeAccessEntityList>
            BillingOfficeAccessProperty = RegisterProperty<BillingOfficeAccessEntityList>(c => c.BillingOfficeAccess);

    /// <summary>
    /// Access Level Restrictions to Managers by Workgroup.
    /// </summary>
    public static readonly PropertyInfo<ResourceManagerWorkgroupRestrictionEntityList>
            ResourceManagerWorkgroupsProperty = RegisterProperty<ResourceManagerWorkgroupRestrictionEntityList>(c => c.ResourceManagerWorkgroups);

    /// <summary>
    /// Access Level Restrictions to Managers by users (inclusive of all other restrictions).
    /// </summary>
    public static readonly PropertyInfo<ResourceManagerResourceRestrictionEntityList>
            ResourceManagerResourcesProperty = RegisterProperty<ResourceManagerResourceRestrictionEntityList>(c => c.ResourceManagerResources);

    /// <summary>
    /// Attachments this resource has.
    /// </summary>
    public static readonly PropertyInfo<KnowledgeManagementAttachmentList> AttachmentsProperty =
        RegisterProperty<KnowledgeManagementAttachmentList>(p => p.ResourceAttachments);

    /// <summary>
    /// TeamFolders the resource has
    /// </summary>
    public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty =
        RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);

    #endregion

    #endregion
  }
}

using System;
using System.Collections.Generic;
using Csla;
using Csla.Rules;
using Csla.Data;
using Csla.Rules.CommonRules;
using Albezo.CommonServices.BO;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.Extensions;
using Albezo.BusinessServices.Shared;
using System.Reflection;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Logging;
using System.Linq.Expressions;
using FluentValidation;
using System.Transactions;

namespace Albezo.BusinessServices.Resource
{
    [Serializable]
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
    {
        /// <summary>
        /// A null value means the audit status has not been queried yet, and IsFederalAudit fills
        /// it in on first use.
        /// </summary>
        private bool? isFederalAudit = null;
        public bool securityTracking = false;
        /// <summary>
        /// Set from outside before a save so that later steps know whether the resource was a
        /// workgroup member beforehand. Once the save has changed the membership, it can no longer
        /// be worked out from the saved state.
        /// </summary>
        public bool hadWorkgroupMember = false;//TIP 8526747, flag to handle if a resource was workgroup member before save to update my time data.
        /// <summary>
        /// A nullable flag, where null stands apart from an explicit true or false.
        /// </summary>
        private bool? isUndefinedToEnterprise = null;
        /// <summary>
        /// Null until something assigns it. It is a plain field, so CSLA neither tracks nor undoes
        /// changes to it.
        /// </summary>
        public List<QualificationEntity> oldQualifications;

        /// <summary>
        /// Like the other managed properties here, reads and writes go through CSLA's GetProperty
        /// and SetProperty. This applies authorization and, on set, business rules, dirty tracking
        /// and change notification.
        /// </summary>
        public System.Guid ResourceId
        {
            get
            {
                return base.GetProperty(ResourceIdProperty);
            }
            set
            {
                base.SetProperty(ResourceIdProperty, value);
            }
        }

        /// <summary>
        /// A new MetadataCache is constructed on every read of this property, and metadata is
        /// looked up under the fixed key "ResourceEntity". Callers that read it repeatedly should
        /// keep the result.
        /// </summary>
        public MetaDataEntityList MetaData => new MetadataCache().Get("ResourceEntity");
        

        /// <summary>
        /// Get the value for CreatedOn
        /// This is the CreatedOn property it is readonly
        /// </summary>

        public Csla.SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
        }

        /// <summary>
        /// Get the value for CreatedBy
        /// This is the CreatedBy property it is readonly
        /// </summary>

        public IdentityField<System.Guid> CreatedBy
        {
            get
            {
                return GetProperty(CreatedByProperty);
            }
        }

        /// <summary>
        /// Get the value for UpdatedOn
        /// This is the UpdatedOn property it is readonly
        /// </summary>

        public Csla.SmartDate UpdatedOn
        {
            get
            {
                return GetProperty(UpdatedOnProperty);
            }
        }

        /// <summary>
        /// Get the value for UpdatedBy
        /// This is the UpdatedBy property it is readonly
        /// </summary>

        public IdentityField<Nullable<System.Guid>> UpdatedBy
        {
            get
            {
                return GetProperty(UpdatedByProperty);
            }
        }

        /// <summary>
        /// Get/Set the current version of the name
        /// </summary>
        public string Name
        {
            get
            {
                return GetProperty(nameProperty);
            }
            set
            {
                SetProperty(nameProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the first name
        /// </summary>
        public string FirstName
        {
            get
            {
                return GetProperty(firstNameProperty);
            }
            set
            {
                SetProperty(firstNameProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the middle name
        /// </summary>
        public string MiddleName
        {
            get
            {
                return GetProperty(middleNameProperty);
            }
            set
            {
                SetProperty(middleNameProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the last name
        /// </summary>
        public string LastName
        {
            get
            {
                return GetProperty(lastNameProperty);
            }
            set
            {
                SetProperty(lastNameProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the description
        /// </summary>
        public string Description
        {
            get
            {
                return GetProperty(descriptionProperty);
            }
            set
            {
                SetProperty(descriptionProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the userDefinedResourceId
        /// </summary>
        public string UserDefinedResourceId
        {
            get
            {
                return GetProperty(userDefinedResourceIdProperty);
            }
            set
            {
                SetProperty(userDefinedResourceIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the title
        /// </summary>
        public string Title
        {
            get
            {
                return GetProperty(titleProperty);
            }
            set
            {
                SetProperty(titleProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the language
        /// </summary>
        public string Language
        {
            get
            {
                return GetProperty(languageProperty);
            }
            set
            {
                SetProperty(languageProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the baseCurrency
        /// </summary>
        public string BaseCurrency
        {
            get
            {
                return GetProperty(baseCurrencyProperty);
            }
            set
            {
                SetProperty(baseCurrencyProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the webPassword
        /// </summary>
        public string WebPassword
        {
            get
            {
                return GetProperty(webPasswordProperty);
            }
            set
            {
                SetProperty(webPasswordProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the mailURL
        /// </summary>
        public string MailURL
        {
            get
            {
                return GetProperty(mailURLProperty);
            }
            set
            {
                SetProperty(mailURLProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the signature
        /// </summary>
        public string Signature
        {
            get
            {
                return GetProperty(signatureProperty);
            }
            set
            {
                SetProperty(signatureProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the deleted
        /// </summary>
        public bool Deleted
        {
            get
            {
                return GetProperty(deletedProperty);
            }
            set
            {
                SetProperty(deletedProperty, value);
            }
        }
        
        /// <summary>
        /// Get/Set the current version of the resourceType
        /// </summary>
        public IdentityField<string> ResourceType
        {
            get
            {
                return GetProperty(resourceTypeProperty);
            }
            set
            {
                SetProperty(resourceTypeProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the licensed
        /// </summary>
        public bool Licensed
        {
            get
            {
                return GetProperty(licensedProperty);
            }
            set
            {
                SetProperty(licensedProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the reportsTo
        /// </summary>
        public IdentityField<Nullable<System.Guid>> ReportsTo
        {
            get
            {
                return GetProperty(reportsToProperty);
            }
            set
            {
                SetProperty(reportsToProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the disableEmail
        /// </summary>
        public bool DisableEmail
        {
            get
            {
                return GetProperty(disableEmailProperty);
            }
            set
            {
                SetProperty(disableEmailProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the employeeType
        /// </summary>
        public IdentityField<string> EmployeeType
        {
            get
            {
                return GetProperty(employeeTypeProperty);
            }
            set
            {
                SetProperty(employeeTypeProperty, value);
            }
        }
        
        /// <summary>
        /// Get/Set the current version of the license
        /// </summary>
        public int License
        {
            get
            {
                return GetProperty(licenseProperty);
            }
            set
            {
                SetProperty(licenseProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the alternateName
        /// </summary>
        public string AlternateName
        {
            get
            {
                return GetProperty(alternateNameProperty);
            }
            set
            {
                SetProperty(alternateNameProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the fullName
        /// </summary>
        public string FullName
        {
            get
            {
                return GetProperty(fullNameProperty);
            }
            set
            {
                SetProperty(fullNameProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the allowGaps
        /// </summary>
        public bool AllowGaps
        {
            get
            {
                return GetProperty(allowGapsProperty);
            }
            set
            {
                SetProperty(allowGapsProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the lcid
        /// </summary>
        public short Lcid
        {
            get
            {
                return GetProperty(lcidProperty);
            }
            set
            {
                SetProperty(lcidProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the failedLoginAttempts
        /// </summary>
        public Nullable<byte> FailedLoginAttempts
        {
            // Nullable byte, so a stored count is limited to 0 to 255, and null is a separate
            // state from zero.
            get
            {
                return GetProperty(failedLoginAttemptsProperty);
            }
            set
            {
                SetProperty(failedLoginAttemptsProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the disableLogin
        /// </summary>
        public bool DisableLogin
        {
            get
            {
                return GetProperty(disableLoginProperty);
            }
            set
            {
                SetProperty(disableLoginProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the primaryFunction
        /// </summary>
        public IdentityField<System.Guid> PrimaryFunction
        {
            get
            {
                return GetProperty(primaryFunctionProperty);
            }
            set
            {
                SetProperty(primaryFunctionProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the hireDate
        /// </summary>
        public SmartDate HireDate
        {
            get
            {
                return GetProperty(hireDateProperty);
            }
            set
            {
                SetProperty(hireDateProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the terminationDate
        /// </summary>
        public SmartDate TerminationDate
        {
            get
            {
                return GetProperty(terminationDateProperty);
            }
            set
            {
                SetProperty(terminationDateProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the unassignRes
        /// </summary>
        public bool UnassignRes
        {
            get
            {
                return GetProperty(UnassignResProperty);
            }
            set
            {
                SetProperty(UnassignResProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the costCenter
        /// </summary>
        public IdentityField<System.Guid> CostCenter
        {
            get
            {
                return GetProperty(costCenterProperty);
            }
            set
            {
                SetProperty(costCenterProperty, value);
            }
        }
        
        /// <summary>
        /// Get/Set the current version of the managePersonalPortal
        /// </summary>
        public bool ManagePersonalPortal
        {
            get
            {
                return GetProperty(managePersonalPortalProperty);
            }
            set
            {
                SetProperty(managePersonalPortalProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the exemptFromResRequest
        /// </summary>
        public bool ExemptFromResRequest
        {
            get
            {
                return GetProperty(exemptFromResRequestProperty);
            }
            set
            {
                SetProperty(exemptFromResRequestProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the addressLocation
        /// </summary>
        public IdentityField<System.Guid> AddressLocation
        {
            get
            {
                return GetProperty(addressLocationProperty);
            }
            set
            {
                SetProperty(addressLocationProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the address
        /// </summary>
        public string Address
        {
            get
            {
                return GetProperty(addressProperty);
            }
            set
            {
                SetProperty(addressProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the city
        /// </summary>
        public string City
        {
            get
            {
                return GetProperty(cityProperty);
            }
            set
            {
                SetProperty(cityProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the province
        /// </summary>
        public IdentityField<System.Guid> Province
        {
            get
            {
                return GetProperty(provinceProperty);
            }
            set
            {
                SetProperty(provinceProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the country
        /// </summary>
        public IdentityField<string> Country
        {
            get
            {
                return GetProperty(countryProperty);
            }
            set
            {
                SetProperty(countryProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the postalCode
        /// </summary>
        public string PostalCode
        {
            get
            {
                return GetProperty(postalCodeProperty);
            }
            set
            {
                SetProperty(postalCodeProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the officeNumber
        /// </summary>
        public string OfficeNumber
        {
            get
            {
                return GetProperty(officeNumberProperty);
            }
            set
            {
                SetProperty(officeNumberProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the emailAddress
        /// </summary>
        public string EmailAddress
        {
            get
            {
                return GetProperty(emailAddressProperty);
            }
            set
            {
                SetProperty(emailAddressProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the officeNumberExt
        /// </summary>
        public string OfficeNumberExt
        {
            get
            {
                return GetProperty(officeNumberExtProperty);
            }
            set
            {
                SetProperty(officeNumberExtProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the faxNumber
        /// </summary>
        public string FaxNumber
        {
            get
            {
                return GetProperty(faxNumberProperty);
            }
            set
            {
                SetProperty(faxNumberProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the mobileShow
        /// </summary>
        public bool MobileShow
        {
            get
            {
                return GetProperty(mobileShowProperty);
            }
            set
            {
                SetProperty(mobileShowProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the mobileNumber
        /// </summary>
        public string MobileNumber
        {
            get
            {
                return GetProperty(mobileNumberProperty);
            }
            set
            {
                SetProperty(mobileNumberProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the pagerShow
        /// </summary>
        public bool PagerShow
        {
            get
            {
                return GetProperty(pagerShowProperty);
            }
            set
            {
                SetProperty(pagerShowProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the pagerNumber
        /// </summary>
        public string PagerNumber
        {
            get
            {
                return GetProperty(pagerNumberProperty);
            }
            set
            {
                SetProperty(pagerNumberProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the homePhoneShow
        /// </summary>
        public bool HomePhoneShow
        {
            get
            {
                return GetProperty(homePhoneShowProperty);
            }
            set
            {
                SetProperty(homePhoneShowProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the homePhoneNumber
        /// </summary>
        public string HomePhoneNumber
        {
            get
            {
                return GetProperty(homePhoneNumberProperty);
            }
            set
            {
                SetProperty(homePhoneNumberProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the comments
        /// </summary>
        public string Comments
        {
            get
            {
                return GetProperty(commentsProperty);
            }
            set
            {
                SetProperty(commentsProperty, value);
            }
        }
        
        /// <summary>
        /// Get/Set the current version of the showPicture
        /// </summary>
        public bool ShowPicture
        {
            get
            {
                return GetProperty(showPictureProperty);
            }
            set
            {
                SetProperty(showPictureProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the inoutStatus
        /// </summary>
        public bool InoutStatus
        {
            get
            {
                return GetProperty(inoutStatusProperty);
            }
            set
            {
                SetProperty(inoutStatusProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the inoutMsg
        /// </summary>
        public string InoutMsg
        {
            get
            {
                return GetProperty(inoutMsgProperty);
            }
            set
            {
                SetProperty(inoutMsgProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the syncExchange
        /// </summary>
        public byte SyncExchange
        {
            get
            {
                return GetProperty(syncExchangeProperty);
            }
            set
            {
                SetProperty(syncExchangeProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the dayStartTime
        /// </summary>
        public DateTime DayStartTime
        {
            get
            {
                return GetProperty(dayStartTimeProperty);
            }
            set
            {
                SetProperty(dayStartTimeProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the dayEndTime
        /// </summary>
        public DateTime DayEndTime
        {
            get
            {
                return GetProperty(dayEndTimeProperty);
            }
            set
            {
                SetProperty(dayEndTimeProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the timeZone
        /// </summary>
        public IdentityField<string> TimeZone
        {
            get
            {
                return GetProperty(timeZoneProperty);
            }
            set
            {
                SetProperty(timeZoneProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the timeFormat
        /// </summary>
        public byte TimeFormat
        {
            get
            {
                return GetProperty(timeFormatProperty);
            }
            set
            {
                SetProperty(timeFormatProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the hoursPerDay
        /// </summary>
        public Nullable<decimal> HoursPerDay
        {
            // Nullable, unlike ConversionToDay and the annual hour totals, so code that reads it
            // must handle a missing value.
            get
            {
                return GetProperty(hoursPerDayProperty);
            }
            set
            {
                SetProperty(hoursPerDayProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the conversionToDay
        /// </summary>
        public decimal ConversionToDay
        {
            get
            {
                return GetProperty(conversionToDayProperty);
            }
            set
            {
                SetProperty(conversionToDayProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the annualTargetHours
        /// </summary>
        public decimal AnnualTargetHours
        {
            get
            {
                return GetProperty(annualTargetHoursProperty);
            }
            set
            {
                SetProperty(annualTargetHoursProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the annualVacationHours
        /// </summary>
        public decimal AnnualVacationHours
        {
            get
            {
                return GetProperty(annualVacationHoursProperty);
            }
            set
            {
                SetProperty(annualVacationHoursProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the lieuTimeCarryOver
        /// </summary>
        public Nullable<decimal> LieuTimeCarryOver
        {
            get
            {
                return GetProperty(lieuTimeCarryOverProperty);
            }
            set
            {
                SetProperty(lieuTimeCarryOverProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the holidayCarryOver
        /// </summary>
        public Nullable<decimal> HolidayCarryOver
        {
            get
            {
                return GetProperty(holidayCarryOverProperty);
            }
            set
            {
                SetProperty(holidayCarryOverProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the payrollGroup
        /// </summary>
        public string PayrollGroup
        {
            get
            {
                return GetProperty(payrollGroupProperty);
            }
            set
            {
                SetProperty(payrollGroupProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the firstPayroll
        /// </summary>
        public SmartDate FirstPayroll
        {
            get
            {
                return GetProperty(firstPayrollProperty);
            }
            set
            {
                SetProperty(firstPayrollProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the payrollCycle
        /// </summary>
        public IdentityField<string> PayrollCycle
        {
            get
            {
                return GetProperty(payrollCycleProperty);
            }
            set
            {
                SetProperty(payrollCycleProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the payrollLagDays
        /// </summary>
        public short PayrollLagDays
        {
            get
            {
                return GetProperty(payrollLagDaysProperty);
            }
            set
            {
                SetProperty(payrollLagDaysProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the certificationCycle
        /// </summary>
        public IdentityField<string> CertificationCycle
        {
            get
            {
                return GetProperty(certificationCycleProperty);
            }
            set
            {
                SetProperty(certificationCycleProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the certificationHours
        /// </summary>
        public decimal CertificationHours
        {
            get
            {
                return GetProperty(certificationHoursProperty);
            }
            set
            {
                SetProperty(certificationHoursProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the advanceBalance
        /// </summary>
        public Nullable<decimal> AdvanceBalance
        {
            get
            {
                return GetProperty(advanceBalanceProperty);
            }
            set
            {
                SetProperty(advanceBalanceProperty, value);
            }
        }

        /// <summary>
        /// Get the value for UpdatedOn
        /// This is the UpdatedOn property it is readonly
        /// </summary>

        public Csla.SmartDate ResourcePayrollUpdatedOn
        {
            get
            {
                return GetProperty(ResourcePayrollUpdatedOnProperty);
            }
        }

        /// <summary>
        /// Get the value for UpdatedBy
        /// This is the UpdatedBy property it is readonly
        /// </summary>

        public IdentityField<Nullable<System.Guid>> ResourcePayrollUpdatedBy
        {
            get
            {
                return GetProperty(ResourcePayrollUpdatedByProperty);
            }
        }

        /// <summary>
        /// Get/Set the current version of the timeApprover
        /// </summary>
        public IdentityField<Nullable<System.Guid>> TimeApprover
        {
            get
            {
                return GetProperty(timeApproverProperty);
            }
            set
            {
                SetProperty(timeApproverProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the timeApprovalDelegated
        /// </summary>
        public bool TimeApprovalDelegated
        {
            get
            {
                return GetProperty(timeApprovalDelegatedProperty);
            }
            set
            {
                SetProperty(timeApprovalDelegatedProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the delegateTimeApprover
        /// </summary>
        public IdentityField<Nullable<System.Guid>> DelegateTimeApprover
        {
            get
            {
                return GetProperty(delegateTimeApproverProperty);
            }
            set
            {
                SetProperty(delegateTimeApproverProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the expenseApprover
        /// </summary>
        public IdentityField<Nullable<System.Guid>> ExpenseApprover
        {
            get
            {
                return GetProperty(expenseApproverProperty);
            }
            set
            {
                SetProperty(expenseApproverProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the expenseApprovalDelegated
        /// </summary>
        public bool ExpenseApprovalDelegated
        {
            get
            {
                return GetProperty(expenseApprovalDelegatedProperty);
            }
            set
            {
                SetProperty(expenseApprovalDelegatedProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the delegateExpenseApprover
        /// </summary>
        public IdentityField<Nullable<System.Guid>> DelegateExpenseApprover
        {
            get
            {
                return GetProperty(delegateExpenseApproverProperty);
            }
            set
            {
                SetProperty(delegateExpenseApproverProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the myTime delegate
        /// </summary>
        public Nullable<System.Guid> MyTimeDelegateId
        {
            get
            {
                return GetProperty(myTimeDelegateIdProperty);
            }
            set
            {
                SetProperty(myTimeDelegateIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the alt myTime delegate
        /// </summary>
        public Nullable<System.Guid> MyAltTimeDelegateId
        {
            get
            {
                return GetProperty(myAltTimeDelegateIdProperty);
            }
            set
            {
                SetProperty(myAltTimeDelegateIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the myExpense delegate
        /// </summary>
        public Nullable<System.Guid> MyExpenseDelegateId
        {
            get
            {
                return GetProperty(myExpenseDelegateIdProperty);
            }
            set
            {
                SetProperty(myExpenseDelegateIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the alt myExpense delegate
        /// </summary>
        public Nullable<System.Guid> MyAltExpenseDelegateId
        {
            get
            {
                return GetProperty(myAltExpenseDelegateIdProperty);
            }
            set
            {
                SetProperty(myAltExpenseDelegateIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the InvoiceApprovalDelegated
        /// </summary>
        public bool InvoiceApprovalDelegated
        {
            get
            {
                return GetProperty(invoiceApprovalDelegatedProperty);
            }
            set
            {
                SetProperty(invoiceApprovalDelegatedProperty, value);
            }
        }       

        /// <summary>
        /// Get/Set the current version of the my invoice delegate
        /// </summary>
        public System.Guid MyInvoiceDelegateId
        {
            // Unlike the time and expense delegate ids, this is a non-nullable Guid, so "no value"
            // can only show up as the default Guid and never as null.
            get
            {
                return GetProperty(myInvoiceDelegateIdProperty);
            }
            set
            {
                SetProperty(myInvoiceDelegateIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the my invoice service line delegate
        /// </summary>
        public System.Guid MyInvoiceSLDelegateId
        {
            // Non-nullable for the same reason as MyInvoiceDelegateId.
            get
            {
                return GetProperty(myInvoiceSLDelegateIdProperty);
            }
            set
            {
                SetProperty(myInvoiceSLDelegateIdProperty, value);
            }
        }

        /// <summary>
        /// These four are plain auto-properties, not managed properties. Setting them does not mark
        /// the entity dirty, run validation rules, raise change notification or take part in
        /// n-level undo.
        /// </summary>
        public System.Guid PasswordTokenId { get; set; }
        public bool IsResource { get; set; }
        public string TemporaryWebPassword { get; set; }
        public bool IsPasswordExpired { get; set; }

        /// <summary>
        /// Get/Set the current version of the loginId
        /// </summary>
        public string LoginId
        {
            get
            {
                return GetProperty(loginIdProperty);
            }
            set
            {
                SetProperty(loginIdProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the nTLoginID
        /// </summary>
        public string NTLoginID
        {
            get
            {
                return GetProperty(nTLoginIDProperty);
            }
            set
            {
                SetProperty(nTLoginIDProperty, value);          
            }
        }

        /// <summary>
        /// Get/Set the current version of the globalWorkgroup
        /// </summary>
        public IdentityField<System.Guid> GlobalWorkgroup
        {
            get
            {
                return GetProperty(globalWorkgroupProperty);
            }
            set
            {
                SetProperty(globalWorkgroupProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the workgroup
        /// </summary>
        public IdentityField<System.Guid> Workgroup
        {
            get
            {
                return GetProperty(workgroupProperty);
            }
            set
            {
                SetProperty(workgroupProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the resourceManagerRestrictResources
        /// </summary>
        public bool ResourceManagerRestrictResources
        {
            get
            {
                return GetProperty(ResourceManagerRestrictResourcesProperty);
            }
            set
            {
                SetProperty(ResourceManagerRestrictResourcesProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the resourceManagerIncludeExemptResources
        /// </summary>
        public bool ResourceManagerIncludeExemptResources
        {
            get
            {
                return GetProperty(ResourceManagerIncludeExemptResourcesProperty);
            }
            set
            {
                SetProperty(ResourceManagerIncludeExemptResourcesProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the resourceManagerIncludeChildWorkgroup
        /// </summary>
        public bool ResourceManagerIncludeChildWorkgroup
        {
            get
            {
                return GetProperty(ResourceManagerIncludeChildWorkgroupProperty);
            }
            set
            {
                SetProperty(ResourceManagerIncludeChildWorkgroupProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the candidateId
        /// </summary>
        public System.Guid? CandidateId
        {
            get
            {
                return GetProperty(CandidateIdProperty);
            }
            set
            {
                SetProperty(CandidateIdProperty, value);
            }
        }

        public int NonWorkingDay
        {
            get
            {
                return GetProperty(nonWorkingDayProperty);
            }
            set
            {
                SetProperty(nonWorkingDayProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the title effective date.
        /// </summary>
        public SmartDate TitleEffectiveDate
        {
            get
            {
                return GetProperty(TitleEffectiveDateProperty);
            }
            set
            {
                SetProperty(TitleEffectiveDateProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current version of the contract effective date.
        /// </summary>
        public SmartDate QEffectiveDate
        {
            get
            {
                return GetProperty(QEffectiveDateProperty);
            }
            set
            {
                SetProperty(QEffectiveDateProperty, value);
            }
        }
        /// <summary>
        /// Get/Set the current version of the current workgroup history entry member type
        /// </summary>
        public string WorkGroupHistoryMemberType
        {
            get
            {
                return GetProperty(WorkGroupHistoryMemberTypeProperty);
            }
            set
            {
                SetProperty(WorkGroupHistoryMemberTypeProperty, value);
            }
        }
        /// <summary>
        /// Get/Set the current version of the current workgroup history effectivedate member type.
        /// </summary>
        public SmartDate OrganizationalInfoEffectiveDate
        {
            get
            {
                return GetProperty(OrganizationalInfoEffectiveDateProperty);
            }
            set
            {
                SetProperty(OrganizationalInfoEffectiveDateProperty, value);
            }
        }

        /// <summary>
        /// Managed like the other properties, so setting this flag marks the entity dirty and is
        /// carried through a save along with the data.
        /// </summary>
        public bool primaryTimeApproverChanged//The time approver between the resource record and time approvers tab is out of sync; TIP-9107656.
        {
            get
            {
                return GetProperty(primaryTimeApproverChangedProperty);
            }
            set
            {
                SetProperty(primaryTimeApproverChangedProperty, value);
            }
        }
        /// <summary>
        /// Managed in the same way as primaryTimeApproverChanged.
        /// </summary>
        public bool primaryExpenseApproverChanged//The primary exp approver between the resource record and the exp approvers tab is out of sync; TIP-9169128
        {
            get
            {
                return GetProperty(primaryExpenseApproverChangedProperty);
            }
            set
            {
                SetProperty(primaryExpenseApproverChangedProperty, value);
            }
        }
        
        /// <summary>
        /// Get/Set the PT-38941 Accrual_SQL_Server_Function to W-32116 Accrual_SQL_Server_Function
        /// </summary>
        public bool ReportsToChanged
        {
            // A managed flag. Setting it marks the entity dirty.
            get
            {
                return GetProperty(ReportsToChangedProperty);
            }
            set
            {
                SetProperty(ReportsToChangedProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the ROR DisableLicensingOnResourceActivation to W-60342 Licensing_And_Security_Resource_Activation.
        /// </summary>
        public string ReturnValue
        {
            get
            {
                return GetProperty(ReturnValueProperty);
            }
            set
            {
                SetProperty(ReturnValueProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the UnassignResult T-62070 Task_Unassign_Resource_Validation
        /// </summary>
        public string UnassignResult
        {
            get
            {
                return GetProperty(UnassignResultProperty);
            }
            set
            {
                SetProperty(UnassignResultProperty, value);
            }
        }

        /// <summary>
        /// Returns whether the resource is under federal audit.
        /// </summary>
        public bool IsFederalAudit
        {
            get
            {
                // The federal-audit flag is looked up only on first read and cached in the field
                // for the rest of this instance's life, so a change to the audit status made after
                // that first read is not seen until the entity is fetched again.
                if (isFederalAudit == null)
                    isFederalAudit = ResourceCommand.CheckIfFederalAudit(ResourceId).Found;

                // Anything that is not exactly true, including a lookup result that left the field
                // null, is reported as false.
                if (isFederalAudit != null && isFederalAudit != false)
                    return true;

                return false;
            }
        }

        /// <summary>
        /// Returns false for Contact or Contractor resource.
        /// </summary>
        public bool CountLicense
        {
            get
            {
                // A licence is counted only when the resource type id is "E" and the
                // organisational effective date has already arrived. For example, a type "E"
                // resource whose effective date is tomorrow returns false today and true from
                // tomorrow onward. Every other type id returns false whatever its dates.
                if(ResourceType.Id == "E" && OrganizationalInfoEffectiveDate <= DateTime.Today)
                    return true;
                else
                    return false;
            }
        }

        #region Business profiles child property

        /// <summary>
        /// Get/Set the current function list.
        /// </summary>
        public FunctionEntityList Functions
        {
            get
            {
                return GetProperty(FunctionsProperty);
            }
            set
            {
                SetProperty(FunctionsProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current qualification list.
        /// </summary>
        public QualificationEntityList Qualifications
        {
            get
            {
                return GetProperty(QualificationsProperty);
            }
            set
            {
                SetProperty(QualificationsProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current rate list.
        /// </summary>
        public RateEntityList Rates
        {
            get
            {
                return GetProperty(RatesProperty);
            }
            set
            {
                SetProperty(RatesProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the current role list.
        /// </summary>
        public RoleEntityList Roles
        {
            get
            {
                return GetProperty(RolesProperty);
            }
            set
            {
                SetProperty(RolesProperty, value);
            }
        }
        /// <summary>
        /// Get/Set the current feature list.
        /// </summary>
        public FeatureEntityList Features
        {
            get
            {
                return GetProperty(FeaturesProperty);
            }
            set
            {
                SetProperty(FeaturesProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the accessible workgroup list.
        /// </summary>
        public WorkgroupAccessEntityList WorkgroupAccess
        {
            get
            {
                return GetProperty(WorkgroupAccessProperty);
            }
            set
            {
                SetProperty(WorkgroupAccessProperty, value);
            }
        }

        /// <summary>
        /// Get/Set the accessible billing office list.
        /// </summary>
        public BillingOfficeAccessEntityList BillingOfficeAccess
        {
            get
            {
                return GetProperty(BillingOfficeAccessProperty);
            }
            set
            {
                SetProperty(BillingOfficeAccessProperty, value);
            }
        }

        #endregion Business profiles child property

        /// <summary>
        /// The child list is held as a managed property, so its own dirty and valid state feeds
        /// into this entity's IsDirty and IsValid.
        /// </summary>
        public ResourceManagerWorkgroupRestrictionEntityList ResourceManagerWorkgroups
        {
            get
            {
                return GetProperty(ResourceManagerWorkgroupsProperty);
            }
            set
            {
                SetProperty(ResourceManagerWorkgroupsProperty, value);
            }
        }

        /// <summary>
        /// Managed child list, like ResourceManagerWorkgroups.
        /// </summary>
        public ResourceManagerResourceRestrictionEntityList ResourceManagerResources
        {
            get
            {
                return GetProperty(ResourceManagerResourcesProperty);
            }
            set
            {
                SetProperty(ResourceManagerResourcesProperty, value);
            }
        }

        /// <summary>
        /// There is no setter. The list can only be loaded by this getter.
        /// </summary>
        public KnowledgeManagementAttachmentList ResourceAttachments
        {
            get
            {
                // The attachment list is fetched on first access rather than during the main
                // fetch. LoadProperty stores it without marking the entity dirty and without
                // running business rules, so merely reading attachments never turns a clean
                // resource into one that needs saving.
                if(!this.FieldManager.FieldExists(AttachmentsProperty))
                {
                    // ReadProperty is used for the id so that loading attachments does not go
                    // through the property authorization check that GetProperty would apply.
                    LoadProperty(AttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("Resource", ReadProperty(ResourceIdProperty)));
                    // Bound views are told about the newly loaded list, because LoadProperty
                    // itself raises no change notification.
                    OnPropertyChanged(AttachmentsProperty);
                }

                // Later reads find the field already present and skip the load, so the list is
                // fetched at most once per instance unless the field manager drops the field.
                return base.GetProperty(AttachmentsProperty);
            }
        }
    }
}

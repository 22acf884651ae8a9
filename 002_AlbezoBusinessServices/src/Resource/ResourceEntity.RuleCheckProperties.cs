/*
 * Chooses which resource properties business rules will check for a given property set, on top of
 * what the base class already registers. The base method runs first, then the set name picks one
 * of two fixed groups: address and contact fields for "ResourceAddress", or payroll and hours
 * fields for "ResourcePayRole". Each entry uses the property name as both key and value. Any other
 * set name adds nothing here.
 */
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Resource
{
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
    {
        /// <summary>
        /// Adds types of objects that contain BusinessRule properties to be checked.
        /// </summary>
        /// <param name="PropertySetName">Property set name.</param>
        protected override void AddBusinessRuleCheckProperties(string PropertySetName)
        {
            // The base call comes first so its entries are already in BusinessRulesCheckProperties
            // before this set's entries are added; leaving it out would drop whatever the base
            // contributes for the same set name.
            base.AddBusinessRuleCheckProperties(PropertySetName);
            // C# string switch matching is exact and case-sensitive, so a name such as
            // "resourceaddress" falls through to default and adds nothing.
            switch (PropertySetName)
            {
                case "ResourceAddress":
                    {
                        // Every Add in this set passes the same string as key and value, so the
                        // entry maps a property name to itself.
                        BusinessRulesCheckProperties.Add("EmailAddress", "EmailAddress");
                        BusinessRulesCheckProperties.Add("Address", "Address");
                        BusinessRulesCheckProperties.Add("City", "City");
                        BusinessRulesCheckProperties.Add("Country", "Country");
                        BusinessRulesCheckProperties.Add("Province", "Province");
                        BusinessRulesCheckProperties.Add("PostalCode", "PostalCode");
                        BusinessRulesCheckProperties.Add("AddressLocation", "AddressLocation");
                        BusinessRulesCheckProperties.Add("MobileNumber", "MobileNumber");
                        BusinessRulesCheckProperties.Add("OfficeNumber", "OfficeNumber");
                        BusinessRulesCheckProperties.Add("OfficeNumberExt", "OfficeNumberExt");
                        BusinessRulesCheckProperties.Add("FaxNumber", "FaxNumber");
                        BusinessRulesCheckProperties.Add("PagerNumber", "PagerNumber");
                        BusinessRulesCheckProperties.Add("HomePhoneNumber", "HomePhoneNumber");
                        break;
                    }
                // Payroll, certification, target-hour and carry-over fields, again each keyed by
                // its own name.
                case "ResourcePayRole":
                    {
                        BusinessRulesCheckProperties.Add("FirstPayroll", "FirstPayroll");
                        BusinessRulesCheckProperties.Add("PayrollGroup", "PayrollGroup");
                        BusinessRulesCheckProperties.Add("PayrollCycle", "PayrollCycle");
                        BusinessRulesCheckProperties.Add("HoursPerDay", "HoursPerDay");
                        BusinessRulesCheckProperties.Add("ConversionToDay", "ConversionToDay");
                        BusinessRulesCheckProperties.Add("PayrollLagDays", "PayrollLagDays");
                        BusinessRulesCheckProperties.Add("CertificationCycle", "CertificationCycle");
                        BusinessRulesCheckProperties.Add("CertificationHours", "CertificationHours");
                        BusinessRulesCheckProperties.Add("NonWorkingDay", "NonWorkingDay");
                        BusinessRulesCheckProperties.Add("AnnualTargetHours", "AnnualTargetHours");
                        BusinessRulesCheckProperties.Add("AnnualVacationHours", "AnnualVacationHours");
                        BusinessRulesCheckProperties.Add("HolidayCarryOver", "HolidayCarryOver");
                        BusinessRulesCheckProperties.Add("LieuTimeCarryOver", "LieuTimeCarryOver");
                        break;
                    }
                // An unrecognised set name returns without adding anything, so only the base
                // class's entries for that name remain.
                default:
                    {
                        return;
                    }
            }
        }
    }
}

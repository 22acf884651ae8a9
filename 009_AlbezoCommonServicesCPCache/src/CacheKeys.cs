/*
 * Supplies a fixed set of named string keys for the cache: each static, get-only property on
 * CacheKeys returns a string literal spelled exactly like the property itself. The class holds no
 * state and needs no setup or call order, so callers simply read a property wherever they need the
 * key text. Because these are properties rather than const fields, code compiled against this
 * assembly fetches the text at run time instead of copying it in at compile time. Identifiers in a
 * C# class are unique and each value repeats its identifier, so no two keys share the same text.
 */
namespace Albezo.CommonServices.CPCache
{
    /// <summary>
    /// Cache keys used by CPCache
    /// </summary>
    public class CacheKeys
    {
        /// <summary>
        /// The returned text matches the property name letter for letter, spelling included.
        /// Editing the literal changes the key text itself, while renaming only the property
        /// changes just the call sites. A C# string literal is interned, so every call returns the
        /// same string instance and allocates nothing.
        /// </summary>
        public static string AccesibleDashboards
        {
            get { return "AccesibleDashboards"; }
        }
        public static string AccesibleReports
        {
            get { return "AccesibleReports"; }
        }
        public static string BillingTypeNameValueList
        {
            get { return "BillingTypeNameValueList"; }
        }
        public static string BudgetFiscalPeriodNameValueList
        {
            get { return "BudgetFiscalPeriodNameValueList"; }
        }
        public static string CampaignCategoryNameValueList
        {
            get { return "CampaignCategoryNameValueList"; }
        }
        public static string CampaignCostItemNameValueList
        {
            get { return "CampaignCostItemNameValueList"; }
        }
        public static string CategoryNameValueList
        {
            get { return "CategoryNameValueList"; }
        }
        /// <summary>
        /// Differs from CategoryNameValueList only by its suffix, yet the two are separate keys
        /// with separate text. A value stored under one cannot be reached through the other's text.
        /// </summary>
        public static string CategoryNameValueListWkg
        {
            get { return "CategoryNameValueListWkg"; }
        }
        public static string CertificationCycleNameValueList
        {
            get { return "CertificationCycleNameValueList"; }
        }
        public static string ClientPortalWorkgroupMemberInfo
        {
            get { return "ClientPortalWorkgroupMemberInfo"; }
        }
        public static string CodeDetailNameValueList
        {
            get { return "CodeDetailNameValueList"; }
        }
        public static string Country
        {
            get { return "Country"; }
        }
        public static string CreditNoteInvoiceFormatNameValueList
        {
            get { return "CreditNoteInvoiceFormatNameValueList"; }
        }
        public static string CurrencyNameValueList
        {
            get { return "CurrencyNameValueList"; }
        }
        public static string DailyRateSetupNameValueList
        {
            get { return "DailyRateSetupNameValueList"; }
        }
        /// <summary>
        /// Like every other member here, this has a getter only, so the key text cannot be
        /// reassigned through the property at run time, as it could be with a public static field.
        /// </summary>
        public static string DefaultCPTempDB
        {
            get { return "DefaultCPTempDB"; }
        }
        public static string DemandCriterias
        {
            get { return "DemandCriterias"; }
        }
        public static string EmployeeTypeNameValueList
        {
            get { return "EmployeeTypeNameValueList"; }
        }
        public static string EngagementStatusNameValueList
        {
            get { return "EngagementStatusNameValueList"; }
        }
        public static string EnhancedSessionManagement
        {
            get { return "EnhancedSessionManagement"; }
        }
        public static string ErrorCodeMap
        {
            get { return "ErrorCodeMap"; }
        }
        public static string ExpenseBillingTypeNameValueList
        {
            get { return "ExpenseBillingTypeNameValueList"; }
        }
        public static string FieldOptions
        {
            get { return "FieldOptions"; }
        }
        public static string FiscalPeriodNameValueList
        {
            get { return "FiscalPeriodNameValueList"; }
        }
        public static string FiscalYearNameValueList
        {
            get { return "FiscalYearNameValueList"; }
        }
        public static string FunctionNameValueList
        {
            get { return "FunctionNameValueList"; }
        }
        public static string FunctionSkillNameValueList
        {
            get { return "FunctionSkillNameValueList"; }
        }
        public static string HelpdeskNameValueList
        {
            get { return "HelpdeskNameValueList"; }
        }
        public static string InvoiceFormatNameValueList
        {
            get { return "InvoiceFormatNameValueList"; }
        }
        public static string InvoiceLookupNameValueList
        {
            get { return "InvoiceLookupNameValueList"; }
        }
        public static string InvoiceStatusNameValueList
        {
            get { return "InvoiceStatusNameValueList"; }
        }
        public static string KbSearchPageParameters
        {
            get { return "KbSearchPageParameters"; }
        }
        /// <summary>
        /// Each getter takes no input and returns a literal, so a key here never varies by caller.
        /// This one yields the same text on every call.
        /// </summary>
        public static string MaxTimeUnitPerDay
        {
            get { return "MaxTimeUnitPerDay"; }
        }
        public static string PaymentTermNameValueList
        {
            get { return "PaymentTermNameValueList"; }
        }
        public static string PayrollCycleNameValueList
        {
            get { return "PayrollCycleNameValueList"; }
        }
        public static string PhaseNameValueList
        {
            get { return "PhaseNameValueList"; }
        }
        public static string PortfolioCategoryNameValueList
        {
            get { return "PortfolioCategoryNameValueList"; }
        }
        public static string ProjectStatusNameValueList
        {
            get { return "ProjectStatusNameValueList"; }
        }
        public static string ProjectTypeNameValueList
        {
            get { return "ProjectTypeNameValueList"; }
        }
        public static string Province
        {
            get { return "Province"; }
        }
        public static string PushNotificationConfiguration
        {
            get { return "PushNotificationConfiguration"; }
        }
        public static string Qualifications
        {
            get { return "Qualifications"; }
        }
        public static string RemitToNameValueList
        {
            get { return "RemitToNameValueList"; }
        }
        public static string RemitToToolTipNameValueList
        {
            get { return "RemitToToolTipNameValueList"; }
        }
        public static string RequestBillingTypeNameValueList
        {
            get { return "RequestBillingTypeNameValueList"; }
        }
        /// <summary>
        /// This member sits among the R keys out of strict alphabetical order. Its position in the
        /// class has no effect on the value returned.
        /// </summary>
        public static string RecentAccessEntityUrl
        {
            get { return "RecentAccessEntityUrl"; }
        }
        public static string ResConvToDays
        {
            get { return "ResConvToDays"; }
        }
        public static string ResInfo
        {
            get { return "ResInfo"; }
        }
        public static string ResourceFunction
        {
            get { return "ResourceFunction"; }
        }
        public static string ResourceInformationNameValueList
        {
            get { return "ResourceInformationNameValueList"; }
        }
        public static string SalesStatusNameValueList
        {
            get { return "SalesStatusNameValueList"; }
        }
        public static string ServerSettingsInfo
        {
            get { return "ServerSettingsInfo"; }
        }
        public static string SkillCategoriesNameValueList
        {
            get { return "SkillCategoriesNameValueList"; }
        }
        public static string SkillCompetencyNameValueList
        {
            get { return "SkillCompetencyNameValueList"; }
        }
        public static string SkillNameValueList
        {
            get { return "SkillNameValueList"; }
        }
        public static string Skills
        {
            get { return "Skills"; }
        }
        public static string SubCategoryNameValueList
        {
            get { return "SubCategoryNameValueList"; }
        }
        public static string SupportSearchNameValueList
        {
            get { return "SupportSearchNameValueList"; }
        }
        public static string TaxScheduleNameValueList
        {
            get { return "TaxScheduleNameValueList"; }
        }
        public static string TimeCodesMetadata
        {
            get { return "TimeCodesMetadata"; }
        }
        public static string TimeZoneNameValueList
        {
            get { return "TimeZoneNameValueList"; }
        }

        /// <summary>
        /// Shares the UDF prefix with the next seven keys, but each returns its own full text.
        /// Nothing in this class ties them together beyond the shared start of the string.
        /// </summary>
        public static string UDFConditionalFormulaAssociations
        {
            get { return "UDFConditionalFormulaAssociations"; }
        }

        public static string UDFConditionalFormulaResourceFilters
        {
            get { return "UDFConditionalFormulaResourceFilters"; }
        }

        /// <summary>
        /// As text this is the start of the two keys above, but it is a separate key in its own
        /// right and returns only its own literal.
        /// </summary>
        public static string UDFConditionalFormulas
        {
            get { return "UDFConditionalFormulas"; }
        }

        public static string UDFCookie
        {
            get { return "UDFCookie"; }
        }

        public static string UDFHasConfigurableFieldsDefined
        {
            get { return "UDFHasConfigurableFieldsDefined"; }
        }

        public static string UDFMetadata
        {
            get { return "UDFMetadata"; }
        }

        public static string UDFProfileSectionMapping
        {
            get { return "UDFProfileSectionMapping"; }
        }
        public static string UDFStructure
        {
            get { return "UDFStructure"; }
        }

        public static string UIDefaultLanguage
        {
            get { return "UIDefaultLanguage"; }
        }
        public static string UIFontSizeAndUnilingual
        {
            get { return "UIFontSizeAndUnilingual"; }
        }
        public static string UILanguages
        {
            get { return "UILanguages"; }
        }
        /// <summary>
        /// Unilingual and UIFontSizeAndUnilingual are distinct keys even though one text contains
        /// the other. Each getter returns only its own literal.
        /// </summary>
        public static string Unilingual
        {
            get { return "Unilingual"; }
        }

        public static string WorkCodeCategoriesNameValueList
        {
            get { return "WorkCodeCategoriesNameValueList"; }
        }
        public static string WorkCodesNameValueList
        {
            get { return "WorkCodesNameValueList"; }
        }
        public static string WorkLocationGroupNameValueList
        {
            get { return "WorkLocationGroupNameValueList"; }
        }
        public static string WorkLocationNameValueList
        {
            get { return "WorkLocationNameValueList"; }
        }
        /// <summary>
        /// This key and ClientPortalWorkgroupMemberInfo end with the same text but are different
        /// strings. Changing any capital letter here would also produce a different string.
        /// </summary>
        public static string WorkgroupMemberInfo
        {
            get { return "WorkgroupMemberInfo"; }
        }
    }
}

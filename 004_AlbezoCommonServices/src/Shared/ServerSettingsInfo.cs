using System;
using Csla;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared
{
   /// <summary>
   /// Read-only server-wide settings, filled once per fetch and never changed afterwards. It is
   /// [Serializable] so that CSLA can move it across the data portal.
   /// </summary>
   [Serializable]
   public class ServerSettingsInfo : CPReadOnlyBase<ServerSettingsInfo>
   {
      /// <summary>
      /// Public constructor.
      /// </summary>
      public ServerSettingsInfo() { }

      #region ServerSettingsInfoCriteria
      /// <summary>
      /// Criteria for the fetch. Its only job is to carry the repository to DataPortal_Fetch.
      /// </summary>
      [Serializable()]
      protected internal class ServerSettingsInfoCriteria : CPCriteriaBase<ServerSettingsInfoCriteria>
      {
         /// <summary>
         /// Registered as a CSLA managed property so the repository travels with the criteria
         /// through the data portal.
         /// </summary>
         public static readonly PropertyInfo<IServerSettingsInfoRepository> RepositoryProperty = RegisterProperty<IServerSettingsInfoRepository>(c => c.Repository);
         /// <summary>
         /// data repository object to get and save ServerSetting entity
         /// </summary>
         internal IServerSettingsInfoRepository Repository
         {
            get { return ReadProperty(RepositoryProperty); }
            // The setter is private so that the repository can be set only from the constructor
            // below.
            private set { LoadProperty(RepositoryProperty, value); }
         }

         /// <summary>
         /// Internal constructor
         /// </summary>
         internal ServerSettingsInfoCriteria(IServerSettingsInfoRepository repository)
         {
            //Will provide data via dependency injection, Default to 
            //Real data repository if none specified.
            this.Repository = repository == null ? new ServerSettingsInfoRepository() : repository;
         }

      }
      #endregion

      #region Properties

      public static readonly PropertyInfo<Guid> ServerSettingsIdProperty = RegisterProperty<Guid>(p => p.ServerSettingsId);
      public Guid ServerSettingsId
      {
         get { return ReadProperty(ServerSettingsIdProperty); }
      }

      public static readonly PropertyInfo<String> EmailMergeURLProperty = RegisterProperty<String>(p => p.EmailMergeURL);
      public String EmailMergeURL
      {
         get { return ReadProperty(EmailMergeURLProperty); }
      }

      public static readonly PropertyInfo<String> EmailMergeGuestURLProperty = RegisterProperty<String>(p => p.EmailMergeGuestURL);
      public String EmailMergeGuestURL
      {
         get { return ReadProperty(EmailMergeGuestURLProperty); }
      }

      public static readonly PropertyInfo<String> EnterpriseURLProperty = RegisterProperty<String>(p => p.EnterpriseURL);
      public String EnterpriseURL
      {
         get { return ReadProperty(EnterpriseURLProperty); }
      }

      public static readonly PropertyInfo<Boolean> EnableSSLProperty = RegisterProperty<Boolean>(p => p.EnableSSL);
      public Boolean EnableSSL
      {
         get { return ReadProperty(EnableSSLProperty); }
      }

      public static readonly PropertyInfo<String> FeedbackAddressProperty = RegisterProperty<String>(p => p.FeedbackAddress);
      public String FeedbackAddress
      {
         get { return ReadProperty(FeedbackAddressProperty); }
      }

      public static readonly PropertyInfo<Boolean> PlanInDaysProperty = RegisterProperty<Boolean>(p => p.PlanInDays);
      public Boolean PlanInDays
      {
         get { return ReadProperty(PlanInDaysProperty); }
      }

      public static readonly PropertyInfo<Int32> ProjectPlanningNumberDecimalPlacesProperty = RegisterProperty<Int32>(p => p.ProjectPlanningNumberDecimalPlaces);
      public Int32 ProjectPlanningNumberDecimalPlaces
      {
         // A count of decimal places. It is 0 when no record was loaded.
         get { return ReadProperty(ProjectPlanningNumberDecimalPlacesProperty); }
      }

      public static readonly PropertyInfo<Boolean> CustomerHistoryTrackingProperty = RegisterProperty<Boolean>(p => p.CustomerHistoryTracking);
      public Boolean CustomerHistoryTracking
      {
         get { return ReadProperty(CustomerHistoryTrackingProperty); }
      }

      public static readonly PropertyInfo<Boolean> RestrictKMAttachmentsProperty = RegisterProperty<Boolean>(p => p.RestrictKMAttachments);
      public Boolean RestrictKMAttachments
      {
         get { return ReadProperty(RestrictKMAttachmentsProperty); }
      }

      public static readonly PropertyInfo<String> SurveyResponseURLProperty = RegisterProperty<String>(p => p.SurveyResponseURL);
      public String SurveyResponseURL
      {
         get { return ReadProperty(SurveyResponseURLProperty); }
      }

      /// <summary>
      ///  get  session timeout from the server , in Minutes.
      /// </summary>
      public static readonly PropertyInfo<Int32> SessionTimeoutProperty = RegisterProperty<Int32>(p => p.SessionTimeout);

      /// <summary>
      /// The value is in minutes, as the summary on the registration says. Any conversion to
      /// another unit is left to the caller.
      /// </summary>
      public Int32 SessionTimeout
      {
         get { return ReadProperty(SessionTimeoutProperty); }
      }

      public static readonly PropertyInfo<String> AlternateNameSeparatorProperty = RegisterProperty<String>(p => p.AlternateNameSeparator);
      public String AlternateNameSeparator
      {
         get { return ReadProperty(AlternateNameSeparatorProperty); }
      }

      public static readonly PropertyInfo<Boolean> EnableDisclaimerProperty = RegisterProperty<Boolean>(p => p.EnableDisclaimer);
      public Boolean EnableDisclaimer
      {
         get { return ReadProperty(EnableDisclaimerProperty); }
      }

      public static readonly PropertyInfo<String> DisclaimerContentProperty = RegisterProperty<String>(p => p.DisclaimerContent);
      public String DisclaimerContent
      {
         get { return ReadProperty(DisclaimerContentProperty); }
      }

      public static readonly PropertyInfo<String> TimeControlSettingProperty = RegisterProperty<String>(p => p.TimeControlSetting);
      public String TimeControlSetting
      {
         get { return ReadProperty(TimeControlSettingProperty); }
      }

      public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(p => p.CreatedBy);
      public Guid CreatedBy
      {
         get { return ReadProperty(CreatedByProperty); }
      }

      public static readonly PropertyInfo<DateTime> CreatedOnProperty = RegisterProperty<DateTime>(p => p.CreatedOn);
      public DateTime CreatedOn
      {
         get { return ReadProperty(CreatedOnProperty); }
      }

      public static readonly PropertyInfo<Guid?> UpdatedByProperty = RegisterProperty<Guid?>(p => p.UpdatedBy);
      public Guid? UpdatedBy
      {
         get { return ReadProperty(UpdatedByProperty); }
      }

      public static readonly PropertyInfo<DateTime?> UpdatedOnProperty = RegisterProperty<DateTime?>(p => p.UpdatedOn);
      public DateTime? UpdatedOn
      {
         get { return ReadProperty(UpdatedOnProperty); }
      }

      public static readonly PropertyInfo<decimal> HoursPerDayProperty = RegisterProperty<decimal>(p => p.HoursPerDay);
      /// <summary>
      /// This is a decimal and can hold fractions. It is 0 when no record was loaded, so check for
      /// that before dividing by it.
      /// </summary>
      public decimal HoursPerDay
      {
         get { return ReadProperty(HoursPerDayProperty); }
      }

      /// <summary>
      /// get report designer url from the server.
      /// </summary>
      public static readonly PropertyInfo<String> ReportDesignerURLProperty = RegisterProperty<String>(p => p.ReportDesignerURL);
      public String ReportDesignerURL
      {
         get { return ReadProperty(ReportDesignerURLProperty); }
      }

      /// <summary>
      /// get high security from the server to determine users' related record can be open or not.
      /// </summary>
      public static readonly PropertyInfo<Boolean> HighSecurityProperty = RegisterProperty<Boolean>(p => p.HighSecurity);
      public Boolean HighSecurity
      {
         get { return ReadProperty(HighSecurityProperty); }
      }

      /// <summary>
      /// Get NameFormat from database
      /// </summary>
      public static readonly PropertyInfo<String> NameFormatProperty = RegisterProperty<String>(p => p.NameFormat);
      public String NameFormat
      {
         get { return ReadProperty(NameFormatProperty); }
      }

      /// <summary>
      /// Get NameFormat (CJK) from database
      /// </summary>
      public static readonly PropertyInfo<String> NameFormatCJKProperty = RegisterProperty<String>(p => p.NameFormatCJK);
      public String NameFormatCJK
      {
         get { return ReadProperty(NameFormatCJKProperty); }
      }

      /// <summary>
      /// Specifies whether security tracking is active.
      /// </summary>
      public static readonly PropertyInfo<Boolean> SecurityTrackingProperty = RegisterProperty<Boolean>(p => p.SecurityTracking);
      public Boolean SecurityTracking
      {
         get { return ReadProperty(SecurityTrackingProperty); }
      }

      /// <summary>
      /// Specifies whether to Actual Date Used is active.
      /// </summary>
      public static readonly PropertyInfo<Boolean> ActualDateUsedProperty = RegisterProperty<Boolean>(p => p.ActualDateUsed);
      public Boolean ActualDateUsed
      {
         get { return ReadProperty(ActualDateUsedProperty); }
      }

      /// <summary>
      /// Specifies whether to Currency Conversion Date Used is active.
      /// </summary>
      public static readonly PropertyInfo<Boolean> CurConvertDateUsedProperty = RegisterProperty<Boolean>(p => p.CurConvertDateUsed);
      public Boolean CurConvertDateUsed
      {
         get { return ReadProperty(CurConvertDateUsedProperty); }
      }

      public static readonly PropertyInfo<String> MasterReportCurProperty = RegisterProperty<String>(p => p.MasterReportCur);
      public String MasterReportCur
      {
         get { return ReadProperty(MasterReportCurProperty); }
      }

      public static readonly PropertyInfo<String> RepofAffectedTaskProperty = RegisterProperty<String>(p => p.RepofAffectedTask);
      public String RepofAffectedTask
      {
         get { return ReadProperty(RepofAffectedTaskProperty); }
      }

      public static readonly PropertyInfo<String> RepofParentRequestProperty = RegisterProperty<String>(p => p.RepofParentRequest);
      public String RepofParentRequest
      {
         get { return ReadProperty(RepofParentRequestProperty); }
      }

      /// <summary>
      /// Resource planning default purge schedule for past year
      /// </summary>
      public static readonly PropertyInfo<Nullable<byte>> DemandPastYearsProperty = RegisterProperty<Nullable<byte>>(p => p.DemandPastYears);
      /// <summary>
      /// Nullable byte, so the range is 0 to 255 years, and null when no value is stored.
      /// </summary>
      public Nullable<byte> DemandPastYears
      {
         get { return ReadProperty(DemandPastYearsProperty); }
      }

      /// <summary>
      /// Resource planning default purge schedule for future year
      /// </summary>
      public static readonly PropertyInfo<Nullable<byte>> DemandFutureYearsProperty = RegisterProperty<Nullable<byte>>(p => p.DemandFutureYears);
      /// <summary>
      /// Nullable byte, so the range is 0 to 255 years, and null when no value is stored.
      /// </summary>
      public Nullable<byte> DemandFutureYears
      {
         get { return ReadProperty(DemandFutureYearsProperty); }
      }

      /// <summary>
      /// Resource planning default of non-working day.
      /// </summary>
      public static readonly PropertyInfo<byte> NonWorkingDayProperty = RegisterProperty<byte>(p => p.NonWorkingDay);
      /// <summary>
      /// A plain byte, so it is never null. When no record is found it stays 0.
      /// </summary>
      public byte NonWorkingDay
      {
         get { return ReadProperty(NonWorkingDayProperty); }
      }

      public static readonly PropertyInfo<byte> RDPrjSourceTypeProperty = RegisterProperty<byte>(p => p.RDPrjSourceType);
      public byte RDPrjSourceType
      {
         get { return ReadProperty(RDPrjSourceTypeProperty); }
      }

      public static readonly PropertyInfo<Boolean> RDOppTypeProperty = RegisterProperty<Boolean>(p => p.RDOppType);
      public Boolean RDOppType
      {
         get { return ReadProperty(RDOppTypeProperty); }
      }

      /// <summary>
      /// Record the default office creating from Resource Demand Project.
      /// </summary>
      public static readonly PropertyInfo<Guid> RDDefaultBillingOfficeProperty = RegisterProperty<Guid>(p => p.RDDefaultBillingOffice);
      public Guid RDDefaultBillingOffice
      {
         get { return ReadProperty(RDDefaultBillingOfficeProperty); }
      }

      public static readonly PropertyInfo<DateTime> WKFStartTimeProperty = RegisterProperty<DateTime>(p => p.WKFStartTime);
      /// <summary>
      /// When entering time, this will be the default start time for the duration
      /// a resource can enter time on a given day.
      /// </summary>
      public DateTime WKFStartTime
      {
         get { return ReadProperty(WKFStartTimeProperty); }
      }

      public static readonly PropertyInfo<DateTime> WKFEndTimeProperty = RegisterProperty<DateTime>(p => p.WKFEndTime);
      /// <summary>
      /// When entering time, this will be the default end time for the duration
      /// a resource can enter time on a given day.
      /// </summary>
      public DateTime WKFEndTime
      {
         get { return ReadProperty(WKFEndTimeProperty); }
      }

      public static readonly PropertyInfo<Boolean> EnableResourceLevelingProperty = RegisterProperty<Boolean>(p => p.EnableResourceLeveling);
      public Boolean EnableResourceLeveling
      {
         get { return ReadProperty(EnableResourceLevelingProperty); }
      }

      /// <summary>
      /// using to decide tree for the new prj can be select request tree or service tree only.
      /// True -- Request tree only.
      /// False -- Service tree only.
      /// </summary>
      public static readonly PropertyInfo<Boolean> RestrictProjectRequestProperty = RegisterProperty<Boolean>(p => p.RestrictProjectRequest);
      public Boolean RestrictProjectRequest
      {
         get { return ReadProperty(RestrictProjectRequestProperty); }
      }

      public static readonly PropertyInfo<Boolean> EnableDialogTypeOverrideProperty = RegisterProperty<Boolean>(p => p.EnableDialogTypeOverride);
      public Boolean EnableDialogTypeOverride
      {
         get { return ReadProperty(EnableDialogTypeOverrideProperty); }
      }

      /// <summary>
      /// Nullable. A null value means the stored setting is absent, which is different from false.
      /// </summary>
      public static readonly PropertyInfo<Nullable<Boolean>> KeepFundingSrcforArchiveProperty = RegisterProperty<Nullable<Boolean>>(p => p.KeepFundingSrcforArchive);
      public Nullable<Boolean> KeepFundingSrcforArchive
      {
         get { return ReadProperty(KeepFundingSrcforArchiveProperty); }
      }

      public static readonly PropertyInfo<String> ReportPreRenderServiceURLProperty = RegisterProperty<String>(p => p.ReportPreRenderServiceURL);
      public String ReportPreRenderServiceURL
      {
         get { return ReadProperty(ReportPreRenderServiceURLProperty); }
      }

      /// <summary>
      /// Indicates whether or not Cognos Integration is Enabled for the Customer
      /// </summary>
      public static readonly PropertyInfo<Boolean> CognosEnabledProperty = RegisterProperty<Boolean>(p => p.CognosEnabled);
      public Boolean CognosEnabled
      {
         get { return ReadProperty(CognosEnabledProperty); }
      }

      public static readonly PropertyInfo<String> CognosURLProperty = RegisterProperty<String>(p => p.CognosURL);
      public String CognosURL
      {
         get { return ReadProperty(CognosURLProperty); }
      }

      /// <summary>
      /// Based upon Customer -> Parameters -> TimeExpenseEntryAndApprove -> 'Attach Expense Receipts to Time Analysis Activities'.
      /// </summary>
      public static readonly PropertyInfo<Boolean> AttachForExpProperty = RegisterProperty<Boolean>(p => p.AttachForExp);
      public Boolean AttachForExp
      {
         get { return ReadProperty(AttachForExpProperty); }
      }

      /// <summary>
      /// Based upon Customer -> Parameters -> TimeExpenseEntryAndApprove -> 'Attach Receipts to Time Analysis Activities'.
      /// </summary>
      public static readonly PropertyInfo<Boolean> AttachForExrProperty = RegisterProperty<Boolean>(p => p.AttachForExr);
      public Boolean AttachForExr
      {
         get { return ReadProperty(AttachForExrProperty); }
      }

      /// <summary>
      /// BGT_ExchangeRateDateType
      /// </summary>
      public static readonly PropertyInfo<Int16> BGT_ExchangeRateDateTypeProperty = RegisterProperty<Int16>(p => p.BGT_ExchangeRateDateType);

      /// <summary>
      /// The date that is used to determine the conversion rate for resource planning only, since the being-displayed exchange rate
      /// is the one that is associated with this exchanged date. 
      /// </summary>
      public Int16 BGT_ExchangeRateDateType
      {
         // This is an Int16 code. The meaning of each value is decided outside this class.
         get { return ReadProperty(BGT_ExchangeRateDateTypeProperty); }
      }

      /// <summary>
      /// BGT_ExchangeRateDate.
      /// </summary>
      public static readonly PropertyInfo<SmartDate> BGT_ExchangeRateDateProperty = RegisterProperty<SmartDate>(p => p.BGT_ExchangeRateDate);

      /// <summary>
      /// The date that is used to determine the conversion rate for resource planning only, since the being-displayed exchange rate
      /// is the one that is associated with this exchanged date. 
      /// </summary>
      public SmartDate BGT_ExchangeRateDate
      {
         get { return ReadProperty(BGT_ExchangeRateDateProperty); }
      }

      /// <summary>
      /// BGT_ActualsExchangeRateDateType.
      /// </summary>
      public static readonly PropertyInfo<Int16> BGT_ActualsExchangeRateDateTypeProperty = RegisterProperty<Int16>(p => p.BGT_ActualsExchangeRateDateType);

      /// <summary>
      /// The date that is used to determine the conversion rate for resource management only, since the being-displayed exchange rate 
      /// is the one that is associated with this exchanged date.
      /// </summary>
      public Int16 BGT_ActualsExchangeRateDateType
      {
         get { return ReadProperty(BGT_ActualsExchangeRateDateTypeProperty); }
      }

      /// <summary>
      /// BGT_ActualsExchangeRateDate.
      /// </summary>
      public static readonly PropertyInfo<SmartDate> BGT_ActualsExchangeRateDateProperty = RegisterProperty<SmartDate>(p => p.BGT_ActualsExchangeRateDate);

      /// <summary>
      /// The date that is used to determine the conversion rate for resource management only, since the being-displayed exchange rate 
      /// is the one that is associated with this exchanged date.
      /// </summary>
      public SmartDate BGT_ActualsExchangeRateDate
      {
         get { return ReadProperty(BGT_ActualsExchangeRateDateProperty); }
      }

      /// <summary>
      /// BGT_ReplacePastOption.
      /// </summary>
      public static readonly PropertyInfo<Int16> BGT_ReplacePastOptionProperty = RegisterProperty<Int16>(p => p.BGT_ReplacePastOption);

      /// <summary>
      /// 1, when replace past amounts is enabled
      /// 2, when replace past amounts is disabled.
      /// </summary>
      public Int16 BGT_ReplacePastOption
      {
         // The summary lists only 1 and 2. A value of 0 is what you get when no record was loaded.
         get { return ReadProperty(BGT_ReplacePastOptionProperty); }
      }

      /// <summary>
      /// Web Version Number
      /// </summary>
      public static readonly PropertyInfo<String> VersionProperty = RegisterProperty<String>(c => c.Version);

      /// <summary>
      /// Web Version Number
      /// </summary>
      public String Version
      {
         get { return ReadProperty(VersionProperty); }
      }

      /// <summary>
      /// Gets the access token time-to-live in seconds.
      /// </summary>
      public static readonly PropertyInfo<int> AccessTokenTTLProperty = RegisterProperty<int>(c => c.AccessTokenTTL);

      /// <summary>
      /// Gets the access token time-to-live in seconds.
      /// </summary>
      public int AccessTokenTTL
      {
         // The value is in seconds. For example, 3600 means one hour.
         get { return ReadProperty(AccessTokenTTLProperty); }
      }

      /// <summary>
      /// Gets the login service URI.
      /// </summary>
      public static readonly PropertyInfo<Uri> LoginServiceProperty = RegisterProperty<Uri>(c => c.LoginService);

      /// <summary>
      /// Gets the login service URI.
      /// </summary>
      public Uri LoginService
      {
         get { return ReadProperty(LoginServiceProperty); }
      }

      /// <summary>
      /// Gets the swagger URI.
      /// </summary>
      public static readonly PropertyInfo<Uri> SwaggerProperty = RegisterProperty<Uri>(c => c.Swagger);

      /// <summary>
      /// Gets the swagger URI.
      /// </summary>
      public Uri Swagger
      {
         get { return ReadProperty(SwaggerProperty); }
      }

      /// <summary>
      /// Gets the swagger UI URI.
      /// </summary>
      public static readonly PropertyInfo<Uri> SwaggerUiProperty = RegisterProperty<Uri>(c => c.SwaggerUi);

      /// <summary>
      /// Gets the swagger UI URI.
      /// </summary>
      public Uri SwaggerUi
      {
         get { return ReadProperty(SwaggerUiProperty); }
      }

      /// <summary>
   /// Get the API server URL set per customer
   /// </summary>
   public static readonly PropertyInfo<string> ApiUrlProperty = RegisterProperty<string>(p => p.ApiUrl);
   /// <summary>
   /// Expression-bodied, but read-only in the same way as the other properties.
   /// </summary>
   public string ApiUrl => ReadProperty(ApiUrlProperty);

      /// <summary>
      /// Gets a value indicating whether time entry restrictions are enabled (backdated timesheets).
      /// </summary>
      public static readonly PropertyInfo<Boolean> TimeEntryRestrictionsEnabledProperty = RegisterProperty<Boolean>(p => p.TimeEntryRestrictionsEnabled);

      /// <summary>
      /// Gets a value indicating whether time entry restrictions are enabled (backdated timesheets).
      /// </summary>
      public Boolean TimeEntryRestrictionsEnabled
      {
         get { return ReadProperty(TimeEntryRestrictionsEnabledProperty); }
      }

      /// <summary>
      /// Gets a value indicating whether month end time submission is enabled.  Only relevant when TimeEntryRestrictionsEnabled = true.
      /// </summary>
      public static readonly PropertyInfo<Boolean> MonthEndTimeSubmissionEnabledProperty = RegisterProperty<Boolean>(p => p.MonthEndTimeSubmissionEnabled);

      /// <summary>
      /// Gets a value indicating whether month end time submission is enabled.  Only relevant when TimeEntryRestrictionsEnabled = true.
      /// </summary>
      public Boolean MonthEndTimeSubmissionEnabled
      {
         // Read this only together with TimeEntryRestrictionsEnabled, as the summary above says.
         get { return ReadProperty(MonthEndTimeSubmissionEnabledProperty); }
      }

      /// <summary>
      /// Gets default currency code for profile summary charts
      /// </summary>
      public static readonly PropertyInfo<String> DefaultCurrencyCodeForProfileSummaryProperty = RegisterProperty<String>(p => p.DefaultCurrencyCodeForProfileSummary);

      /// <summary>
      /// Gets default currency code for profile summary charts
      /// </summary>
      public String DefaultCurrencyCodeForProfileSummary
      {
         get { return ReadProperty(DefaultCurrencyCodeForProfileSummaryProperty); }
      }

      /// <summary>
      /// Gets default currency display mode for profile summary charts
      /// </summary>
      public static readonly PropertyInfo<Int16> DefaultCurrencyDisplayModeForProfileSummaryProperty = RegisterProperty<Int16>(p => p.DefaultCurrencyDisplayModeForProfileSummary);

      /// <summary>
      /// Gets default currency display mode for profile summary charts
      /// </summary>
      public Int16 DefaultCurrencyDisplayModeForProfileSummary
      {
         get { return ReadProperty(DefaultCurrencyDisplayModeForProfileSummaryProperty); }
      }

      #endregion


      /// <summary>
      /// Loads a fresh ServerSettingsInfo from the repository on every call; this method keeps no
      /// cached copy. Pass a repository to feed in test data. Leave it null, or omit it, to read
      /// the real settings.
      /// </summary>
      public static ServerSettingsInfo GetServerSettingsInfo(IServerSettingsInfoRepository repository = null)
      {
         // Goes through the CSLA data portal, so the fetch may run on the application server
         // rather than in the caller's process. The criteria object, and the repository it
         // carries, has to survive that hop. A null repository is not passed along as null: the
         // criteria constructor turns it into a ServerSettingsInfoRepository first.
         return DataPortal.Fetch<ServerSettingsInfo>(new ServerSettingsInfoCriteria(repository));
      }

      #region DataAccess
      /// <summary>
      /// get an instance of ServerSettingsInfo using DTO
      /// </summary>
      /// <param name="criteria"></param>
      protected void DataPortal_Fetch(ServerSettingsInfoCriteria criteria)
      {
         // Only the first result of Get() is used. This object holds a single settings record, not
         // a list.
         ServerSettingsInfoDTO entity = criteria.Repository.Get();

         // if record not found 
         if (entity == null)
            return;

         // Every registered property is set here and nowhere else, since the public properties
         // have only getters. A property added to the class must also get a line in this method,
         // or it stays at its default value.
         LoadProperty(ServerSettingsIdProperty         , entity.ServerSettingsId);
         LoadProperty(EmailMergeURLProperty            , entity.EmailMergeURL);
         LoadProperty(EmailMergeGuestURLProperty       , entity.EmailMergeGuestURL);
         LoadProperty(EnterpriseURLProperty            , entity.EnterpriseURL);
         LoadProperty(EnableSSLProperty                , entity.EnableSSL);
         LoadProperty(PlanInDaysProperty               , entity.PlanInDays);
         LoadProperty(ProjectPlanningNumberDecimalPlacesProperty, entity.ProjectPlanningNumberDecimalPlaces);
         LoadProperty(CustomerHistoryTrackingProperty       , entity.CustomerHistoryTracking);
         LoadProperty(RestrictKMAttachmentsProperty    , entity.RestrictKMAttachments);
         LoadProperty(SurveyResponseURLProperty        , entity.SurveyResponseURL);
         LoadProperty(SessionTimeoutProperty           , entity.SessionTimeout);
         LoadProperty(AlternateNameSeparatorProperty   , entity.AlternateNameSeparator);
         LoadProperty(EnableDisclaimerProperty         , entity.EnableDisclaimer);
         LoadProperty(DisclaimerContentProperty        , entity.DisclaimerContent);
         // The DTO field TimeControlCode is exposed as TimeControlSetting. Keep this pairing if
         // either name changes.
         LoadProperty(TimeControlSettingProperty       , entity.TimeControlCode);
         LoadProperty(CreatedByProperty                , entity.CreatedBy);
         LoadProperty(CreatedOnProperty                , entity.CreatedOn);
         LoadProperty(UpdatedByProperty                , entity.UpdatedBy);
         LoadProperty(UpdatedOnProperty                , entity.UpdatedOn);
         LoadProperty(HoursPerDayProperty              , entity.HoursPerDay);
         LoadProperty(ReportDesignerURLProperty        , entity.ReportDesignerURL);
         LoadProperty(HighSecurityProperty             , entity.HighSecurity);
         LoadProperty(NameFormatProperty               , entity.NameFormat);
         LoadProperty(NameFormatCJKProperty            , entity.NameFormatCJK);
         LoadProperty(SecurityTrackingProperty         , entity.SecurityTracking);
         LoadProperty(ActualDateUsedProperty           , entity.ActualDateUsed);
         LoadProperty(CurConvertDateUsedProperty       , entity.CurConvertDateUsed);
         LoadProperty(MasterReportCurProperty          , entity.MasterReportCur);
         LoadProperty(RepofAffectedTaskProperty        , entity.RepofAffectedTask);
         LoadProperty(RepofParentRequestProperty       , entity.RepofParentRequest);
         LoadProperty(DemandPastYearsProperty          , entity.DemandPastYears);
         LoadProperty(DemandFutureYearsProperty        , entity.DemandFutureYears);
         LoadProperty(NonWorkingDayProperty            , entity.NonWorkingDay);
         // The DTO fields with an RD_ prefix map onto properties without the underscore. This line
         // and the next two follow that pattern.
         LoadProperty(RDPrjSourceTypeProperty          , entity.RD_PrjSourceType);
         LoadProperty(RDOppTypeProperty                , entity.RD_OppType);
         LoadProperty(RDDefaultBillingOfficeProperty   , entity.RD_DefaultBillingOffice);
         LoadProperty(WKFStartTimeProperty             , entity.WKFStartTime);
         LoadProperty(WKFEndTimeProperty               , entity.WKFEndTime);
         LoadProperty(EnableResourceLevelingProperty   , entity.EnableResourceLeveling);
         LoadProperty(RestrictProjectRequestProperty   , entity.RestrictProjectRequest); 
         LoadProperty(EnableDialogTypeOverrideProperty , entity.EnableDialogTypeOverride);
         LoadProperty(KeepFundingSrcforArchiveProperty , entity.KeepFundingSrcforArchive);
         LoadProperty(ReportPreRenderServiceURLProperty, entity.ReportPreRenderServiceURL);
         LoadProperty(CognosEnabledProperty            , entity.CognosEnabled);
         LoadProperty(CognosURLProperty                , entity.CognosURL);
         LoadProperty(ApiUrlProperty                   , entity.ApiUrl);
         LoadProperty(AttachForExpProperty             , entity.AttachForExp);
         LoadProperty(AttachForExrProperty             , entity.AttachForExr);
         
         LoadProperty(BGT_ExchangeRateDateTypeProperty         , entity.BGT_ExchangeRateDateType);
         // The DTO value is cast to SmartDate before it is stored, because the property is
         // registered as SmartDate. The property type and the loaded value have to match.
         LoadProperty(BGT_ExchangeRateDateProperty             , (SmartDate)entity.BGT_ExchangeRateDate);
         LoadProperty(BGT_ActualsExchangeRateDateTypeProperty  , entity.BGT_ActExchangeRateDateType);
         // Same SmartDate cast as the planning exchange-rate date above. The source field here is
         // named BGT_ActExchangeRateDate, while the property is BGT_ActualsExchangeRateDate.
         LoadProperty(BGT_ActualsExchangeRateDateProperty      , (SmartDate)entity.BGT_ActExchangeRateDate);
         LoadProperty(BGT_ReplacePastOptionProperty            , entity.BGT_ReplacePastOption);

         LoadProperty(AccessTokenTTLProperty                   , entity.AccessTokenTTL);
         // The relative Uri is built from the stored path as it is. A null path makes the Uri
         // constructor throw, and so do the Swagger UI and Swagger lines below. Whatever is thrown
         // ends the fetch, and no settings object is returned. Because these are relative Uris, a
         // caller has to join them to a base address before sending a request.
         LoadProperty(LoginServiceProperty                     , new Uri(entity.LoginServicesPath, UriKind.Relative));
         LoadProperty(SwaggerUiProperty                        , new Uri(entity.SwaggerUIPath, UriKind.Relative));
         LoadProperty(SwaggerProperty                          , new Uri(entity.SwaggerPath, UriKind.Relative));
         // The DTO field VersionNumber is exposed as Version.
         LoadProperty(VersionProperty                          , entity.VersionNumber);
         LoadProperty(FeedbackAddressProperty                  , entity.FeedbackAddress);

         LoadProperty(TimeEntryRestrictionsEnabledProperty     , entity.TimeEntryRestrictionsEnabled);
         LoadProperty(MonthEndTimeSubmissionEnabledProperty    , entity.MonthEndTimeSubmissionEnabled);

         LoadProperty(DefaultCurrencyCodeForProfileSummaryProperty   , entity.DefaultCurrencyCodeForProfileSummary);
         LoadProperty(DefaultCurrencyDisplayModeForProfileSummaryProperty, entity.DefaultCurrencyDisplayModeForProfileSummary);
      }
      #endregion
   }
}

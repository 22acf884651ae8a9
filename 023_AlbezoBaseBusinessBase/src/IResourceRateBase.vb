' Declares one rate record for a resource: effective date, currency, hourly, daily and overtime
' billing and cost, three generic rates, comments and an active flag. With no base interface, it
' declares its own metadata-check, entity and updater members.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IResourceRateBase
    Property Resource() As Identity
    Property ResourceRateId() As String
    Property EffectiveDate() As Date
    Property Comments() As String
    ''' <summary>
    ''' Comments and CommentsHistory are separate String properties.
    ''' </summary>
    Property CommentsHistory() As String
    Property Active() As Boolean
    Property Currency() As String
    Property HourlyBilling() As Decimal
    Property HourlyCost() As Decimal
    Property DailyBilling() As Decimal
    Property DailyCost() As Decimal
    Property OverTimeBilling() As Decimal
    Property OverTimeCost() As Decimal
    ''' <summary>
    ''' Rate1 to Rate3 are plain Decimals.
    ''' </summary>
    Property Rate1() As Decimal
    Property Rate2() As Decimal
    Property Rate3() As Decimal

    Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck
    ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity
    Property UpdatedBy() As Signature

End Interface

' Declares a resource's payroll settings. It does not inherit IBusinessPropertyBase, so it
' declares its own metadata-check, entity, version, updater, GetById and Update members.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IResourcePayrollBase

    Property ResourceId() As String
    ''' <summary>
    ''' HoursPerDay is Nullable and can hold no value, while the annual hour totals are plain
    ''' Doubles.
    ''' </summary>
    Property HoursPerDay() As System.Nullable(Of Double)
    Property AnnualTargetHours() As Double
    Property AnnualVacationHours() As Double
    Property PayrollGroup() As String
    Property FirstPayroll() As Date
    Property PayrollCycle() As Identity
    ''' <summary>
    ''' Int16, so lag days are limited to -32768 through 32767.
    ''' </summary>
    Property PayrollLagDays() As Int16
    Property CertificationCycle() As Identity
    Property CertificationHours() As Double
    Property EarliestTimeEntry() As Date
    Property LieuCarryOver() As Double
    Property VacationCarryOver() As Double
    Property NonWorkingDay() As String
    Property ConversionToDay() As Double

    Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck
    ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity
    ''' <summary>
    ''' GetById takes an optional id and returns an Integer, not the loaded settings.
    ''' </summary>
    Function GetById(Optional ByVal sId As String = "") As Integer
    ReadOnly Property mVersion() As String
    Property UpdatedBy() As Signature
    Function Update() As Integer

End Interface

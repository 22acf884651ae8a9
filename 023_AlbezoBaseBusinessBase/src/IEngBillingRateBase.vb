''' <summary>
''' Audit members of an engagement billing rate, declared here on their own (not inherited), so a
''' class can map them separately from IEngBillingRate.
''' </summary>
Public Interface IEngBillingRateBase
    Property CreatedBy() As Signature
    Property Deleted() As Boolean
    ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity
    ReadOnly Property mVersion() As String
    Property UpdatedBy() As Signature

End Interface

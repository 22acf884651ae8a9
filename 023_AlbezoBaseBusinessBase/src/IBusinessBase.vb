''' <summary>
''' Audit and identity members shared by the API objects: who created and last updated the record,
''' its entity type and the object version.
''' </summary>
Public Interface IBusinessBase
    Property CreatedBy() As Signature
    ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity
    ReadOnly Property mVersion() As String
    Property UpdatedBy() As Signature

End Interface

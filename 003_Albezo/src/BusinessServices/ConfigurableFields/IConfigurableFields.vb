Imports Albezo.CommonServices.DataTypes
Namespace BusinessServices.ConfigurableFields
    ''' <summary>
    ''' This interface is to be used to retrieve configurable fields of Entity
    ''' </summary>
    Public Interface IConfigurableFields

        ''' <summary>
        ''' Unlike the string ids below, the entity is held as a Byte, so only values 0 to 255 fit.
        ''' </summary>
        Property Entity() As Byte

        ''' <summary>
        ''' Entity PrimaryKey Id
        ''' </summary>
        Property EntityId() As String

        ''' <summary>
        ''' Additional Id is optional this can be used to identify Detailed information of specific Entity Record 
        ''' </summary>
        Property AdditionalId() As String

        ''' <summary>
        ''' ResourceId specifies specific resource record that is used to identify the configuration for the associate resource.
        ''' </summary>
        Property ResourceId() As String
        ''' <summary>
        ''' Desired fields to be configured
        ''' </summary>
        Property Fields() As CPFields

    End Interface
End Namespace

Imports System.Xml.Serialization
Imports System.Data.SqlTypes

Namespace DataTypes
    ''' <summary>
    ''' Both the work location and its group are Identity values rather than plain strings.
    ''' </summary>
    Public Interface IWorkLocation

#Region " Properties "

#Region "WorkLocation"

        ''' <summary>
        ''' Gets or sets the value of WorkLocation.
        ''' </summary>
        Property WorkLocation() As Identity

#End Region

#Region "WorkLocationGroup"

        ''' <summary>
        ''' Gets or sets the value of WorkLocationGroup.
        ''' </summary>
        Property WorkLocationGroup() As Identity

#End Region

#End Region
    End Interface
End Namespace

Imports System.Xml.Serialization
Imports System.Data.SqlTypes

Namespace DataTypes
    ''' <summary>
    ''' Both the work code and its category are Identity values rather than plain strings.
    ''' </summary>
    Public Interface IWorkCode


#Region " Properties "

#Region "WorkCode"

        ''' <summary>
        ''' Gets or sets the value of WorkCode.
        ''' </summary>
        Property WorkCode() As Identity

#End Region

#Region "WorkCodeCategory"

        ''' <summary>
        ''' Gets or sets the value of WorkCodeCategory.
        ''' </summary>
        Property WorkCodeCategory() As Identity

#End Region


#End Region

    End Interface
End Namespace

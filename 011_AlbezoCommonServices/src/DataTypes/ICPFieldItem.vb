Imports System
Imports System.Xml.Serialization
Imports System.Data.SqlTypes

Namespace DataTypes

	''' <summary>
	''' Represents a Custom Field interface
	''' </summary>
	''' <remarks> 
	''' </remarks>
	Public Interface ICPFieldItem
#Region " Properties "

#Region "Index"

		''' <summary>
		''' Gets or sets the value of Index.
		''' </summary>
		Property Index() As Integer

#End Region

#Region "FieldId"

		''' <summary>
		''' Gets or sets the value of FieldId.
		''' </summary>
		Property FieldId() As String

#End Region

#Region "FieldName"

		''' <summary>
		''' Gets or sets the value of FieldName.
		''' </summary>
		Property FieldName() As String

#End Region

#Region "FieldFormat"

		''' <summary>
		''' Gets or sets the value of FieldFormat.
		''' </summary>
		Property FieldFormat() As Albezo.CommonServices.Enumerations.CPFieldType

#End Region

#Region "Item"

		''' <summary>
		''' Gets or sets the value of Item.
		''' </summary>
		Property Item() As Object

#End Region

#End Region
	End Interface

End Namespace

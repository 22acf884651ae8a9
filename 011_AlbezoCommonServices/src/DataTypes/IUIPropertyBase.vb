Imports System
Imports System.Xml.Serialization
Imports System.Data.SqlTypes
Imports Albezo.CommonServices.Enumerations

Namespace DataTypes
	''' <summary>
	''' Base interface for all Albezo's UI object's UI Specs
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Interface IUIPropertyBase
#Region " Properties "

#Region "ItemName"

		''' <summary>
		''' Gets or sets the value of ItemName.
		''' </summary>
		Property ItemName() As String

#End Region

#Region "Caption"

		''' <summary>
		''' Gets or sets the value of Caption.
		''' </summary>
		Property Caption() As String

#End Region

#Region "FieldFormat"

		''' <summary>
		''' Gets or sets the value of FieldFormat.
		''' </summary>
		Property FieldFormat() As Albezo.CommonServices.Enumerations.CPFieldType

#End Region

#Region "Mandatory"

		''' <summary>
		''' Gets or sets the value of Mandatory.
		''' </summary>
		Property Mandatory() As Boolean

#End Region

#Region "NotEditable"

		''' <summary>
		''' Gets or sets the value of NotEditable.
		''' </summary>
		Property NotEditable() As Boolean

#End Region

#Region "LockedAfterEntry"

		''' <summary>
		''' Gets or sets the value of LockedAfterEntry.
		''' </summary>
		Property LockedAfterEntry() As Boolean

#End Region

#Region "DBValued"

		''' <summary>
		''' Gets or sets the value of DBValued.
		''' </summary>
		Property DBValued() As Boolean

#End Region

#Region "Hidden"

		''' <summary>
		''' Gets or sets the value of Hidden.
		''' </summary>
		Property Hidden() As Boolean

#End Region

#Region "UnUsed"

		''' <summary>
		''' Gets or sets the value of UnUsed.
		''' </summary>
		Property UnUsed() As Boolean

#End Region

#Region "Changed"

		''' <summary>
		''' Gets or sets the value of Changed.
		''' </summary>
		Property Changed() As Boolean

#End Region

#End Region
	End Interface
End Namespace

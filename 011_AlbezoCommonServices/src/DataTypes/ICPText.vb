Imports System

Namespace DataTypes
	''' <summary>
	''' Base interface for all Albezo's text-based field objects.
	''' </summary>
	''' <remarks>It represents a base class for CPDecimal, CPInteger and CPText
	''' </remarks>
	Public Interface ICPText
		Inherits Albezo.CommonServices.DataTypes.IUIPropertyBase

#Region " Properties "

#Region "DuplicateCheck"

		''' <summary>
		''' Gets or sets the value of DuplicateCheck.
		''' </summary>
		Property DuplicateCheck() As Albezo.CommonServices.Enumerations.CPDuplicateType

#End Region

#Region "Maximum"

		''' <summary>
		''' Gets or sets the value of Maximum.
		''' </summary>
		Property Maximum() As Decimal

#End Region

#Region "Minimum"

		''' <summary>
		''' Gets or sets the value of Minimum.
		''' </summary>
		Property Minimum() As Decimal

#End Region

#Region "Value"

		''' <summary>
		''' Gets or sets the value of Value.
		''' </summary>
		Property Value() As Object

#End Region

#End Region
	End Interface
End Namespace

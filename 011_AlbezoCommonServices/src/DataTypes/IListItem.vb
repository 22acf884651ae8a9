Imports System

Namespace DataTypes

	''' <summary>
	''' Represents a combo box item.
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Interface IListItem
#Region " Properties "

#Region "Selected"

		''' <summary>
		''' Gets or sets the value of Selected.
		''' </summary>
		Property Selected() As Boolean

#End Region

#Region "Text"

		''' <summary>
		''' Gets or sets the value of Text.
		''' </summary>
		Property Text() As String

#End Region

#Region "Value"

		''' <summary>
		''' Gets or sets the value of Value.
		''' </summary>
		Property Value() As String

#End Region

#End Region
	End Interface
End Namespace

Namespace Enumerations
	''' <summary>
	''' Represents the field data types
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Enum CPFieldType As Byte

		''' <summary>
		''' Unknown field data type
		''' </summary>
		UnKnown

		''' <summary>
		''' Represents the Code field type
		''' </summary>
		Code

		''' <summary>
		''' Represents the text-based fields like Number, Shorttext and text
		''' </summary>
		Text

		''' <summary>
		''' Represents the Numeric field type
		''' </summary>
		Numeric

		''' <summary>
		''' Represents the Datetime field type
		''' </summary>
		DateTime

		''' <summary>
		''' LongText takes the implicit value 5; UnKnown is 0, the value an unset field holds.
		''' </summary>
		LongText

		' A currency field, checked as text with its length limits.
		ffCurrency = 6

		' ADO parameter types (adDate, adVarChar, adNumeric, adBoolean): the API objects hand these to
		' the legacy parameter arrays, which read that element as the ADO data type.
		cpdate = 7
		cpstring = 200
		cpnumber = 131
		cpboolean = 11

		' A user-defined field (no caller shows its number).
		cpfUserDefined = 8
	End Enum
End Namespace

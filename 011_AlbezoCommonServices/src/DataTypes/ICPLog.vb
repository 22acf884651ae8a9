Namespace DataTypes

	''' <summary>
	''' Level is a Byte, the same width as CPLogLevelType, so those level values fit it.
	''' </summary>
	Public Interface ICPLog
#Region " Properties "

#Region "Level"

		''' <summary>
		''' Gets or sets the value of Level.
		''' </summary>
		Property Level() As Byte

#End Region

#Region "Message"

		''' <summary>
		''' Gets or sets the value of Message.
		''' </summary>
		Property Message() As String

#End Region

#Region "LogTime"

		''' <summary>
		''' Gets or sets the value of LogTime.
		''' </summary>
		Property LogTime() As DateTime

#End Region

#End Region
	End Interface
End Namespace

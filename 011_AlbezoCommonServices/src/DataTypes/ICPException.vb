Namespace DataTypes
	''' <summary>
	''' Base interface for exceptions that carry an error number and logs
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Interface ICPException

		''' <summary>
		''' Gets or sets the Number property.
		''' </summary>
		Property Number() As Integer

		''' <summary>
		''' Gets the CPLogs.
		''' </summary>
		ReadOnly Property Logs() As CPLogs

		''' <summary>
		''' Gets or sets log level.
		''' </summary>
		''' <remarks>
		''' <example>
		''' If xxException.LogLevel = Albezo.CommonServices.Enumerations.CPLogLevelType.ErrorMessage Then
		'''		xxException.AddLog(ex)
		''' End If
		''' </example>
		''' </remarks>
		Property LogLevel() As Byte

		''' <summary>
		''' Sets/Gets log file's path
		''' </summary>
		Property LogPath() As String

	End Interface
End Namespace

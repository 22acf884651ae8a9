Namespace Enumerations
	''' <summary>
	''' An example of how to log the errors for different levels - of importance
	''' </summary>
	Public Enum CPLogLevelType As Byte
		''' <summary>
		''' Represent to no any log must be logged, release operation
		''' </summary>
		NoLog = 0

		''' <summary>
		''' Represent to Log only error messages, just logs important error messages
		''' </summary>
		ErrorMessage = 1

		''' <summary>
		''' Represent Warning message
		''' </summary>
		Warning = 2

		''' <summary>
		''' Represent Error Source
		''' </summary>
		Source = 3

		''' <summary>
		''' Represent Input Parameters
		''' </summary>
		InputParameters = 4

		''' <summary>
		''' Represent Returns
		''' </summary>
		Returns = 5

		''' <summary>
		''' Represent Checkpoint
		''' </summary>
		Checkpoint = 8
	End Enum
End Namespace

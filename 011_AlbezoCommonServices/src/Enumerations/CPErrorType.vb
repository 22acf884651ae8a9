Namespace Enumerations
	''' <summary>
	''' Encapsulates Albezo errors (range from 1 to -1999)
	''' </summary>
	Public Enum CPErrorType As Integer
		''' <summary>
		''' Standard status to represent the error-free execution of operations
		''' </summary>
		NoError = 0

		''' <summary>
		''' General error not covered in any error category below
		''' </summary>
		UnDefined = -1

		''' <summary>
		''' This number is used for the errors pertaining to system
		''' </summary>
		SystemError = -2

		''' <summary>
		''' This number is used for the errors encountered due to invalid session
		''' </summary>
		InvalidSession = -6

		''' <summary>
		''' This number is used for the errors related to wrong/invalid/null parameter
		''' </summary>
		ParameterError = -7

		''' <summary>
		''' Used for exceptions due to connectivity problems.
		''' </summary>
		ConnectionError = -8

		''' <summary>
		''' This number is used for the errors pertaining to no record found
		''' </summary>
		RecordNotFound = -10

		''' <summary>
		''' More than 1 record returned.
		''' </summary>
		MoreThanOneRecord = -11

		''' <summary>
		''' The ID supplied is invalid.
		''' </summary>
		InvalidId = -13

		''' <summary>
		''' Caused by invalid/incomplete data in an added/modified record, which should be rejected by CS's metadata rules.
		''' </summary>
		ValidationError = -14

		' The result of a check that found nothing wrong: the API metadata checks compare it with 0.
		cpSuccess = 0

		' Further errors the API objects set; no caller shows their numbers.
		RequiredArgument = -3901
		InvalidParameter = -3902
		InvalidValue = -3903
		GeneralError = -3904
		InvalidBillingOffice = -3905
		cpGeneralError = -3906
		cpInputInadequate = -3907
		cpNoInit = -3908
		cpNoData = -3909
		cpDupRecord = -3910
		cpMandatory = -3911
		cpFieldTooShort = -3912
		cpFieldTooLong = -3913
		cpFieldNotEditable = -3914
		cpFieldHidden = -3915
		cpFieldLocked = -3916
		OppServiceFiscalPeriodNoStartDate = -3917
		OppServiceFiscalPeriodInvalidStartDate = -3918
		OppServiceFiscalPeriodInvalidEffort = -3919
		OppServiceFiscalPeriodInvalidCostRate = -3920
		OppServiceFiscalPeriodInvalidBillingRate = -3921
		' Set by the engagement product and fixed-fee item web services.
		cpInvalidParam = -3922
		cpFailure = -3923


	End Enum
End Namespace

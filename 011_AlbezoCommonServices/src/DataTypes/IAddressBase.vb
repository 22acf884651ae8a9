Namespace DataTypes


    ''' <summary>
    ''' StateProvince and Country are Identity values, while AddressLine, City and PostalCode are
    ''' plain strings, so implementers store references for region and country.
    ''' </summary>
    Public Interface IAddressBase

#Region " Properties "

#Region "AddressLine"

		''' <summary>
		''' Gets or sets the value of AddressLine.
		''' </summary>
		Property AddressLine() As String

#End Region

#Region "City"

		''' <summary>
		''' Gets or sets the value of City.
		''' </summary>
		Property City() As String

#End Region

#Region "StateProvince"

		''' <summary>
		''' Gets or sets the value of StateProvince.
		''' </summary>
		Property StateProvince() As Identity

#End Region

#Region "Country"

		''' <summary>
		''' Gets or sets the value of Country.
		''' </summary>
		Property Country() As Identity

#End Region

#Region "PostalCode"

		''' <summary>
		''' Gets or sets the value of PostalCode.
		''' </summary>
		Property PostalCode() As String

#End Region

#End Region
	End Interface

End Namespace

Imports System.Data.SqlClient
Imports Albezo.Base.BusinessServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessExtensions
Imports Albezo.Base.Controls
Imports Albezo.CysaLia.APICollection
Imports Albezo.Base.UIBase


Partial Public Class ApiEngagement
    Inherits APIEntityBase

    ''' <summary>
    ''' Engagement: Get the formatted billing address of a customer contact.
    ''' </summary>
    ''' <param name="sCustomerId">The customer ID.</param>
    ''' <param name="sContactID">The contact ID.</param>
    ''' <param name="iAddress">The address number, from 1 to 6.</param>
    ''' <returns>Returns the formatted address if successful; otherwise returns empty string. Use the CriticalError property to view error message.</returns>
    Public Function PrintBillingAddress(ByVal sCustomerId As String, ByVal sContactID As String, ByVal iAddress As Integer) As String
        Dim sAddress As String
        ' Errors and logs for this call go into a clone first and are merged into the shared
        ' object in the Finally block.
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        Dim addressParts() As String
        Dim oFormat As New Albezo.Controls.FormatAddress()
        sAddress = String.Empty
        Try
            oEx.SetLogs(CPLogLevelType.Debug, sCustomerId, "sCustomerId:")
            oEx.SetLogs(CPLogLevelType.Debug, sContactID, "sContactID:")
            oEx.SetLogs(CPLogLevelType.Debug, CStr(iAddress), "iAddress:")
            If Not COMUtility.IsValidId(sCustomerId, False) Then
                oEx.SetError(-7, "[sCustomerId]", True, "")
            End If
            If Not COMUtility.IsValidId(sContactID, False) Then
                oEx.SetError(-7, "[sContactID]", True, "")
            End If
            If iAddress < 1 OrElse iAddress > 6 Then
                oEx.SetError(-7, "[iAddress]", True, "")
            End If
            InitializeGlobalContext()
            validateConnection()
            ' The API takes address numbers 1 to 6, but GetAddress is zero-based, so 1 maps to
            ' index 0 and 6 to index 5. The returned address is a single string with its
            ' fields separated by "|".
            addressParts = Albezo.BusinessServices.Engagement.CheckCommand.GetAddress(New Guid(sCustomerId), New Guid(sContactID), iAddress - 1, False).Address.Split(New Char() {"|"c})
            If addressParts.Length > 1 Then
                ' In the split address, fields 0 to 6 hold the address lines, city, province,
                ' country and postal code, 7 holds the company, 8 the prefix and 12 the name.
                oFormat.CompanyName = addressParts(7).ToString()
                oFormat.Prefix = addressParts(8).ToString()
                oFormat.Name = addressParts(12).ToString()
                oFormat.AddressLine1 = addressParts(0).ToString()
                oFormat.AddressLine2 = addressParts(1).ToString()
                oFormat.AddressLine3 = addressParts(2).ToString()
                oFormat.AddressCity = addressParts(3).ToString()
                oFormat.AddressProvince = addressParts(4).ToString()
                oFormat.AddressCountry = addressParts(5).ToString()
                oFormat.AddressPostalCode = addressParts(6).ToString()
                ' The country field (index 5) fills both the country and the format selector,
                ' so the country decides the address layout.
                oFormat.FormatAddressTo = addressParts(5).ToString()
                sAddress = oFormat.GetFormatedEngAddress()
            Else
                oEx.SetError(-9, "No billing Address found.", True, "")
            End If
        Catch ex As Exception
            ' Any exception, including bad Guid text in the IDs, makes the call return an
            ' empty string.
            sAddress = String.Empty
            oEx.CopyError(ex, True)
        Finally
            ' This runs on success and failure alike, so CriticalError always reflects this
            ' call.
            mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
        End Try
        Return sAddress
    End Function

    ''' <summary>
    ''' Engagement: Save the User defined fields of the Engagement.
    ''' </summary>
    ''' <param name="sUDF">The UDFs to be saved, in XML format.</param>
    ''' <returns>Returns the result code of the save; -1 if the method fails. Use the CriticalError property to view error message.</returns>
    Public Function SaveUDF(Optional ByVal sUDF As String = "") As Integer
        Dim iResult As Integer
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        ' If validateConnection or interSaveUDF throws, the method returns -1.
        iResult = -1
        Try
            oEx.SetLogs(CPLogLevelType.Debug, sUDF, "[sUDF]:")
            validateConnection()
            iResult = interSaveUDF(sUDF, False)
        Catch ex As Exception
            oEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Engagement: Get the Engagement ID by the text value of a User defined field.
    ''' </summary>
    ''' <param name="sUDFField">The UDF field name.</param>
    ''' <param name="sUDFValue">The UDF value.</param>
    ''' <returns>Returns the Engagement ID if successful; otherwise returns empty string. Use the CriticalError property to view error message.</returns>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim oFrame As New StackFrame()
        Dim oEx As ApiException = mCPEx.Clone()
        Dim oLookup As New ApiLookup()
        Dim sId As String = String.Empty
        Try
            oEx.SetSource(oFrame)
            oFrame = Nothing
            oEx.SetLogs(CPLogLevelType.Debug, sUDFField, "sUDFField: ")
            oEx.SetLogs(CPLogLevelType.Debug, sUDFValue, "sUDFValue: ")
            ' Len returns 0 for Nothing, so a null field name or value counts as empty. Or
            ' evaluates both sides.
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                oEx.SetError(-7, "", True, "")
            End If
            oLookup.CPConnection = mCPCon
            sId = oLookup.GetIdByUDFText(CPEntity.Engagement, sUDFField, sUDFValue)
            ' The lookup reports failures on its own exception object without throwing, so its
            ' ID is discarded here.
            If oLookup.CPException.HasError() Then
                oEx.CopyError(oLookup.CPException, False)
                sId = ""
            End If
        Catch ex As Exception
            sId = ""
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
            oLookup = Nothing
        End Try
        Return sId
    End Function

End Class

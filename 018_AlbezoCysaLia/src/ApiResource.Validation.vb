' Validation, lookup and helper routines for the resource API entity. Most methods share one error
' pattern: they clone the object's mCPEx, record the source, errors and warnings on the clone, and
' in Finally copy them back into mCPEx and write the logs. Callers therefore read the outcome from
' mCPEx as well as from the return value. Database helpers query the ManagerChanges,
' ResourceApproval and Role tables through a new DBAccess, release it in Finally, and set _Action
' to Load. ValidateMe runs the field checks, then ValidateMetadata, each payroll rate's own
' ValidateMe and UDF validation, and stops at the first failure.
Option Strict Off
Option Explicit On

Imports Albezo.CommonServices.DataAccess
Imports System.Collections
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices

Partial Public Class ApiResource : Inherits APIEntityBase : Implements Albezo.Base.BusinessBase.IResourceBase

    ''' <summary>
    ''' Returns the newest updated ManagerChanges row for iType 1 or 2, or every ResourceApproval
    ''' row for iType 3. Types 1 and 2 differ only in the date's column alias (TitleEffectiveDate or
    ''' PrimaryFuncEffectiveDate) and in which column the GUID-literal filter applies to. An empty
    ''' DataSet comes back when there is no connection or when the query throws.
    ''' </summary>
    Private Function GetCurrentEffectiveDates(ByVal sResourceId As String, ByVal iType As Integer) As DataSet
        Dim oDS As New DataSet
        Dim oEx As ApiException = mCPEx.Clone
        Dim sSql As String = String.Empty
        Dim oDB As DBAccess = Nothing
        Dim alDBParameters As New ArrayList
        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            _Action = CPObjectAction.Load

            ' Any other iType leaves sSql empty, so the query that is executed has no text.
            Select Case iType
                Case 1
                    ' NULL JobTitle rows are kept explicitly, because a NULL would fail the <>
                    ' comparison on its own.
                    sSql = "SELECT TOP 1 EffectiveDate TitleEffectiveDate, JobTitle, PrimaryFunctionId, ReportToId, TimeApproverId, ExpenseApproverId FROM ManagerChanges WITH (NOLOCK)   " & _
                           "Where ResourceId = ? AND Updated = 1 AND (JobTitle <> '{11111111-1111-1111-1111-111111111111}' OR JobTitle IS NULL) ORDER BY EffectiveDate DESC "
                Case 2
                    sSql = "SELECT TOP 1 EffectiveDate PrimaryFuncEffectiveDate, JobTitle, PrimaryFunctionId, ReportToId, TimeApproverId, ExpenseApproverId FROM ManagerChanges WITH (NOLOCK)   " & _
                           "Where ResourceId = ? AND Updated = 1 AND (PrimaryFunctionId <> '{11111111-1111-1111-1111-111111111111}' OR PrimaryFunctionId IS NULL) ORDER BY EffectiveDate DESC"
                Case 3
                    sSql = "SELECT * FROM ResourceApproval WITH (NOLOCK)  " & _
                           "Where ResourceId = ?"
            End Select

            If mCPCon.Connected Then
                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                ' New Guid raises on a malformed sResourceId; the Catch records the error and the
                ' empty DataSet is returned.
                alDBParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                oDS = oDB.ExecuteDataSet(sSql, alDBParameters, CommandType.Text, MissingSchemaAction.Add, 0)
            Else
                oEx.SetError(-25, "No connection to the database", True, "")
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
            If oDB IsNot Nothing Then oDB.ReleaseObjects()
        End Try
        Return oDS
    End Function

    ''' <summary>
    ''' Looks up the HistoryId of the ManagerChanges row for the resource on the given effective
    ''' date, filtered by type: 1 uses JobTitle, 2 uses PrimaryFunctionId and 3 uses ReportToId. The
    ''' result is the id as a string, or an empty string when there is no connection or an exception
    ''' occurs.
    ''' </summary>
    Private Function GetHistoryIdByEffectiveDate(ByVal sResourceId As String, ByVal iType As Integer, ByVal dEffDate As Date) As String
        Dim sSql As String = String.Empty
        Dim oEx As ApiException = mCPEx.Clone
        Dim oDB As DBAccess = Nothing
        Dim alDBParameters As New ArrayList
        Dim sReturn As String = String.Empty
        Dim sWhereCondition As String = String.Empty
        Dim ds As New DataSet
        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            _Action = CPObjectAction.Load
            Select Case iType
                Case 1
                    ' The condition is spliced into the SQL inside parentheses. Without them, its
                    ' OR would escape the ResourceId and date filters.
                    sWhereCondition = "JobTitle IS NULL OR JobTitle <> '{11111111-1111-1111-1111-111111111111}'"
                Case 2
                    sWhereCondition = "PrimaryFunctionId IS NULL OR PrimaryFunctionId <> '{11111111-1111-1111-1111-111111111111}'"
                Case 3
                    sWhereCondition = "ReportToId <> '{11111111-1111-1111-1111-111111111111}' OR ReportToId IS NULL"
            End Select

            If mCPCon.Connected Then
                'verify if the effective date is older than 1753-jan 1. If that is true use the min date for comparision.
                sSql = "Select HistoryId  From ManagerChanges WITH (NOLOCK) " & _
                       " Where ResourceId=? And dbo.F_DropTime(EffectiveDate) =? And (" & sWhereCondition & ")"
                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                alDBParameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId, False), ParameterDirection.Input))
                ' SQL Server datetime cannot hold dates before 1753-01-01, so earlier values are
                ' clamped to that date. For example, Date.MinValue is sent as 1/1/1753.
                alDBParameters.Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, IIf(dEffDate < #1/1/1753#, #1/1/1753#, dEffDate), ParameterDirection.Input))
                ' Takes the first column of the first row. If several rows match, only one
                ' HistoryId is returned.
                Dim obj As Object = oDB.ExecuteScalar(sSql, alDBParameters, CommandType.Text, 0)
                Dim gHistoryId As Guid = CType(obj, Guid)
                sReturn = COMUtility.Guid2String(gHistoryId)
            Else
                oEx.SetError(-25, "No connection to the database", True, "")
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose() : ds.Dispose()
            If oDB IsNot Nothing Then oDB.ReleaseObjects()
        End Try
        Return sReturn
    End Function

#Region "Payroll"
    ''' <summary>
    ''' Fills mRates with one ApiResourceRate per row of the first table, reading the columns by
    ''' position (0 is the resource id, 1 to 9 are the amounts, 10 and 11 are the update date and
    ''' user, 12 is the rate id, and so on). Returns 0 when every row was copied.
    ''' </summary>
    Private Function LoadRatesFromDataSet(ByRef mRates() As ApiResourceRate, ByVal mRatesDataSet As DataSet, Optional ByVal sResourceId As String = "") As Integer
        Dim iCount As Integer = 0
        Dim iErrors As Integer = 0
        ' The array is resized to the row count up front. An empty table gives a zero-length array
        ' (upper bound -1).
        ReDim mRates(mRatesDataSet.Tables(0).Rows.Count - 1)

        For Each row As DataRow In mRatesDataSet.Tables(0).Rows
            Dim mRate As New ApiResourceRate
            mRate.CPConnection = Me.mCPCon
            mRate.Resource = New Identity(COMUtility.Guid2String(CType(row(0), Guid)))
            mRate.HourlyBilling = row(1)
            mRate.HourlyCost = row(2)
            mRate.DailyBilling = row(3)
            mRate.OverTimeBilling = row(4)
            mRate.DailyCost = row(5)
            mRate.OverTimeCost = row(6)
            mRate.Rate1 = row(7)
            mRate.Rate2 = row(8)
            mRate.Rate3 = row(9)
            mRate.UpdatedBy = New Signature(COMUtility.ValidatedId(COMUtility.Guid2String(CType(row(11), Guid)), True, False), CDate(row(10)))
            mRate.ResourceRateId = COMUtility.Guid2String(CType(row(12), Guid))
            mRate.Currency = row(13)
            ' A row without a valid date in column 14 gets today's date as its effective date.
            mRate.EffectiveDate = CDate(IIf(IsDate(row(14)), row(14), Now.Date))
            mRate.Active = CBool(row(15))
            mRate.CommentsHistory = row(16)
            mRate.BypassMetadataCheck = CPMetadataCheck.Default
            mRates(iCount) = mRate
            iCount += 1
            mRate = Nothing
        Next
        If iCount <> mRatesDataSet.Tables(0).Rows.Count Then iErrors = iCount
        Return iErrors
    End Function

    ''' <summary>
    ''' Delegates to the payroll object's Update and passes on its result code unchanged.
    ''' </summary>
    Private Function SavePayroll() As Integer
        Return _Payroll.Update
    End Function
#End Region

    ''' <summary>
    ''' Saves UDF XML for this resource through ApiLookup. sXMl takes precedence over the object's
    ''' sxmlUDF. Returns 0 on success, the ApiLookup error code on failure, -15 when there is no XML
    ''' anywhere, and -9 if an exception occurred first.
    ''' </summary>
    Public Function SaveUDF(Optional ByVal sXMl As String = "", Optional ByVal bypassMetadata As CPMetadataCheck = Nothing) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        Dim iReturn As Integer = -9
        Dim sResourceId As String = String.Empty
        Dim oDoc As New XmlDocument
        Dim mbypassMetadata As New CPMetadataCheck
        Dim oLk As New ApiLookup
        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            oLk.CPConnection = Me.mCPCon
            ' Picks the metadata-check mode. When the object's mode and the argument differ, a
            ' non-Default object mode wins, then a non-Default argument. For example, object
            ' Default with argument IgnoreValidation uses IgnoreValidation.
            If Not Me.BypassMetadataCheck = bypassMetadata Then
                If Not Me.BypassMetadataCheck = CPMetadataCheck.Default Then
                    mbypassMetadata = Me.BypassMetadataCheck
                ElseIf Not bypassMetadata = CPMetadataCheck.Default Then
                    mbypassMetadata = bypassMetadata
                End If
            Else
                mbypassMetadata =Me.BypassMetadataCheck
            End If
            oEx.SetLogs(CPLogLevelType.Debug, sXMl, "sXML: ")
            If sXMl.Length > 0 Then
                oDoc.LoadXml(COMUtility.CleanXMLString(sXMl))
                ' The object's own ResourceId overrides the XML's entityid whenever it is set. The
                ' entityid node is read only when ResourceId is empty.
                If Me.ResourceId.Length = 0 Then
                  sResourceId = oDoc.SelectSingleNode("//entityid").InnerText
                End If
                If Me.ResourceId.Length <> 0 Then
                  sResourceId = Me.ResourceId
                End If
                If Not COMUtility.IsValidId(sResourceId, True) Then
                    iReturn = -7
                    oEx.SetError(iReturn, "Missing or invalid values in UDF xml string for fields EntityId.", True, "")
                End If
                iReturn = oLk.SaveUDF(CPEntity.Resource, sResourceId, sXMl, Me.mCPCon.LoginUser.WorkgroupId, True, mbypassMetadata)
                If iReturn <> 0 Then
                    oEx.SetError(iReturn, "Error saving UDF data", True, "")
                End If
            Else
                ' With no XML argument, the object's stored UDF XML is saved instead. The resource
                ' id comes from ResourceId when it is valid, otherwise from that XML's entityid
                ' node.
                If Me.sxmlUDF IsNot Nothing AndAlso Me.sxmlUDF.Length > 0 Then 'if using the object's UDF data
                    If COMUtility.IsValidId(Me.ResourceId, True) Then
                        sResourceId = Me.ResourceId
                    Else
                        oDoc.LoadXml(COMUtility.CleanXMLString(Me.sxmlUDF))
                        sResourceId = oDoc.SelectSingleNode("//entityid").InnerText
                    End If
                    iReturn = oLk.SaveUDF(CPEntity.Resource, sResourceId, Me.sxmlUDF, Me.mCPCon.LoginUser.WorkgroupId, True, mbypassMetadata)
                    If iReturn <> 0 Then
                        oEx.SetError(iReturn, "Error saving UDF data", True, "")
                    End If
                Else
                    oEx.SetWarnings("No UDF xml in input parameter or in the object, no UDF data to save.")
                    iReturn = -15
                End If
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose() : oLk.Dispose()
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Returns False for a missing base currency, metadata log entries, a failing payroll rate or a
    ''' thrown exception. The ResourceType and UDF checks record errors in mCPEx instead. Exit Try
    ''' still runs Finally, so the errors are copied and logged on every path.
    ''' </summary>
    Private Function ValidateMe() As Boolean
        Dim bReturn As Boolean = True
        Dim oEx As ApiException = mCPEx.Clone
        Dim iMetadataVal As Integer = 0
        Dim sResourceId As String = String.Empty
        Dim oUdf As New ApiLookup
        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)

            oEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.All, "Begin validation process.", "Validation:")
            ' A missing base currency ends validation at once, before any other check.
            If Len(Me.BaseCurrency) = 0 And bReturn Then
                oEx.SetError(-121, CStr(False), False, "")
                bReturn = False
                Exit Try
            End If
            If Me.ResourceType.Length = 0 Then
                oEx.SetError(-1234, "", True, "")
            Else
                ' ResourceType is compared trimmed and upper-cased, so " e" is accepted as "E".
                If Trim(Me.ResourceType).ToUpper <> "E" AndAlso Trim(Me.ResourceType).ToUpper <> "N" Then
                    oEx.SetError(-1235, "", True, "")
                End If
            End If
            ' As a side effect, validation fills in "FT" for an empty EmployeeType on the object
            ' itself.
            If Me.EmployeeType.Length = 0 Then Me.EmployeeType = "FT"
            If Me.ResourceId.IndexOf("00000000-0000-0000-0000-000000000000") <> -1 Then
                sResourceId = String.Empty
            Else
                sResourceId = Me.ResourceId
            End If

            ' Any earlier ResourceType error, or the IgnoreValidation mode, skips the metadata,
            ' rate and UDF checks entirely.
            If Not oEx.HasError And Not Me.BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.IgnoreValidation Then
                'Metadata Validation
                Dim oLogs As CPLogs = Me.ValidateMetadata
                ' Each metadata log entry is copied into the error object so the caller sees the
                ' individual failures behind error -89.
                If oLogs.Count > 0 Then
                    For i As Integer = 0 To oLogs.Count - 1
                        oEx.AddLog(oLogs(i))
                    Next
                    oEx.SetError(-89, "MetaData validation failed for resource: " & Me.Name, False, "")
                    bReturn = False
                    Exit Try
                End If
                'PayRoll Rate Validation
                Dim iEnumrator As IDictionaryEnumerator = _ApiResourceRates.GetEnumerator
                While iEnumrator.MoveNext
                    Dim oRate As New ApiResourceRate
                    oRate = CType(iEnumrator.Value, ApiResourceRate)
                    oRate.CPConnection = Me.mCPCon
                    ' Each rate is validated with this object's connection. The first failing rate
                    ' stops the loop and the method, leaving the later rates unchecked.
                    If Not oRate.ValidateMe Then
                        bReturn = False
                        Exit Try
                    End If
                End While
                'UDF Validation
                oUdf.CPConnection = Me.mCPCon
                ' On Add, an empty id is passed so the UDF check has no existing record to compare
                ' against. Otherwise the current ResourceId is used.
                iMetadataVal = oUdf.ValidateUDF(CPEntity.Resource, Me.sxmlUDF, IIf(Me._Action = CPObjectAction.Add, String.Empty, Me.ResourceId), Me.mCPCon.LoginUser.WorkgroupId, Me.BypassMetadataCheck)
                If iMetadataVal <> 0 Then
                    oEx.SetError(iMetadataVal, "UDF validation error", True, "")
                End If
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose() : oUdf.Dispose()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' True when vData lies in the inclusive range from -dRange to dRange. For example, with dRange
    ''' 5, the value 5 passes and -5.01 fails. The result stays False if anything throws.
    ''' </summary>
    Private Function ValidateNumeric(ByVal vData As Decimal, ByVal dRange As Decimal) As Boolean
        Dim oEx As ApiException = mCPEx.Clone
        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            ValidateNumeric = False
            If (vData <= dRange And vData >= -dRange) Then ValidateNumeric = True
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

    End Function

#Region " Metadata "
    ''' <summary>
    ''' Runs metadata validation according to _Action. Add validates the current values alone. Amend
    ''' first loads the stored copy of this resource by id and passes its values to the validator
    ''' for comparison. Any other action returns an empty log.
    ''' </summary>
    Private Function ValidateMetadata() As CPLogs
        Dim oEx As ApiException = mCPEx.Clone
        Dim oValLog As New CPLogs
        Dim oApiRes As ApiResource
        Dim iGet As Integer = -9
        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            _oMetaData.CPConnection = Me.mCPCon
            If _Action = CPObjectAction.Add Then
                oValLog = _oMetaData.Validate(Me.Entity, Me.mCPVars, Me.BypassMetadataCheck, Me._Action, "", Nothing, "")
            End If

            If _Action = CPObjectAction.Amend Then
                oApiRes = New ApiResource
                oApiRes.CPConnection = Me.mCPCon
                iGet = oApiRes.GetById(Me.ResourceId)
                If iGet = 0 Then
                    oValLog = _oMetaData.Validate(Me.Entity, Me.mCPVars, Me.BypassMetadataCheck, Me._Action, Me.ResourceId, oApiRes.mCPVars, "")
                Else
                    ' When the stored copy cannot be loaded, the load's error code is recorded and
                    ' the log stays empty. Because of that, ValidateMe's count check passes.
                    oEx.SetError(iGet, "Error retrieving data for resource: " & Me.Name, True, "")
                End If
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose() : oApiRes = Nothing
        End Try
        Return oValLog
    End Function


#End Region

#Region " Terminate resource "

    ''' <summary>
    ''' Terminates the resource only if CanUnassign returns 0 for the date. A nonzero CanUnassign
    ''' result is returned as a warning, not an error. Otherwise UnassignResource's code is
    ''' returned, with an error recorded when it is nonzero.
    ''' </summary>
    Private Function TerminateResource(ByVal sResourceId As String, ByVal dEffectiveDate As Date) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        Dim iUnassign As Integer = -9

        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            iUnassign = Me.CanUnassign(sResourceId, dEffectiveDate)

            If iUnassign <> 0 Then
                oEx.SetWarnings("Unable to terminate the resource at this time")
            Else
                iUnassign = Me.UnassignResource(sResourceId, dEffectiveDate, False)
                If iUnassign <> 0 Then oEx.SetError(iUnassign, "Failed to terminate resource.", False, "")
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try
        Return iUnassign
    End Function


#End Region

#Region "Enumeration Converter & Others"

    ''' <summary>
    ''' Maps internal result codes to negative API error codes. Unlisted values pass through
    ''' unchanged, so 820 becomes -130 while 500 stays 500.
    ''' </summary>
    Private Function ConvertEnumToError(ByVal iVal As Integer) As Integer
        Select Case iVal
            Case 1 : ConvertEnumToError = -7
            Case 8 : ConvertEnumToError = -1206
            Case 9 : ConvertEnumToError = -129
            Case 820 : ConvertEnumToError = -130
            Case 821 : ConvertEnumToError = -116
            Case 822 : ConvertEnumToError = -146
            Case 823 : ConvertEnumToError = -134
            Case 824 : ConvertEnumToError = -136
            Case 825 : ConvertEnumToError = -135
            Case 826 : ConvertEnumToError = -137
            Case 827 : ConvertEnumToError = -117
            Case 828 : ConvertEnumToError = -118
            Case 829 : ConvertEnumToError = -1201
            Case 830 : ConvertEnumToError = -1202
            Case 831 : ConvertEnumToError = -145
            Case 832 : ConvertEnumToError = -1203
            Case 833 : ConvertEnumToError = -1204
            Case 834 : ConvertEnumToError = -132
            Case 835 : ConvertEnumToError = -133
            Case 836 : ConvertEnumToError = -138
            Case 837 : ConvertEnumToError = -1205
            Case 838 : ConvertEnumToError = -124
            Case 839 : ConvertEnumToError = -126
            Case 840 : ConvertEnumToError = -131
            Case 841 : ConvertEnumToError = -1230
            Case Else : ConvertEnumToError = iVal
        End Select
    End Function

    ''' <summary>
    ''' Builds an 8-character bit string, most significant bit first, by prepending one digit per
    ''' bit from bit 0 upward. For example, 5 gives "1", then "01", then "101", and finally
    ''' "00000101". Option Strict Off permits the Double power and the numeric-to-Boolean test.
    ''' </summary>
    Private Function ConvertByteToString(ByVal byteVal As Byte) As String
        Dim iCount As Short
        Dim sRet As String = String.Empty
        For iCount = 0 To 7
            sRet = IIf((byteVal And (2 ^ iCount)), "1", "0") & sRet
        Next
        Return sRet
    End Function

#End Region

    ''' <summary>
    ''' With the default True, returns every role in the Role table. With False, returns only the
    ''' roles linked to this resource through ResourceRole. Exceptions are copied straight into
    ''' mCPEx rather than through the clone.
    ''' </summary>
    Private Function GetRoles(Optional ByVal bGetMyRoles As Boolean = True) As DataSet
        Dim oEx As ApiException = mCPEx.Clone
        Dim oRoleDS As New DataSet
        Dim oDB As DBAccess = Nothing
        Dim sSql As String = String.Empty

        Try
            oEx.SetSource(New System.Diagnostics.StackFrame)
            _Action = CPObjectAction.Load
            If mCPCon.Connected Then
                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                If bGetMyRoles Then
                    sSql = "SELECT RoleId, Name FROM Role WITH (NOLOCK) "
                    oRoleDS = oDB.ExecuteDataSet(sSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
                Else
                    Dim sResId As String
                    Dim alDBParameters As New ArrayList
                    sResId = Me.ResourceId
                    sSql = "SELECT RS.RoleId, R.Name FROM ROLE R WITH (NOLOCK)  " & _
                           "INNER JOIN ResourceRole RS ON R.RoleId = RS.RoleId " & _
                           "WHERE RS.ResourceId = ?"
                    ' New Guid raises if ResourceId is not a well-formed GUID. The Catch then
                    ' records the error and an empty DataSet is returned.
                    alDBParameters.Add(New CPDBParameter("@P1", DbType.Guid, New Guid(Me.ResourceId)))
                    oRoleDS = oDB.ExecuteDataSet(sSql, alDBParameters, CommandType.Text, MissingSchemaAction.Add, 0)
                End If
            Else
                oEx.SetError(-25, "No connection to the database.", True, "")
            End If
        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally
            mCPEx.WriteLogs(False)
            If oDB IsNot Nothing Then oDB.ReleaseObjects()
        End Try
        GetRoles = oRoleDS
    End Function

End Class

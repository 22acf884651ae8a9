' Turns user-facing descriptions into stored lookup codes and reads related values during export
' and import. FindLookupCode picks a query from the code type: a parameterized query for campaigns
' and billing offices, a database function for customer UDF codes, the CodeDetail table for
' contact codes, and otherwise a table named after the code type. Every query runs through
' COMUtils.MainExecute with the module-level connection string. GetResourceLanguage and
' GetPosByName are small independent helpers that report success as 0 and failure as -1.
Option Strict Off
Option Explicit On

Imports Albezo.Glass.MessageBoxHandling
Imports Albezo.Glass.Core.BASE64
Imports Albezo.Glass.Core
Imports Albezo.Glass.Core.Utility
Imports Albezo.Glass.Core.Schema
Imports System.Linq

Namespace ExportImport
Partial Friend Module ExportUtility


     ''' <summary>
     ''' sCodeType is ByRef and is rewritten for the country and resource cases, so the caller's
     ''' variable changes too. Descriptions match without regard to case. The result is vbNullString
     ''' when no row or an empty code comes back.
     ''' </summary>
     Private Function FindLookupCode(ByRef sCode As String, ByRef sCodeType As String, Optional ByRef bCountry As Boolean = False) As String
        On Error GoTo lbl_ERROR
        Dim oRS As ADODB.Recordset
        Dim sSQL As String
        Dim args(0) As Object
        Dim sWhere As String
        Dim bUDF As Boolean
        Dim bCodeDetail As Boolean
        Dim bResource As Boolean

        bCodeDetail = False
        bUDF = False
        sWhere = ""
        bResource = False


        ' A country lookup ignores the passed type, reads the Country table and keeps only rows in
        ' the current mLanguage.
        If bCountry Then
            sCodeType = "Country"
            sWhere = " AND Language = '" & Replace(mLanguage, "'", "''") & "'"
        Else
            sWhere = ""

            ' Types with empty cases, and unlisted types, leave all flags False and reach the
            ' generic table query under their own name.
            Select Case LCase(sCodeType)
                Case "campaignid"
                    ' Nothing to do
                Case "billingofficeid"
                Case "employees"
                Case "salesstatus"
                Case "industrytype"
                Case "customerstatus"
                Case "salesregion"
                Case "annualrevenue"
                ' The three resource roles all read the Resources table and match on Name, not
                ' Description.
                Case "accountmanagerid", "salesrepid", "telemarketerid"
                    sCodeType = "Resources"
                    bResource = True
                Case "contactcode1", "contactcode2", "contactcode3"
                    bCodeDetail = True
                Case "customercode1", "customercode2", "customercode3"
                    bUDF = True
                Case "contacttype"
                Case "accounttype"
            End Select
        End If

        If LCase(sCodeType) = "campaignid" Then
            sSQL = "SELECT CampaignId as Code from Campaign WHERE Upper(Name) = ?"
            ' The parameter length is taken from the unuppercased string, while the value is
            ' uppercased to match Upper(Name).
            args(0) = New Object() {"p1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, _
                    Len(COMUtils.VB2SQLString(sCode)), COMUtils.VB2SQLString(UCase(sCode))}
            oRS = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, args)
        ElseIf LCase(sCodeType) = "billingofficeid" Then
            sSQL = "SELECT BillingOfficeID as Code from BillingOffice WHERE Upper(Description) = ?"
            args(0) = New Object() {"p1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, _
                    Len(COMUtils.VB2SQLString(sCode)), COMUtils.VB2SQLString(UCase(sCode))}
            oRS = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, args)
        Else
            If Not bResource Then
                If bUDF Then
                    sSQL = "SELECT dbo.F_GetUDFCodeGUID(N'" & Replace(sCodeType, "'", "''") & "', N'" & UCase(Replace(sCode, "'", "''")) & "') as code"
                ElseIf bCodeDetail Then
                    sSQL = "SELECT CodeDetail as code FROM CodeDetail WHERE CodeType =N'" & Replace(sCodeType, "'", "''") & "'" _
                           & " AND UPPER(Description) = N'" & UCase(Replace(sCode, "'", "''")) & "' "
                Else
                    ' For example, sCodeType "SalesRegion" and sCode "West" give SELECT Code FROM
                    ' [SalesRegion] WHERE Deleted = 0 AND UPPER(Description) = N'WEST'; sWhere
                    ' adds the language filter only for countries.
                    sSQL = "SELECT Code FROM " & QuoteIdentifier(sCodeType) & " WHERE Deleted = 0 AND UPPER(Description) = N'" & UCase(Replace(sCode, "'", "''")) & "'" & sWhere
                End If
            Else
                sSQL = "SELECT ResourceID as Code FROM " & sCodeType & " WHERE Deleted = 0 AND UPPER(Name) = N'" & UCase(Replace(sCode, "'", "''")) & "'"
            End If
            oRS = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL)
        End If

        ' Only the first returned row is used; further matches are ignored.
        If Not oRS.EOF Then
            If (oRS.Fields("Code").Value.ToString() <> "") Then
                FindLookupCode = oRS.Fields("Code").Value.ToString()
            Else
                FindLookupCode = vbNullString
            End If
        Else
            FindLookupCode = vbNullString
        End If
        oRS.Close()
        oRS = Nothing
        Exit Function
lbl_ERROR:

        If Not oRS Is Nothing Then
            If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then oRS.Close()
            oRS = Nothing
        End If
        FindLookupCode = vbNullString
        ' Errors are raised again with code vbObjectError + 28, so callers see an exception rather
        ' than an empty result.
        Err.Raise(vbObjectError + 28, "<FindLookupCode>", "FindLookupCode>: " & Err.Description & Err.Number)
    End Function

    ''' <summary>
    ''' Doubling closing brackets keeps the name inside a single bracketed identifier, so "a]b"
    ''' becomes "[a]]b]".
    ''' </summary>
    Private Function QuoteIdentifier(ByVal sName As String) As String
        Return "[" & Replace(sName, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Returns 0 and fills sResLanguage when the resource exists. It returns -1 for an empty ID or
    ''' an unknown resource, and sResLanguage is cleared only in the unknown case.
    ''' </summary>
    Public Function GetResourceLanguage(ByVal sResID As String, ByRef sResLanguage As String) As Integer
        On Error GoTo lbl_ERROR
        Dim oRS As ADODB.Recordset
        If Len(sResID) = 0 Then
            GetResourceLanguage = -1
            Exit Function
        End If
        Dim sSQL As String
        sSQL = "SELECT Language FROM Resources WHERE ResourceId = '" & Replace(sResID, "'", "''") & "'"
        oRS = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL)
        If Not oRS.EOF Then
            sResLanguage = CStr(oRS.Fields("Language").Value)
            GetResourceLanguage = 0
        Else
            sResLanguage = vbNullString
            GetResourceLanguage = -1
        End If
lbl_EXIT:
        If Not oRS Is Nothing Then
            oRS.Close()
            oRS = Nothing
        End If
        Exit Function
lbl_ERROR:

        If Not oRS Is Nothing Then
            If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then oRS.Close()
            oRS = Nothing
        End If
        GetResourceLanguage = -1
        Err.Raise(vbObjectError + 29, "<GerResourceLanguage>", "<GetResourceLanguage>: " & Err.Description & Err.Number)
        GoTo lbl_EXIT
    End Function

    ''' <summary>
    ''' asProp is a two-dimensional array whose row 1 holds property names, one column per property.
    ''' The first column whose name equals the trimmed sName, ignoring case, sets lpos. With names
    ''' "ID","Name", sName " name " gives lpos 1 and a return of 0.
    ''' </summary>
    Public Function GetPosByName(ByRef asProp As Object, ByVal sName As String, ByRef lpos As Integer) As Integer
        On Error GoTo lbl_ERROR
        GetPosByName = 0
        lpos = -1

        Dim i As Integer
        For i = 0 To UBound(asProp, 2)
            If LCase(asProp(1, i)) = LCase((Trim(sName))) Then
                lpos = i
                Exit For
            End If
        Next

        ' lpos stays -1 when no column matched, and the function then returns -1.
        If lpos = -1 Then
            GetPosByName = -1
        End If

        Exit Function
lbl_ERROR:
        ' A failure such as asProp not being a two-dimensional array is raised again with code
        ' vbObjectError + 30.
        Err.Raise(vbObjectError + 30, "<GetPosByName>", "<GetPosByName>: " & Err.Description & Err.Number)
    End Function

End Module
End Namespace

' Contact lookup and setup helpers for ApiContact. getContactId resolves a contact id from UDF
' text, email or name, and reports failures through mCPEx. setMetadataFields and initial register
' the property-to-name-to-tag mappings and create the Identity-valued fields. GetContactHistory
' flattens CustomerHistory rows into readable text. TranslateError turns stored-procedure return
' codes into API error numbers. The error-reporting members collect errors on a clone of mCPEx and
' copy it back in Finally, so mCPEx holds each call's outcome.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.Common.Enumerations.ApiEnumerations
Imports Albezo.CommonServices
Imports Albezo.CommonServices.SSO.Contracts
Imports Albezo.BusinessServices

Partial Public Class ApiContact
	Inherits APIBase
	Implements Albezo.Base.BusinessBase.IContactBase

#Region " Private Declarations "

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the id as a string, or "" on any failure with an error number left in mCPEx, so
    ''' callers must check mCPEx.HasError rather than relying on the return value alone.
    ''' </summary>
    Private Function getContactId(ByVal sEmail1 As String, ByVal sName As String, ByVal sUDFField As String, ByVal sUDFValue As String) As String

        Dim objStack As New StackFrame
        ' Errors are gathered on this clone and merged into mCPEx only in the Finally block, so
        ' every exit path passes through one place.
        Dim objCPEx As ApiException = mCPEx.Clone() '<-- Keep the original intact
        Dim objDA As New DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim objAlParams As New ArrayList
        Dim objDS As New DataSet
        Dim sSQL As String = String.Empty
        Dim sReturn As String = String.Empty

        Try

            objCPEx.SetSource(objStack)
            objStack = Nothing

            _Action = Albezo.Base.BusinessBase.CPObjectAction.List

            Call objCPEx.SetLogs(CPLogLevelType.DebugValues, sEmail1, "sEmail1: ")
            Call objCPEx.SetLogs(CPLogLevelType.DebugValues, sName, "sName: ")
            Call objCPEx.SetLogs(CPLogLevelType.DebugValues, sUDFField, "sUDFField: ")
            Call objCPEx.SetLogs(CPLogLevelType.DebugValues, sUDFValue, "sUDFValue: ")

            ' With all three inputs empty, none of the branches below builds SQL, so sReturn stays
            ' "" and -7 is the only outcome recorded.
            If Len(sEmail1) = 0 And Len(sName) = 0 And Len(sUDFField) = 0 Then
                Call objCPEx.SetError(-7, "", True, "")
            End If

            Call validateConnection()

            ' Criteria are taken in priority order: UDF first, then email, then name. For example,
            ' sUDFField="X" with sEmail1 also set performs only the UDF lookup and ignores the
            ' email.
            If Len(sUDFField) > 0 Then
                If Len(sUDFValue) > 0 Then
                    sReturn = GetIdByUDFText(sUDFField, sUDFValue)

                    ' GetIdByUDFText reports failure through mCPEx rather than its return value,
                    ' so the shared error state is checked and copied onto the clone.
                    If mCPEx.HasError Then
                        sReturn = ""
                        objCPEx.CopyError(mCPEx, True)
                    End If
                Else
                    sReturn = ""
                    Call objCPEx.SetError(-7, "The UDF text is required.", True, "")
                End If
            ElseIf Len(sEmail1) > 0 Then
                ' Rows flagged Deleted are excluded, so a removed contact with the same email does
                ' not count as a match.
                sSQL = "SELECT ContactId FROM Contact WITH (NOLOCK) WHERE Email1 = ? AND Deleted = 0"
                Call objAlParams.Add(New CPDBParameter("@Email1", DbType.String, sEmail1))
            ElseIf Len(sName) > 0 Then
                sSQL = "SELECT ContactId FROM Contact WITH (NOLOCK) WHERE Name = ? AND Deleted = 0"
                Call objAlParams.Add(New CPDBParameter("@Name", DbType.String, sName))
            End If

            ' sSQL is still empty on the UDF path or when no criteria were given, which skips the
            ' query entirely.
            If Len(sSQL) > 0 Then
                objDS = objDA.ExecuteDataSet(sSQL, objAlParams, CommandType.Text, MissingSchemaAction.Add, 0)

                ' The row count decides the result. Zero rows gives -10 (not found) and exactly
                ' one row gives its ContactId. Two or more rows, for example two contacts sharing
                ' an email, gives -11 because the match is ambiguous.
                If objDS IsNot Nothing And objDS.Tables.Count > 0 Then
                    If objDS.Tables(0).Rows.Count = 0 Then
                        sReturn = ""
                        Call objCPEx.SetError(-10, "The contact cannot be found.", True, "")
                    ElseIf objDS.Tables(0).Rows.Count = 1 Then
                        sReturn = objDS.Tables(0).Rows(0)(0).ToString
                    ElseIf objDS.Tables(0).Rows.Count > 1 Then
                        sReturn = ""
                        Call objCPEx.SetError(-11, "Either unique email or name is required.", True, "")
                    Else
                        sReturn = ""
                        Call objCPEx.SetError(-7, "", True, "")
                    End If
                Else
                    sReturn = ""
                    Call objCPEx.SetError(-7, "", True, "")
                End If
            End If

        Catch objException As Exception
            ' Exceptions are recorded rather than rethrown, so the method still returns sReturn,
            ' normally "" if the failure came before a match.
            Call objCPEx.CopyError(objException, False)
        Finally
            ' This runs on every path, success included, so mCPEx's state and the written logs
            ' always reflect this call.
            Call mCPEx.CopyError(objCPEx, False)
            Call mCPEx.WriteLogs(False)
            objCPEx = Nothing

            If objDA IsNot Nothing Then
                objDA = Nothing
            End If

            If objDS IsNot Nothing Then
                objDS = Nothing
            End If

            objAlParams = Nothing
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Registers each contact property in mCPVars with a shorter name and a lowercase tag. The
    ''' shorter names include Email1 and Name, as used in the queries above. Business, home and
    ''' other address fields follow Bus1, Bus2 and Bus3 prefixes respectively, and a new address
    ''' field should keep that pattern. Entries typed DbType.Object are exactly the properties that
    ''' initial assigns a New Identity.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            Call .SetMetadata("Anniversary", "Anniversary", "anniversary", DbType.DateTime)
            Call .SetMetadata("AssistantName", "AssistantName", "assistantname", DbType.String)
            Call .SetMetadata("AssistantPhone", "AssistantPh", "assistantphone", DbType.String)
            Call .SetMetadata("AvailableToAll", "Available", "availabletoall", DbType.Boolean)
            Call .SetMetadata("Birthday", "Birthday", "birthday", DbType.DateTime)
            Call .SetMetadata("BusinessAddress", "Bus1Addr", "businessaddress", DbType.String)
            Call .SetMetadata("BusinessAddressLine2", "Bus1Addr2", "businessaddressline2", DbType.String)
            Call .SetMetadata("BusinessAddressLine3", "Bus1Addr3", "businessaddressline3", DbType.String)
            Call .SetMetadata("BusinessCity", "Bus1City", "businesscity", DbType.String)
            Call .SetMetadata("BusinessCountry", "Bus1Country", "businesscountry", DbType.Object)
            Call .SetMetadata("BusinessPostal", "Bus1Postal", "businesspostal", DbType.String)
            Call .SetMetadata("BusinessProvince", "Bus1Prov", "businessprovince", DbType.Object)
            Call .SetMetadata("HistoryUpdates", "History", "historyupdates", DbType.String)
            Call .SetMetadata("BusinessWorkLocationGroup", "Bus1WorkGrp", "businessworklocationgroup", DbType.Object)
            Call .SetMetadata("BusinessWorkLocation", "Bus1WorkLoc", "businessworklocation", DbType.Object)

            Call .SetMetadata("HomeAddress", "Bus2Addr", "homeaddress", DbType.String)
            Call .SetMetadata("HomeAddressLine2", "Bus2Addr2", "homeaddressline2", DbType.String)
            Call .SetMetadata("HomeAddressLine3", "Bus2Addr3", "homeaddressline3", DbType.String)
            Call .SetMetadata("HomeCity", "Bus2City", "homecity", DbType.String)
            Call .SetMetadata("HomeCountry", "Bus2Country", "homecountry", DbType.Object)
            Call .SetMetadata("HomePostal", "Bus2Postal", "homepostal", DbType.String)
            Call .SetMetadata("HomeProvince", "Bus2Prov", "homeprovince", DbType.Object)
            Call .SetMetadata("HomeWorkLocationGroup", "Bus2WorkGrp", "homeworklocationgroup", DbType.Object)
            Call .SetMetadata("HomeWorkLocation", "Bus2WorkLoc", "homeworklocation", DbType.Object)

            Call .SetMetadata("OtherAddress", "Bus3Addr", "otheraddress", DbType.String)
            Call .SetMetadata("OtherAddressLine2", "Bus3Addr2", "otheraddressline2", DbType.String)
            Call .SetMetadata("OtherAddressLine3", "Bus3Addr3", "otheraddressline3", DbType.String)
            Call .SetMetadata("OtherCity", "Bus3City", "othercity", DbType.String)
            Call .SetMetadata("OtherCountry", "Bus3Country", "othercountry", DbType.Object)
            Call .SetMetadata("OtherPostal", "Bus3Postal", "otherpostal", DbType.String)
            Call .SetMetadata("OtherProvince", "Bus3Prov", "otherprovince", DbType.Object)
            Call .SetMetadata("OtherWorkLocationGroup", "Bus3WorkGrp", "otherworklocationgroup", DbType.Object)
            Call .SetMetadata("OtherWorkLocation", "Bus3WorkLoc", "otherworklocation", DbType.Object)

            Call .SetMetadata("BusinessFax", "BusinessFax", "businessfax", DbType.String)
            Call .SetMetadata("BusinessPhone", "BusinessPh", "businessphone", DbType.String)
            Call .SetMetadata("BusinessPhone2", "BusinessPh2", "businessphone2", DbType.String)
            Call .SetMetadata("CarPhone", "CarPh", "carphone", DbType.String)
            Call .SetMetadata("ContactCode1", "Code1", "contactcode1", DbType.Object)
            Call .SetMetadata("ContactCode2", "Code2", "contactcode2", DbType.Object)
            Call .SetMetadata("ContactCode3", "Code3", "contactcode3", DbType.Object)
            Call .SetMetadata("Customer", "Customer", "customer", DbType.Object)
            Call .SetMetadata("Department", "Department", "department", DbType.String)
            Call .SetMetadata("Description", "Description", "description", DbType.String)
            Call .SetMetadata("Email1", "Email1", "email1", DbType.String)
            Call .SetMetadata("Email2", "Email2", "email2", DbType.String)
            Call .SetMetadata("Email3", "Email3", "email3", DbType.String)
            Call .SetMetadata("FirstName", "FirstName", "firstname", DbType.String)
            Call .SetMetadata("HomeFax", "HomeFax", "homefax", DbType.String)
            Call .SetMetadata("HomePhone", "HomePh", "homephone", DbType.String)
            Call .SetMetadata("HomePhone2", "HomePh2", "homephone2", DbType.String)
            Call .SetMetadata("LastName", "LastName", "lastname", DbType.String)
            Call .SetMetadata("ManagerName", "Manager", "managername", DbType.String)
            Call .SetMetadata("ManagerPhone", "ManagerPh", "managerphone", DbType.String)
            Call .SetMetadata("MiddleName", "MiddleName", "middlename", DbType.String)
            Call .SetMetadata("MobilePhone", "MobilePh", "mobilephone", DbType.String)
            Call .SetMetadata("Name", "Name", "name", DbType.String)
            Call .SetMetadata("NickName", "Nickname", "nickname", DbType.String)
            Call .SetMetadata("Office", "Office", "office", DbType.String)
            Call .SetMetadata("OtherFax", "OtherFax", "otherfax", DbType.String)
            Call .SetMetadata("OtherPhone", "OtherPh", "otherphone", DbType.String)
            Call .SetMetadata("Pager", "Pager", "pager", DbType.String)
            Call .SetMetadata("Prefix", "Prefix", "prefix", DbType.String)
            Call .SetMetadata("PrimaryPhone", "PrimaryPh", "primaryphone", DbType.String)
            Call .SetMetadata("Profession", "Profession", "profession", DbType.String)
            Call .SetMetadata("Reference", "Reference", "reference", DbType.Boolean)
            Call .SetMetadata("SpouseName", "Spouse", "spousename", DbType.String)
            Call .SetMetadata("Suffix", "Suffix", "suffix", DbType.String)
            Call .SetMetadata("ContactText1", "Text1", "contacttext1", DbType.String)
            Call .SetMetadata("ContactText2", "Text2", "contacttext2", DbType.String)
            Call .SetMetadata("ContactText3", "Text3", "contacttext3", DbType.String)
            Call .SetMetadata("Title", "Title", "title", DbType.String)
            Call .SetMetadata("ContactType", "Type", "contacttype", DbType.Object)
            Call .SetMetadata("WebAddress", "WebAddress", "webaddress", DbType.String)
            ' ContactId gets only an XML tag through SetXMLTag, not a full SetMetadata entry like
            ' the other fields.
            Call .SetXMLTag("ContactId", "contactid", DbType.Guid)
        End With
    End Sub

    ''' <summary>
    ''' Shadows hides the base initial. The base version runs first, then this class adds its source
    ''' frame, lookup object, metadata and Identity instances.
    ''' </summary>
    Private Shadows Sub initial()
        Call MyBase.initial()
        Call mCPEx.SetSource(New StackFrame)

        _oLookup = New ApiLookup
        Call setMetadataFields()

        ' Each of these 17 properties is registered as DbType.Object in setMetadataFields.
        ' Creating an empty Identity here means none of them starts as Nothing.
        BusinessCountry = New Identity
        BusinessProvince = New Identity
        BusinessWorkLocation = New Identity
        BusinessWorkLocationGroup = New Identity
        ContactCode1 = New Identity
        ContactCode2 = New Identity
        ContactCode3 = New Identity
        ContactType = New Identity
        Customer = New Identity
        HomeCountry = New Identity
        HomeProvince = New Identity
        HomeWorkLocation = New Identity
        HomeWorkLocationGroup = New Identity
        OtherCountry = New Identity
        OtherProvince = New Identity
        OtherWorkLocation = New Identity
        OtherWorkLocationGroup = New Identity

    End Sub

    ''' <summary>
    ''' Builds one text block per CustomerHistory row whose referenceId equals sContactID and whose
    ''' filter is 1, oldest first by CreatedOn. Each block holds the CreatedOn value, the cleaned
    ''' Trace, and an optional comment section. With no matching rows it returns "".
    ''' </summary>
    Private Function GetContactHistory(ByVal sContactID As String) As String
        Dim sHistory As String = ""
        Dim sTemp As String
        Dim sSql As String
        Dim objDS As New DataSet
        Dim oLookup As New ApiLookup
        Dim i As Integer
        oLookup.CPConnection = mCPCon
        sSql = "select Trace, Comments,CreatedOn from CustomerHistory WITH (NOLOCK) where referenceId = ? and filter=1 order by CreatedOn"
        Dim alParams As ArrayList = New ArrayList
        Call alParams.Add(New CPDBParameter("@cId", DbType.String, sContactID))
        ' Reads Tables(0) directly below, so it relies on executeDataSet returning a DataSet with
        ' at least one table.
        objDS = oLookup.executeDataSet(sSql, alParams, CommandType.Text)
        i = 0
        For i = 0 To objDS.Tables(0).Rows.Count - 1
            sHistory &= objDS.Tables(0).Rows(i).Item("CreatedOn").ToString & vbNewLine
            sTemp = objDS.Tables(0).Rows(i).Item("Trace").ToString

            ' "|2||" markers are dropped and "|1||" markers become line breaks. For example, Trace
            ' "A|1||B|2||" becomes "A|1||B" after the first Replace, then "A", newline, "B", and a
            ' final line break is appended.
            sHistory &= Replace(Replace(sTemp, "|2||", ""), "|1||", vbNewLine) & vbNewLine
            ' A non-empty comment adds a "Comment:" section followed by a blank line. Otherwise
            ' only a blank line is added, so blocks stay separated either way.
            If Len(objDS.Tables(0).Rows(i).Item("Comments")) > 0 Then
                sHistory &= "Comment:" & vbNewLine & objDS.Tables(0).Rows(i).Item("Comments").ToString & vbNewLine & vbNewLine
            Else
                sHistory &= vbNewLine
            End If
        Next i
        GetContactHistory = sHistory

    End Function
	''' <summary>
	''' Maps positive return codes from the named procedure to negative API error numbers. For
	''' example, ("DeleteContact", 3) gives -199 and ("UpdateContact", 2) gives -203. Any other code
	''' or procedure name passes through unchanged, so ("UpdateContact", 3) returns 3.
	''' </summary>
	Private Function TranslateError(ByVal sProcedure As String, ByVal lRet As Integer) As Integer
		Select Case sProcedure
			Case "DeleteContact"
				Select Case lRet
					Case 1
						TranslateError = -197
					Case 2
						TranslateError = -198
					Case 3
						TranslateError = -199
					Case 4
						TranslateError = -200
					Case Else
						TranslateError = lRet
				End Select
			Case "UpdateContact"
				Select Case lRet
					Case 1
						TranslateError = -202
					Case 2
						TranslateError = -203
					Case Else
						TranslateError = lRet
				End Select
			Case Else
				TranslateError = lRet
		End Select
	End Function

#End Region


End Class

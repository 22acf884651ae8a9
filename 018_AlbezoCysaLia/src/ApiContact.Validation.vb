' Validation helpers for a contact. ValidateContactData checks required fields in a fixed order
' and, unless the metadata check is bypassed, calls validateMetadata on the same contact. For an
' update, validateMetadata first loads the stored contact so ApiMetadata.Validate can compare the
' new mCPVars with the stored ones. GetEntityValueByMetaTag maps short metadata tags to property
' values, IsIgnoredField lists tags to skip, and CheckContactEmailExist asks the database whether
' an email is already used. Each method collects logs and errors in a clone of mCPEx and copies
' them back to mCPEx in its Finally block.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports Albezo.Base.BusinessBase.CommonUtilities
Imports Albezo.CommonServices.Shared.CommandObjects
Imports Albezo.BusinessServices.Shared
Imports Albezo.Base.UIBase

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

Partial Public Class ApiContact
   Inherits APIBase
   Implements Base.BusinessBase.IContactBase

#Region "Property"

#End Region
#Region "Private Methods"
   ''' <summary>
   ''' Get Entity property value by meta tag
   ''' </summary>
   ''' <param name="MetadataTag">Meta tag of the property</param>
   ''' <param name="oEntity">Contact Entity</param>
   ''' <returns>The property value of the meta tag</returns>
   Private Function GetEntityValueByMetaTag(ByVal MetadataTag As String, ByRef oEntity As ApiContact) As Object

      ' The result starts as an empty string, so a Nothing entity or an unmatched tag returns ""
      ' rather than Nothing.
      Dim ovalue As Object
      ovalue = ""
      If oEntity Is Nothing = False Then

         With oEntity
            Select Case MetadataTag
               Case "Anniversary" : ovalue = .Anniversary
               Case "AssistantName" : ovalue = .AssistantName
               Case "AssistantPh" : ovalue = .AssistantPhone
               Case "Available" : ovalue = .AvailableToAll
               Case "Birthday" : ovalue = .Birthday
               ' The Bus1 tags read the Business address fields, Bus2 the Home fields and Bus3 the
               ' Other fields.
               Case "Bus1Addr" : ovalue = .BusinessAddress
               Case "Bus1Addr2" : ovalue = .BusinessAddressLine2
               Case "Bus1Addr3" : ovalue = .BusinessAddressLine3
               Case "Bus1City" : ovalue = .BusinessCity
               Case "Bus1Country" : ovalue = .BusinessCountry
               Case "Bus1Postal" : ovalue = .BusinessPostal
               Case "Bus1Prov" : ovalue = .BusinessProvince
               ' Tags that refer to related objects (work location groups, work locations,
               ' customer) return the related object's Id, not the object itself.
               Case "Bus1WorkGrp" : ovalue = .BusinessWorkLocationGroup.Id
               Case "Bus1WorkLoc" : ovalue = .BusinessWorkLocation.Id
               Case "Bus2Addr" : ovalue = .HomeAddress
               Case "Bus2Addr2" : ovalue = .HomeAddressLine2
               Case "Bus2Addr3" : ovalue = .HomeAddressLine3
               Case "Bus2City" : ovalue = .HomeCity
               Case "Bus2Country" : ovalue = .HomeCountry
               Case "Bus2Postal" : ovalue = .HomePostal
               Case "Bus2Prov" : ovalue = .HomeProvince
               Case "Bus2WorkGrp" : ovalue = .HomeWorkLocationGroup.Id
               Case "Bus2WorkLoc" : ovalue = .HomeWorkLocation.Id
               Case "Bus3Addr" : ovalue = .OtherAddress
               Case "Bus3Addr2" : ovalue = .OtherAddressLine2
               Case "Bus3Addr3" : ovalue = .OtherAddressLine3
               Case "Bus3City" : ovalue = .OtherCity
               Case "Bus3Country" : ovalue = .OtherCountry
               Case "Bus3Postal" : ovalue = .OtherPostal
               Case "Bus3Prov" : ovalue = .OtherProvince
               Case "Bus3WorkGrp" : ovalue = .OtherWorkLocationGroup.Id
               Case "Bus3WorkLoc" : ovalue = .OtherWorkLocation.Id
               Case "BusinessFax" : ovalue = .BusinessFax
               Case "BusinessPh" : ovalue = .BusinessPhone
               Case "BusinessPh2" : ovalue = .BusinessPhone2
               Case "CarPh" : ovalue = .CarPhone
               Case "Code1" : ovalue = .ContactCode1
               Case "Code2" : ovalue = .ContactCode2
               Case "Code3" : ovalue = .ContactCode3
               Case "Customer" : ovalue = .Customer.Id
               Case "Department" : ovalue = .Department
               Case "Description" : ovalue = .Description
               Case "Email1" : ovalue = .Email1
               Case "Email2" : ovalue = .Email2
               Case "Email3" : ovalue = .Email3
               Case "FirstName" : ovalue = .FirstName
               ' GuestAccess and Password match a case but assign nothing, so they return the
               ' default "". IsIgnoredField also lists both of them.
               Case "GuestAccess"
               Case "History" : ovalue = .HistoryUpdates
               Case "HomeFax" : ovalue = .HomeFax
               Case "HomePh" : ovalue = .HomePhone
               Case "HomePh2" : ovalue = .HomePhone2
               Case "LastName" : ovalue = .LastName
               Case "Name" : ovalue = .Name
               Case "Manager" : ovalue = .ManagerName
               Case "ManagerPh" : ovalue = .ManagerPhone
               Case "MiddleName" : ovalue = .MiddleName
               Case "MobilePh" : ovalue = .MobilePhone
               Case "Nickname" : ovalue = .NickName
               Case "Office" : ovalue = .Office
               Case "OtherFax" : ovalue = .OtherFax
               Case "OtherPh" : ovalue = .OtherPhone
               Case "Pager" : ovalue = .Pager
               Case "Password"
               Case "Prefix" : ovalue = .Prefix
               Case "PrimaryPh" : ovalue = .PrimaryPhone
               Case "Profession" : ovalue = .Profession
               Case "Reference" : ovalue = .Reference
               Case "Spouse" : ovalue = .SpouseName
               Case "Suffix" : ovalue = .Suffix
               Case "Text1" : ovalue = .ContactText1
               Case "Text2" : ovalue = .ContactText2
               Case "Text3" : ovalue = .ContactText3
               Case "Title" : ovalue = .Title
               Case "Type" : ovalue = .ContactType
               Case "WebAddress" : ovalue = .WebAddress
            End Select
         End With
      End If
      Return ovalue
   End Function
   ''' <summary>
   ''' Check if the  meta tag is ignore field or not
   ''' </summary>
   ''' <param name="sMetaTag">Meta tag to check</param>
   ''' <returns>True for ignore field</returns>
   Private Function IsIgnoredField(ByVal sMetaTag As String) As Boolean
      Dim bValue As Boolean
      Select Case sMetaTag
         ' History and Name are ignored here even though GetEntityValueByMetaTag returns values
         ' for them. SupportDesk has no case there, so it would return "".
         Case "SupportDesk", "History", "GuestAccess", "Name", "Password"
            bValue = True
         Case Else
            bValue = False
      End Select
      Return bValue
   End Function
   ''' <summary>
   ''' Build and validate metadata for add/update
   ''' </summary>
   ''' <returns>List of the logs if not valid field</returns>
   Private Function validateMetadata() As CPLogs
      Dim oApiEx As ApiException
      ' Work is logged on a clone, and the clone's error is merged into mCPEx in Finally only when
      ' it HasError. Info logs alone leave mCPEx unchanged.
      oApiEx = mCPEx.Clone
      oApiEx.SetSource(New System.Diagnostics.StackFrame)
      Dim ev As CPLogs = New CPLogs
      Dim oMetadata As ApiMetadata
      Dim oContact As ApiContact
      Dim oTmpContact As ApiContact
      Dim lErr As Integer
      oTmpContact = New ApiContact
      oMetadata = New ApiMetadata
      lErr = 0
      oMetadata.CPConnection = mCPCon
      Try
         ' An add has no stored record, so an empty id and Nothing are passed as the existing
         ' values.
         If Me._Action = Base.BusinessBase.CPObjectAction.cpAdd Then
            ev = oMetadata.Validate(Albezo.CommonServices.Enumerations.CPEntity.Contact, _
                                             mCPVars, BypassMetadataCheck, _Action, "", Nothing)
         ElseIf Me._Action = Base.BusinessBase.CPObjectAction.cpUpdate Then
            oContact = New ApiContact
            oTmpContact.CPConnection = mCPCon
            ' A separate temporary instance loads the stored contact. Its error number goes into
            ' lErr, which decides below whether the results are logged.
            oContact = oTmpContact.GetContact(Me.ContactId)
            lErr = oTmpContact.CPException.Number
            If oTmpContact.CPException.HasError = False Then
               ev = oMetadata.Validate(Albezo.CommonServices.Enumerations.CPEntity.Contact, _
                                             mCPVars, BypassMetadataCheck, _Action, ContactId, oContact.mCPVars)
            Else
               oApiEx.SetLogs(CPLogLevelType.cpError, "Retrieve existing object failed.")
               oApiEx.CopyError(oTmpContact.CPException)
            End If
         End If
         ' Results are logged only when no load error occurred, and lErr is always 0 for an add.
         ' For example, three failing fields log "Total not valid fields:" with "3" and then
         ' append the three entries.
         If lErr = 0 Then
            If ev Is Nothing = False Then
               Dim lTotal As Integer
               lTotal = ev.Count
               If lTotal = 0 Then
                  oApiEx.SetLogs(CPLogLevelType.cpInfo, "Validate Metadata successfully.")
               Else
                  oApiEx.SetLogs(CPLogLevelType.cpInfo, CStr(lTotal), "Total not valid fields:")
                  oApiEx.Logs.Append(ev)
               End If
            End If
         End If
      Catch ex As Exception
         oApiEx.CopyError(ex)
      Finally
         oContact = Nothing
         oTmpContact = Nothing
         oMetadata = Nothing
         If oApiEx.HasError = True Then
            mCPEx.CopyError(oApiEx, True)
         End If
         oApiEx.WriteLogs()
         oApiEx = Nothing
      End Try
      ' The caller gets ev directly. It stays an empty CPLogs when the action is neither add nor
      ' update, or when loading the stored contact failed.
      Return ev
   End Function

   ''' <summary>
   ''' Validate Contact object properties
   ''' </summary>
   ''' <param name="mContact">Contact object</param>
   ''' <param name="bMetadata">Verify metadata</param>
   ''' <param name="sErrorField">Invalid field property</param>
   ''' <returns>Error code if fails</returns>
   Private Function ValidateContactData(ByRef mContact As ApiContact, _
                                         ByVal bMetadata As Boolean, _
                                         ByRef sErrorField As String) As Integer
      Dim oApiEx As ApiException
      oApiEx = mCPEx.Clone
      oApiEx.SetSource(New System.Diagnostics.StackFrame)
      Dim lErr As Integer
      Dim ev As CPLogs
      Try
         With mContact
            ' A bad ContactId is only checked when not adding. SetError records -160 on the clone,
            ' which reaches mCPEx in Finally, but lErr is not set here and the checks continue.
            If COMUtility.IsValidId(.ContactId) = False And _
               Me._Action <> Base.BusinessBase.CPObjectAction.cpAdd Then
               oApiEx.SetError(-160, "Invalid ContactId", True)
            End If
            ' The required fields are checked in order: first name -184, last name -185, customer
            ' -183. The first failure sets the return value and exits at once, while Finally still
            ' runs and the final assignment is skipped.
            If Len(.FirstName) = 0 Then
               ValidateContactData = -184
               Exit Function
            End If
            If Len(.LastName) = 0 Then
               ValidateContactData = -185
               Exit Function
            End If
            ' The customer must have a non-empty Id that COMUtility.IsValidId accepts.
            If Len(.Customer.Id) = 0 OrElse COMUtility.IsValidId(.Customer.Id) = False Then
               ValidateContactData = -183
               Exit Function
            End If
         End With
         ' validateMetadata runs on mContact, so its _Action and mCPVars drive the comparison. For
         ' example, two failing fields give "2 items failed." and a return of -89.
         If Me.BypassMetadataCheck <> CPMetadataCheck.cpBypassMetadataCheck Then
            ev = mContact.validateMetadata()
            If ev.Count > 0 Then
               Dim i As Int16
               ' Each metadata log entry is copied into this method's clone, so the entries reach
               ' mCPEx together with the -89 error.
               For i = 0 To CShort((ev.Count - 1))
                  oApiEx.AddLog(ev.Item(i))
               Next
               lErr = -89
               oApiEx.SetError(-89, ev.Count & " items failed.", True)
            End If
         End If
      Catch ex As Exception
         ' On an unexpected exception, the code returned is the exception's number as copied into
         ' the clone.
         oApiEx.CopyError(ex, False)
         lErr = oApiEx.Number
      Finally
         If oApiEx.HasError = True Then
            mCPEx.CopyError(oApiEx, False)
         End If
         oApiEx.WriteLogs()
      End Try
      ' This is reached only when no required-field check exited early. It returns 0, -89, or the
      ' exception number.
      ValidateContactData = lErr
   End Function
   ''' <summary>
   ''' Check if contact existing in database by email
   ''' </summary>
   ''' <param name="sEmail1">Contact email</param>
   ''' <returns>True if the email is existing</returns>
   Private Function CheckContactEmailExist(ByVal sEmail1 As String) As Boolean
      ' False is the default and is also the result after an exception. A caller can tell a failed
      ' lookup from a missing email only through mCPEx.
      CheckContactEmailExist = False
      Dim clsEx As ApiException
      clsEx = mCPEx.Clone
      clsEx.SetSource(New System.Diagnostics.StackFrame)
      Try
         ' The connection is validated before CheckCommand is used, so a connection failure lands
         ' in the Catch block and yields False.
         validateConnection()
         CheckContactEmailExist = CheckCommand.CheckContactEmailExist(sEmail1).Found
      Catch ex As Exception
         CheckContactEmailExist = False
         clsEx.CopyError(ex, True)
      Finally
         ' Unlike the other methods, this one copies the clone into mCPEx whether or not an error
         ' occurred.
         mCPEx.CopyError(clsEx)
         clsEx.WriteLogs()
         clsEx = Nothing
      End Try
   End Function


#End Region

End Class

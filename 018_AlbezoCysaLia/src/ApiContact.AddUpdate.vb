Option Explicit On

Imports System.Data.SqlClient
Imports System.Data
Imports System.ComponentModel

Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Cp = Albezo.BusinessServices
Imports CpXML = Albezo.CommonServices.Xml

Partial Public Class ApiContact
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IContactBase

#Region " Contact methods "


    ''' <summary>
    ''' Adds the contact passed in, not this object, as a new record. It checks the argument,
    ''' composes the full name and runs ValidateContactData. It then rejects an Email1 that is
    ''' already in use, copies every property onto a fresh ContactEntity under a new GUID and saves
    ''' it. The result is 0 on success, or -186 (no contact), a validation code, -1301 (email
    ''' exists), -187 (not saved) or -1 (exception); sContactId receives the new id.
    ''' </summary>
    Public Function AddContact(ByVal mContact As ApiContact, Optional ByRef sContactId As String = "") As Integer

        ' Errors are gathered on a clone of this object's exception holder and copied back to
        ' mCPEx in the Finally block only when one was recorded.
        Dim CPEx As ApiException = mCPEx.Clone
        CPEx.SetSource(New StackFrame)
        ' The action is recorded on this object, the one that runs ValidateContactData below;
        ' UpdateContact sets it on the contact passed in instead.
        Me._Action = Base.BusinessBase.CPObjectAction.Add

        ' -9 is the result whenever control leaves before any step assigns another value.
        AddContact = -9

        Try
            'Check argument
            If mContact Is Nothing Then
                ' Return inside Try still runs the Finally block, so this -186 is copied to mCPEx
                ' and logged.
                CPEx.SetError(-186, "", False, "")
                Return -186
            End If

            'Initial CH global context
            InitializeGlobalContext()

            '   Check connection  
            If Not (validateConnection()) Then
                ' The connection failure is recorded as -25, but the method carries on with the
                ' steps below, and its result is decided by them.
                CPEx.SetError(-25, "", True, "")
            End If

            ' Filled by ValidateContactData with the text that goes with a non-zero validation
            ' result.
            Dim sValidateError As String = ""
            ' The lookup object needs this instance's connection to build the full name.
            Dim myApiLookup As New ApiLookup
            myApiLookup.CPConnection = mCPCon

            ' Name is always rebuilt from the three name parts, replacing any Name the caller set,
            ' and this happens before validation so the check sees the composed value.
            mContact.Name = myApiLookup.GetFullName(mContact.FirstName, mContact.MiddleName, mContact.LastName)

            'Validate the contact data values
            AddContact = ValidateContactData(mContact, True, sValidateError)
            ' Any non-zero validation code becomes the method's result unchanged, with the
            ' validation text as the error message.
            If 0 <> AddContact Then
                CPEx.SetError(AddContact, sValidateError, False, "")
                Exit Function
            End If

            'Check if the email address is existing
            If Not (mContact.Email1 Is Nothing) AndAlso mContact.Email1.Trim <> String.Empty AndAlso CheckContactEmailExist(mContact.Email1) Then
                ' The existence check runs only when Email1 is set and not blank after trimming; a
                ' blank address never yields -1301.
                AddContact = -1301
                CPEx.SetError(AddContact, "", False, "")
                Exit Function
            End If

            ' The history comment starts with "Added through API: " followed by HistoryUpdates as
            ' Empty2Nothing returns it.
            Dim updates As String = "Added through API: " & COMUtility.Empty2Nothing(mContact.HistoryUpdates, DbType.String, COMUtility.CPRetType.ReturnDataTypeMini, "")
            With mContact
                ' A new GUID always replaces whatever ContactId the caller supplied; the string
                ' form is turned back into a Guid for the entity key.
                .ContactId = COMUtility.Guid2String(System.Guid.NewGuid)
                Dim cs As Cp.Contact.ContactEntity = Cp.Contact.ContactEntity.NewContact(New Guid(.ContactId))
                ' With metadata checks bypassed, only the entity's own rules, read through
                ' IsSavable below, decide whether the save is attempted.
                cs.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

                ' Ids go through Empty2IdentityField, so an empty Id string reaches the entity in
                ' that helper's form rather than as text.
                cs.CustomerId = COMUtility.Empty2IdentityField(.Customer.Id)
                cs.Name = .Name
                cs.Prefix = .Prefix
                cs.FirstName = .FirstName
                cs.MiddleName = .MiddleName
                cs.LastName = .LastName
                cs.Suffix = .Suffix
                ' Contact type and the three contact codes use the nullable variant of the
                ' identity helper.
                cs.ContactType = COMUtility.Empty2IdentityFieldNullable(.ContactType.Id)
                cs.Description = .Description
                cs.Title = .Title
                cs.Department = .Department
                cs.Office = .Office
                cs.Profession = .Profession
                cs.ManagerName = .ManagerName
                cs.AssistantName = .AssistantName
                cs.SpouseName = .SpouseName
                cs.Birthday = .Birthday
                cs.Anniversary = .Anniversary
                cs.BusinessAddress = .BusinessAddress
                cs.BusinessAddressLine2 = .BusinessAddressLine2
                cs.BusinessAddressLine3 = .BusinessAddressLine3
                cs.BusinessCity = .BusinessCity
                ' An empty province Id is swapped for NULLGUID before conversion. UpdateContact
                ' passes the Id straight to Empty2IdentityField, so the two paths can store
                ' different values for an empty province.
                cs.BusinessProvince = COMUtility.Empty2IdentityField(IIf(.BusinessProvince.Id = "", NULLGUID, .BusinessProvince.Id))
                ' Countries are converted as code fields, not identity fields.
                cs.BusinessCountry = COMUtility.Empty2CodeField(.BusinessCountry.Id)
                cs.BusinessPostal = .BusinessPostal
                cs.HomeAddress = .HomeAddress
                cs.HomeAddressLine2 = .HomeAddressLine2
                cs.HomeAddressLine3 = .HomeAddressLine3
                cs.HomeCity = .HomeCity
                cs.HomeProvince = COMUtility.Empty2IdentityField(IIf(.HomeProvince.Id = "", NULLGUID, .HomeProvince.Id))
                cs.HomeCountry = COMUtility.Empty2CodeField(.HomeCountry.Id)
                cs.HomePostal = .HomePostal
                cs.OtherAddress = .OtherAddress
                cs.OtherAddressLine2 = .OtherAddressLine2
                cs.OtherAddressLine3 = .OtherAddressLine3
                cs.OtherCity = .OtherCity
                cs.OtherProvince = COMUtility.Empty2IdentityField(IIf(.OtherProvince.Id = "", NULLGUID, .OtherProvince.Id))
                cs.OtherCountry = COMUtility.Empty2CodeField(.OtherCountry.Id)
                cs.OtherPostal = .OtherPostal
                cs.AssistantPhone = .AssistantPhone
                cs.BusinessPhone = .BusinessPhone
                cs.BusinessPhone2 = .BusinessPhone2
                cs.BusinessFax = .BusinessFax
                cs.CarPhone = .CarPhone
                cs.HomePhone = .HomePhone
                cs.HomePhone2 = .HomePhone2
                cs.HomeFax = .HomeFax
                cs.ManagerPhone = .ManagerPhone
                cs.MobilePhone = .MobilePhone
                cs.OtherPhone = .OtherPhone
                cs.OtherFax = .OtherFax
                cs.Pager = .Pager
                cs.PrimaryPhone = .PrimaryPhone
                cs.Email1 = .Email1
                cs.Email2 = .Email2
                cs.Email3 = .Email3
                cs.WebAddress = .WebAddress
                cs.NickName = .NickName
                cs.ContactText1 = .ContactText1
                cs.ContactText2 = .ContactText2
                cs.ContactText3 = .ContactText3
                cs.ContactCode1 = COMUtility.Empty2IdentityFieldNullable(.ContactCode1.Id)
                cs.ContactCode2 = COMUtility.Empty2IdentityFieldNullable(.ContactCode2.Id)
                cs.ContactCode3 = COMUtility.Empty2IdentityFieldNullable(.ContactCode3.Id)
                ' The six work-location fields get the same NULLGUID substitution as the
                ' provinces.
                cs.HomeWorkLocationGroupId = COMUtility.Empty2IdentityField(IIf(.HomeWorkLocationGroup.Id = "", NULLGUID, .HomeWorkLocationGroup.Id))
                cs.HomeWorkLocationId = COMUtility.Empty2IdentityField(IIf(.HomeWorkLocation.Id = "", NULLGUID, .HomeWorkLocation.Id))
                cs.BusinessWorkLocationGroupId = COMUtility.Empty2IdentityField(IIf(.BusinessWorkLocationGroup.Id = "", NULLGUID, .BusinessWorkLocationGroup.Id))
                cs.BusinessWorkLocationId = COMUtility.Empty2IdentityField(IIf(.BusinessWorkLocation.Id = "", NULLGUID, .BusinessWorkLocation.Id))
                cs.OtherWorkLocationGroupId = COMUtility.Empty2IdentityField(IIf(.OtherWorkLocationGroup.Id = "", NULLGUID, .OtherWorkLocationGroup.Id))
                cs.OtherWorkLocationId = COMUtility.Empty2IdentityField(IIf(.OtherWorkLocation.Id = "", NULLGUID, .OtherWorkLocation.Id))
                ' Contacts added here are always marked available to all, whatever the caller's
                ' object holds.
                cs.AvailableToAll = True
                cs.CustomerReference = .Reference
                ' The entity stores the history text built above as its history comment.
                cs.HistoryComment = updates

                ' Only a non-empty id leads to a save attempt; otherwise the result is -187 with
                ' no message.
                If Len(.ContactId) > 0 Then
                    ' sContactId is set before the save, so the caller receives the generated id
                    ' even when the save then fails with -187.
                    sContactId = .ContactId
                    AddContact = 0
                    ' The external-client flag is set on the entity before IsSavable is checked.
                    cs.ExternalClient = True
                    ' When IsSavable is False, each broken rule adds one line such as "RuleName: X
                    ' Description: Y" to the -187 message, and Save is never called.
                    If cs.IsSavable Then
                        Try
                            cs.Save()
                            AddContact = 0
                        Catch ex As Exception
                            ' An exception thrown by Save is handled here, so it never reaches the
                            ' outer Catch blocks; its details are copied with the True flag.
                            AddContact = -187
                            CPEx.CopyError(ex, True)
                        End Try
                    Else
                        AddContact = -187
                        Dim strBuilder As New System.Text.StringBuilder
                        For Each result As Csla.Rules.BrokenRule In cs.GetAllBrokenRules
                            strBuilder.AppendFormat("RuleName: {0} Description: {1}", result.RuleName, result.Description)
                            strBuilder.AppendLine()
                        Next
                        CPEx.SetError(-187, strBuilder.ToString, False, "")
                    End If
                Else
                    AddContact = -187
                    CPEx.SetError(AddContact, "", False, "")
                End If
            End With

        Catch expSource As Csla.DataPortalException
            ' The result is not reassigned here: it keeps the value last set, for example -9 when
            ' the exception comes before validation.
            CPEx.SetError(-1, expSource.BusinessException.Message, False, "")
            Exit Function
        Catch exSource As Exception
            CPEx.SetError(-1, exSource.Message, True, "")
            ' Any other exception makes the result -1 and keeps its message.
            AddContact = -1
            Exit Function
        Finally
            ' This block also runs after Return and Exit Function, so every recorded error is
            ' copied to mCPEx and logged exactly once here.
            If CPEx.HasError Then
                mCPEx.CopyError(CPEx, False)
                CPEx.WriteLogs(False)
            End If
            CPEx = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Loads the stored entity for mContact.ContactId, overwrites its fields from mContact and
    ''' saves it. The result is 0 on success, -7 (no contact), a validation code, -1301 (email used
    ''' elsewhere) or -202 (not saved). On success ContactExists stays True.
    ''' </summary>
    Public Function UpdateContact(ByVal mContact As ApiContact) As Integer

        Dim CPEx As ApiException = mCPEx.Clone
        CPEx.SetSource(New StackFrame)
        ' Unlike AddContact, the action is set on the contact passed in.
        mContact._Action = Base.BusinessBase.CPObjectAction.Update

        UpdateContact = -9

        Try
            'Check parameters
            If mContact Is Nothing Then
                ' -7 with the parameter name in brackets, the missing-argument code ApiConstants
                ' lists.
                CPEx.SetError(-7, "[mContact]", True, "")
                Exit Function
            End If

            'Initial CH global context
            InitializeGlobalContext()

            '   Check connection  
            validateConnection()

            ' ContactExists is set before validation, so ValidateContactData sees the contact as
            ' one already stored.
            mContact.ContactExists = True
            Dim myApiLookup As New ApiLookup
            myApiLookup.CPConnection = mCPCon
            mContact.Name = myApiLookup.GetFullName(mContact.FirstName, mContact.MiddleName, mContact.LastName)

            'Validate the contact data values
            Dim sValidateError As String = ""
            ' A non-zero validation code is returned as is, with its text in the error.
            UpdateContact = ValidateContactData(mContact, True, sValidateError)
            If 0 <> UpdateContact Then
                CPEx.SetError(UpdateContact, sValidateError, False, "")
                Exit Function
            End If

            'Retrieve contact entity
            Dim cs As Cp.Contact.ContactEntity = Cp.Contact.ContactEntity.GetContact(New Guid(mContact.ContactId))

            'Check if the email address is existing
            If Not (mContact.Email1 Is Nothing) AndAlso mContact.Email1.Trim <> String.Empty AndAlso _
                String.Compare(mContact.Email1.Trim, cs.Email1.Trim, True) <> 0 AndAlso CheckContactEmailExist(mContact.Email1) Then
                UpdateContact = -1301
                CPEx.SetError(UpdateContact, "", False, "")
                Exit Function
            End If

            ' Same history text as AddContact, with the "Updated through API: " prefix.
            Dim updates As String = "Updated through API: " & COMUtility.Empty2Nothing(mContact.HistoryUpdates, DbType.String, COMUtility.CPRetType.ReturnDataTypeMini, "")
            With mContact
                cs.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

                cs.CustomerId = COMUtility.Empty2IdentityField(.Customer.Id)
                cs.Name = .Name
                cs.Prefix = .Prefix
                cs.FirstName = .FirstName
                cs.MiddleName = .MiddleName
                cs.LastName = .LastName
                cs.Suffix = .Suffix
                cs.ContactType = COMUtility.Empty2IdentityFieldNullable(.ContactType.Id)
                cs.Description = .Description
                cs.Title = .Title
                cs.Department = .Department
                cs.Office = .Office
                cs.Profession = .Profession
                cs.ManagerName = .ManagerName
                cs.AssistantName = .AssistantName
                cs.SpouseName = .SpouseName
                cs.Birthday = .Birthday
                cs.Anniversary = .Anniversary
                cs.BusinessAddress = .BusinessAddress
                cs.BusinessAddressLine2 = .BusinessAddressLine2
                cs.BusinessAddressLine3 = .BusinessAddressLine3
                cs.BusinessCity = .BusinessCity
                ' Provinces and work locations pass their Id straight to the helper, with no
                ' NULLGUID substitution as in AddContact.
                cs.BusinessProvince = COMUtility.Empty2IdentityField(.BusinessProvince.Id)
                cs.BusinessCountry = COMUtility.Empty2CodeField(.BusinessCountry.Id)
                cs.BusinessPostal = .BusinessPostal
                cs.HomeAddress = .HomeAddress
                cs.HomeAddressLine2 = .HomeAddressLine2
                cs.HomeAddressLine3 = .HomeAddressLine3
                cs.HomeCity = .HomeCity
                cs.HomeProvince = COMUtility.Empty2IdentityField(.HomeProvince.Id)
                cs.HomeCountry = COMUtility.Empty2CodeField(.HomeCountry.Id)
                cs.HomePostal = .HomePostal
                cs.OtherAddress = .OtherAddress
                cs.OtherAddressLine2 = .OtherAddressLine2
                cs.OtherAddressLine3 = .OtherAddressLine3
                cs.OtherCity = .OtherCity
                cs.OtherProvince = COMUtility.Empty2IdentityField(.OtherProvince.Id)
                cs.OtherCountry = COMUtility.Empty2CodeField(.OtherCountry.Id)
                cs.OtherPostal = .OtherPostal
                cs.AssistantPhone = .AssistantPhone
                cs.BusinessPhone = .BusinessPhone
                cs.BusinessPhone2 = .BusinessPhone2
                cs.BusinessFax = .BusinessFax
                cs.CarPhone = .CarPhone
                cs.HomePhone = .HomePhone
                cs.HomePhone2 = .HomePhone2
                cs.HomeFax = .HomeFax
                cs.ManagerPhone = .ManagerPhone
                cs.MobilePhone = .MobilePhone
                cs.OtherPhone = .OtherPhone
                cs.OtherFax = .OtherFax
                cs.Pager = .Pager
                cs.PrimaryPhone = .PrimaryPhone
                cs.Email1 = .Email1
                cs.Email2 = .Email2
                cs.Email3 = .Email3
                cs.WebAddress = .WebAddress
                cs.NickName = .NickName
                cs.ContactText1 = .ContactText1
                cs.ContactText2 = .ContactText2
                cs.ContactText3 = .ContactText3
                cs.ContactCode1 = COMUtility.Empty2IdentityFieldNullable(.ContactCode1.Id)
                cs.ContactCode2 = COMUtility.Empty2IdentityFieldNullable(.ContactCode2.Id)
                cs.ContactCode3 = COMUtility.Empty2IdentityFieldNullable(.ContactCode3.Id)
                cs.HomeWorkLocationGroupId = COMUtility.Empty2IdentityField(.HomeWorkLocationGroup.Id)
                cs.HomeWorkLocationId = COMUtility.Empty2IdentityField(.HomeWorkLocation.Id)
                cs.BusinessWorkLocationGroupId = COMUtility.Empty2IdentityField(.BusinessWorkLocationGroup.Id)
                cs.BusinessWorkLocationId = COMUtility.Empty2IdentityField(.BusinessWorkLocation.Id)
                cs.OtherWorkLocationGroupId = COMUtility.Empty2IdentityField(.OtherWorkLocationGroup.Id)
                cs.OtherWorkLocationId = COMUtility.Empty2IdentityField(.OtherWorkLocation.Id)
                ' Every saved update also sets the contact available to all.
                cs.AvailableToAll = True
                cs.CustomerReference = .Reference
                cs.HistoryComment = updates

                ' The flag is set before IsSavable is read, as in AddContact.
                cs.ExternalClient = True
                If cs.IsSavable Then
                    Try
                        cs.Save()
                        ' Only this path sets 0; any other outcome leaves -202, a validation code,
                        ' -1301 or -9.
                        UpdateContact = 0
                        .ContactExists = True
                    Catch ex As Exception
                        ' A failed Save becomes -202, with the exception details copied.
                        UpdateContact = -202
                        CPEx.CopyError(ex, True)
                    End Try
                Else
                    ' The broken rules are listed one per line in the -202 message, in the same
                    ' form as AddContact.
                    UpdateContact = -202
                    Dim strBuilder As New System.Text.StringBuilder
                    For Each result As Csla.Rules.BrokenRule In cs.GetAllBrokenRules
                        strBuilder.AppendFormat("RuleName: {0} Description: {1}", result.RuleName, result.Description)
                        strBuilder.AppendLine()
                    Next
                    CPEx.SetError(-202, strBuilder.ToString, False, "")
                End If
            End With


        Catch ex As Exception
            ' Every exception type lands here; the result is not reassigned and keeps the value
            ' last set.
            CPEx.CopyError(ex, True)
            Exit Function
        Finally
            ' Errors reach mCPEx and the log only when one was recorded.
            If CPEx.HasError Then
                mCPEx.CopyError(CPEx, False)
                CPEx.WriteLogs(False)

            End If
            CPEx = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns the non-deleted contacts of one customer, ordered by Name, with null name parts read
    ''' as empty strings. The result is Nothing when the query throws.
    ''' </summary>
    Public Function GetContacts(ByVal sCustomerId As String) As DataSet

        Dim CPEx As ApiException = mCPEx.Clone
        CPEx.SetSource(New StackFrame)

        GetContacts = Nothing

        Try
            ' An invalid id records -7 but does not stop the query below.
            If Not COMUtility.IsValidId(sCustomerId, False) Then
                CPEx.SetError(-7, "[sCustomerId]", True, "")
            End If
            '   Check connection  
            validateConnection()

            ' The single ? placeholder is filled from the one parameter in sqlparam; NOLOCK reads
            ' without taking shared locks, so uncommitted rows can appear.
            Dim sSQL As String = "Select isNull(FirstName, '') as FirstName, " & _
                                "isNull(MiddleName, '') as MiddleName, " & _
                                "isNull(LastName, '') as LastName, " & _
                                "isNull(Name, '') as Name,Contactid " & _
                                "from Contact WITH (NOLOCK) where deleted = 0 and customerid = ?" & _
                                " order by Name"

            Dim myApiLookup As New ApiLookup
            myApiLookup.CPConnection = mCPCon
            Dim sqlparam As New ArrayList
            ' The customer id is passed as a Guid parameter built by String2Guid.
            sqlparam.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@customerid", DbType.Guid, COMUtility.String2Guid(sCustomerId, False)))
            GetContacts = myApiLookup.executeDataSet(sSQL, sqlparam, System.Data.CommandType.Text)
        Catch ex As Exception
            CPEx.CopyError(ex, True)
        Finally
            ' Logs are written on every call here, and errors stay on the clone rather than being
            ' copied to mCPEx.
            CPEx.WriteLogs(False)
        End Try


    End Function

#Region " Contact Reference "

    ''' <summary>
    ''' Returns whatever IsCustomerReference reports for the customer id, and False when the id is
    ''' empty or invalid or when any exception occurs.
    ''' </summary>
    Public Function CheckCustomerReference(ByVal sCustomerId As String) As Boolean

        Dim CPEx As ApiException = mCPEx.Clone
        CPEx.SetSource(New StackFrame)
        CheckCustomerReference = False

        Try
            ' Or evaluates both tests, so IsValidId runs even when the length is 0.
            If Len(sCustomerId) = 0 Or Not COMUtility.IsValidId(sCustomerId, False) Then
                CPEx.SetError(-7, "[sCustomerId]", True, "")
                Exit Function
            End If

            'Initial CH global context
            InitializeGlobalContext()

            '   Check connection  
            validateConnection()

            ' A new, empty entity is created only to call IsCustomerReference; nothing is saved.
            Dim CS As Cp.Contact.ContactEntity = Cp.Contact.ContactEntity.NewContact()
            CheckCustomerReference = CS.IsCustomerReference(COMUtility.String2Guid(sCustomerId, False))
        Catch expSource As Csla.DataPortalException
            ' Data portal exceptions are copied without the True flag that the general case below
            ' passes.
            CPEx.CopyError(expSource, False)
            CheckCustomerReference = False
            Exit Function
        Catch ex As Exception
            CPEx.CopyError(ex, True)
            CheckCustomerReference = False
            Exit Function
        Finally
            If CPEx.HasError Then
                mCPEx.CopyError(CPEx, False)
                CPEx.WriteLogs(False)
            End If
            CPEx = Nothing
        End Try

    End Function

#End Region
#End Region

#Region " XML methods "

    ''' <summary>
    ''' Parses sXML and fills a fresh ApiContact from the first contact element through
    ''' SetPropertiesByXML. A second ApiContact then adds it through AddContact, and the new id
    ''' comes back in sId. The result is 0 on success, a property or add error code, or -9 when the
    ''' contact element has no children.
    ''' </summary>
    Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer

        Dim strSource As New StackFrame
        Dim aryXML As New System.Xml.XmlDocument
        Dim CPEx As ApiException = mCPEx.Clone
        Dim mApiContactTemp As New ApiContact
        Dim mApiContact As New ApiContact

        CreateByXML = -9

        Try
            ' strSource is released once the clone holds it as its source.
            CPEx.SetSource(strSource)
            strSource = Nothing

            ' The raw XML is logged at Param level before it is cleaned and parsed.
            CPEx.SetLogs(Base.UIBase.CPLogLevelType.Param, sXML, "sXML:")
            CPEx.SetLogs(Base.UIBase.CPLogLevelType.Debug, "Begin ApiContact.CreateByXML", "CreateByXML")
            ' The string passes through CleanXMLString first; XML that still fails to parse throws
            ' into the Catch block, leaving -9.
            aryXML.LoadXml(COMUtility.CleanXMLString(sXML))

            mApiContact.CPConnection = mCPCon

            mApiContact._Action = Base.BusinessBase.CPObjectAction.Add
            mApiContactTemp.CPConnection = mCPCon
            ' "//contact" selects the first contact element at any depth; with no child nodes
            ' nothing is added and the result stays -9.
            If aryXML.SelectSingleNode("//contact").HasChildNodes Then
                CreateByXML = mApiContact.SetPropertiesByXML(aryXML.SelectSingleNode("//contact").OuterXml, True)

                ' Only properties that loaded with result 0 are handed on to be added.
                If CreateByXML = 0 Then
                    ' The add runs on the second object, so its own error holder collects
                    ' AddContact's errors, while this method records only the returned code.
                    CreateByXML = mApiContactTemp.AddContact(mApiContact, sId)
                Else
                    CPEx.SetError(CreateByXML, "Error in CreateByXML.", True, "")
                End If
                ' This runs after either branch, so a failed property load is recorded a second
                ' time with the contact-specific message.
                If CreateByXML <> 0 Then
                    CPEx.SetError(CreateByXML, "Error in ApiContact.CreateByXML for contact: " & mApiContactTemp.Name, True, "")
                Else
                    CPEx.SetLogs(Base.UIBase.CPLogLevelType.Debug, "Contact was successfully created: " & mApiContactTemp.Name, "Create contact")
                End If
            End If
        Catch ex As Exception
            CPEx.CopyError(ex, True)
        Finally
            ' Unlike the other methods, the clone is copied to mCPEx and the log is written on
            ' every call, success included.
            mCPEx.CopyError(CPEx, False)
            mCPEx.WriteLogs(False)
            CPEx = Nothing
            aryXML = Nothing
            mApiContact = Nothing
            mApiContactTemp = Nothing
        End Try

    End Function

#End Region


End Class

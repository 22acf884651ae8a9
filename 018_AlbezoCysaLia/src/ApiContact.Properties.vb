' Loads and deletes contact records for an API layer by wrapping the business-layer ContactEntity,
' and exposes extra contact fields as properties backed by the shared mCPVars store. GetContact
' fetches an entity by its id string, copies each field onto this same instance and records the
' outcome in ContactExists. DeleteContact fetches, marks and saves an entity and reports the
' outcome as an integer code. Both methods collect errors on a clone of mCPEx, copy them back onto
' mCPEx in their Finally block and write logs there, so callers read failures from the instance's
' error object.
Imports Albezo.BusinessServices
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.Base.BusinessBase

Partial Public Class ApiContact
    Inherits APIBase

    ''' <summary>
    ''' XML skeleton of a contact with one empty element per field. Reference-style fields
    ''' (customer, countries, provinces, codes, types, work locations) nest id, name and
    ''' alternatename, and some also have userdefinedid. Only bypassmetadatacheck ("checkall") and
    ''' availabletoall ("true") carry preset values.
    ''' </summary>
    Private _ContactXMLTemplate As String = _
        "<root>" & _
        "<contact>" & _
        "<bypassmetadatacheck>checkall</bypassmetadatacheck>" & _
        "<createdbyid /><updatedbyid /><contactid />" & _
        "<name /><firstname /><lastname /><middlename /><nickname />" & _
        "<customer><id /><name /><alternatename /><userdefinedid /></customer>" & _
        "<anniversary/>" & _
        "<assistantname /><assistantphone />" & _
        "<availabletoall>true</availabletoall>" & _
        "<birthday/>" & _
        "<businessaddress /><businessaddressline2 /><businessaddressline3 /><businesscity />" & _
        "<businesscountry><id /><name /><alternatename /></businesscountry>" & _
        "<businessfax /><businessphone /><businessphone2 /><businesspostal />" & _
        "<businessprovince><id /><name /><alternatename /></businessprovince>" & _
        "<businessworklocationgroup><id /><name /><alternatename /><userdefinedid /></businessworklocationgroup>" & _
        "<businessworklocation><id /><name /><alternatename /><userdefinedid /></businessworklocation>" & _
        "<carphone/>" & _
        "<contactcode1><id /><name /><alternatename /></contactcode1>" & _
        "<contactcode2><id /><name /><alternatename /></contactcode2>" & _
        "<contactcode3><id /><name /><alternatename /></contactcode3>" & _
        "<contacttext1 /><contacttext2 /><contacttext3 />" & _
        "<contacttype><id /><name /><alternatename /></contacttype>" & _
        "<department />" & _
        "<description />" & _
        "<email1 /><email2 /><email3 />" & _
        "<history /><historyupdates />" & _
        "<homeaddress /><homeaddressline2/><homeaddressline3 /><homecity />" & _
        "<homecountry><id /><name /><alternatename /></homecountry>" & _
        "<homefax /><homephone /><homephone2 /><homepostal />" & _
        "<homeprovince><id /><name /><alternatename /></homeprovince>" & _
        "<homeworklocationgroup><id /><name /><alternatename /><userdefinedid /></homeworklocationgroup>" & _
        "<homeworklocation><id /><name /><alternatename /><userdefinedid /></homeworklocation>" & _
        "<managername /><managerphone />" & _
        "<mobilephone />" & _
        "<office />" & _
        "<otheraddress /><otheraddressline2/><otheraddressline3 /><othercity />" & _
        "<othercountry><id /><name /><alternatename /></othercountry>" & _
        "<otherfax /><otherphone /><otherpostal />" & _
        "<otherprovince><id /><name /><alternatename /></otherprovince>" & _
        "<otherworklocationgroup><id/><name/><alternatename/><userdefinedid/></otherworklocationgroup>" & _
        "<otherworklocation><id /><name /><alternatename /><userdefinedid /></otherworklocation>" & _
        "<pager />" & _
        "<prefix />" & _
        "<primaryphone />" & _
        "<profession />" & _
        "<reference />" & _
        "<spousename/>" & _
        "<suffix />" & _
        "<title />" & _
        "<webaddress />" & _
        "</contact>" & _
        "</root>"

    ''' <summary>
    ''' Construction hands setup to initial(), so it runs before any property below reads or writes
    ''' mCPVars.
    ''' </summary>
    Public Sub New()
        initial()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Each string property in this region stores its value in mCPVars under its own name, tagged
    ''' DbType.String, with empty extra arguments and False; the getter converts the stored object
    ''' back with CStr.
    ''' </summary>
    Public Property NickName() As String
        Get
            Return CStr(mCPVars.GetProperty("NickName"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("NickName", DbType.String, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Stored as DbType.Boolean; if the stored object is Nothing, CBool gives False.
    ''' </summary>
    Public Property AvailableToAll() As Boolean
        Get
            Return CBool(mCPVars.GetProperty("AvailableToAll"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AvailableToAll", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' GetContact sets this False before it loads and True only after every field has been copied,
    ''' so it tells whether the last load completed.
    ''' </summary>
    Public Property ContactExists() As Boolean
        Get
            Return CBool(mCPVars.GetProperty("ContactExists"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("ContactExists", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Identity-valued fields use the SetProperty overload without a DbType, and the getter casts
    ''' the stored object back to Identity; ContactCode2 and ContactCode3 below follow the same
    ''' pattern.
    ''' </summary>
    Public Property ContactCode1() As Identity
        Get
            Return CType(mCPVars.GetProperty("ContactCode1"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("ContactCode1", value, "", "")
        End Set
    End Property

    Public Property ContactCode2() As Identity
        Get
            Return CType(mCPVars.GetProperty("ContactCode2"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("ContactCode2", value, "", "")
        End Set
    End Property

    Public Property ContactCode3() As Identity
        Get
            Return CType(mCPVars.GetProperty("ContactCode3"), Identity)
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("ContactCode3", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Free-text fields, stored as strings like NickName; GetContact fills them from the entity's
    ''' matching columns.
    ''' </summary>
    Public Property ContactText1() As String
        Get
            Return CStr(mCPVars.GetProperty("ContactText1"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("ContactText1", DbType.String, value, "", "", False)
        End Set
    End Property

    Public Property ContactText2() As String
        Get
            Return CStr(mCPVars.GetProperty("ContactText2"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("ContactText2", DbType.String, value, "", "", False)
        End Set
    End Property

    Public Property ContactText3() As String
        Get
            Return CStr(mCPVars.GetProperty("ContactText3"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("ContactText3", DbType.String, value, "", "", False)
        End Set
    End Property
#End Region

#Region "Get Contact"
    ''' <summary>
    ''' Returns this instance on every path, including failures, because the Finally block assigns
    ''' Me; callers must check ContactExists or the error state on mCPEx to tell a loaded contact
    ''' from a failed lookup.
    ''' </summary>
    Public Function GetContact(ByVal sContactId As String) As ApiContact
        Dim aeEx As ApiException
        ' Errors are gathered on a clone and copied to mCPEx only in Finally; the clone records
        ' this method's stack frame as its source.
        aeEx = mCPEx.Clone()
        aeEx.SetSource(New System.Diagnostics.StackFrame())

        Dim c As New ApiContact
        Dim apiLookup As New ApiLookup
        apiLookup.CPConnection = mCPCon
        c = Nothing

        Try
            ' The global context is set up before any validation or business-layer call in this
            ' block.
            InitializeGlobalContext()
            ' Reset first so a failed load cannot leave a True value from an earlier call on the
            ' same instance.
            Me.ContactExists = False

            ' An id that fails IsValidId records error -7 naming the parameter and skips the
            ' fetch; the Finally block then publishes it.
            If Not COMUtility.IsValidId(sContactId, False) Then
                aeEx.SetError(-7, "[sContactId]", True, "")
                Exit Try
            ElseIf Not validateConnection() Then
                Exit Try
            End If

            Dim contact As BusinessServices.Contact.ContactEntity
            ' A missing record comes back as a DataPortalException wrapping
            ' RecordNotFoundException, which the first Catch turns into error -10.
            contact = BusinessServices.Contact.ContactEntity.GetContact(New Guid(sContactId))
            ' Customer is assigned without a presence check, unlike the optional references below.
            Me.Customer = New Identity(contact.CustomerId.ToString, contact.CustomerId.Name, contact.CustomerId.AlternateName)
            Me.ContactId = contact.ContactId.ToString
            Me.Prefix = COMUtility.DBNull2Nothing(contact.Prefix)
            Me.FirstName = COMUtility.DBNull2Nothing(contact.FirstName)
            Me.MiddleName = COMUtility.DBNull2Nothing(contact.MiddleName)
            Me.LastName = COMUtility.DBNull2Nothing(contact.LastName)
            Me.Name = COMUtility.DBNull2Nothing(contact.Name)
            Me.Suffix = COMUtility.DBNull2Nothing(contact.Suffix)
            ' Optional references are assigned only when the value is not DBNull or Nothing;
            ' otherwise the property keeps whatever it held before, since this instance is reused
            ' rather than replaced.
            If COMUtility.DBNull2Nothing(CObj(contact.ContactType)) IsNot Nothing Then
                Me.ContactType = New Identity(contact.ContactType.ToString, contact.ContactType.Name)
            End If
            Me.Description = COMUtility.DBNull2Nothing(contact.Description)
            Me.Title = COMUtility.DBNull2Nothing(contact.Title)
            Me.Department = COMUtility.DBNull2Nothing(contact.Department)
            Me.Office = COMUtility.DBNull2Nothing(contact.Office)
            Me.Profession = COMUtility.DBNull2Nothing(contact.Profession)
            Me.ManagerName = COMUtility.DBNull2Nothing(contact.ManagerName)
            Me.AssistantName = COMUtility.DBNull2Nothing(contact.AssistantName)
            Me.SpouseName = COMUtility.DBNull2Nothing(contact.SpouseName)
            ' Only the date part is kept; for example, a stored birthday of 1980-05-17 14:30
            ' becomes 1980-05-17 00:00.
            Me.Birthday = COMUtility.DBNull2Nothing(contact.Birthday.Date)
            Me.Anniversary = COMUtility.DBNull2Nothing(contact.Anniversary.Date)
            Me.BusinessAddress = COMUtility.DBNull2Nothing(contact.BusinessAddress)
            Me.BusinessAddressLine2 = COMUtility.DBNull2Nothing(contact.BusinessAddressLine2)
            Me.BusinessAddressLine3 = COMUtility.DBNull2Nothing(contact.BusinessAddressLine3)
            Me.BusinessCity = COMUtility.DBNull2Nothing(contact.BusinessCity)
            If COMUtility.DBNull2Nothing(CObj(contact.BusinessProvince)) IsNot Nothing Then
                Me.BusinessProvince = New Identity(contact.BusinessProvince.ToString, contact.BusinessProvince.Name)
            End If
            If COMUtility.DBNull2Nothing(CObj(contact.BusinessCountry)) IsNot Nothing Then
                Me.BusinessCountry = New Identity(contact.BusinessCountry.ToString, contact.BusinessCountry.Name)
            End If
            Me.BusinessPostal = COMUtility.DBNull2Nothing(contact.BusinessPostal)
            Me.HomeAddress = COMUtility.DBNull2Nothing(contact.HomeAddress)
            Me.HomeAddressLine2 = COMUtility.DBNull2Nothing(contact.HomeAddressLine2)
            Me.HomeAddressLine3 = COMUtility.DBNull2Nothing(contact.HomeAddressLine3)
            Me.HomeCity = COMUtility.DBNull2Nothing(contact.HomeCity)
            If COMUtility.DBNull2Nothing(CObj(contact.HomeProvince)) IsNot Nothing Then
                Me.HomeProvince = New Identity(contact.HomeProvince.ToString, contact.HomeProvince.Name)
            End If
            If COMUtility.DBNull2Nothing(CObj(contact.HomeCountry)) IsNot Nothing Then
                Me.HomeCountry = New Identity(contact.HomeCountry.ToString, contact.HomeCountry.Name)
            End If
            Me.HomePostal = COMUtility.DBNull2Nothing(contact.HomePostal)
            Me.OtherAddress = COMUtility.DBNull2Nothing(contact.OtherAddress)
            Me.OtherAddressLine2 = COMUtility.DBNull2Nothing(contact.OtherAddressLine2)
            Me.OtherAddressLine3 = COMUtility.DBNull2Nothing(contact.OtherAddressLine3)
            Me.OtherCity = COMUtility.DBNull2Nothing(contact.OtherCity)
            If COMUtility.DBNull2Nothing(CObj(contact.OtherProvince)) IsNot Nothing Then
                Me.OtherProvince = New Identity(contact.OtherProvince.ToString, contact.OtherProvince.Name)
            End If
            If COMUtility.DBNull2Nothing(CObj(contact.OtherCountry)) IsNot Nothing Then
                Me.OtherCountry = New Identity(contact.OtherCountry.ToString, contact.OtherCountry.Name)
            End If
            Me.OtherPostal = COMUtility.DBNull2Nothing(contact.OtherPostal)
            Me.AssistantPhone = COMUtility.DBNull2Nothing(contact.AssistantPhone)
            Me.BusinessPhone = COMUtility.DBNull2Nothing(contact.BusinessPhone)
            Me.BusinessPhone2 = COMUtility.DBNull2Nothing(contact.BusinessPhone2)
            Me.BusinessFax = COMUtility.DBNull2Nothing(contact.BusinessFax)
            Me.CarPhone = COMUtility.DBNull2Nothing(contact.CarPhone)
            Me.HomePhone = COMUtility.DBNull2Nothing(contact.HomePhone)
            Me.HomePhone2 = COMUtility.DBNull2Nothing(contact.HomePhone2)
            Me.HomeFax = COMUtility.DBNull2Nothing(contact.HomeFax)
            Me.ManagerPhone = COMUtility.DBNull2Nothing(contact.ManagerPhone)
            Me.MobilePhone = COMUtility.DBNull2Nothing(contact.MobilePhone)
            Me.OtherPhone = COMUtility.DBNull2Nothing(contact.OtherPhone)
            Me.OtherFax = COMUtility.DBNull2Nothing(contact.OtherFax)
            Me.Pager = COMUtility.DBNull2Nothing(contact.Pager)
            Me.PrimaryPhone = COMUtility.DBNull2Nothing(contact.PrimaryPhone)
            Me.Email1 = COMUtility.DBNull2Nothing(contact.Email1)
            Me.Email2 = COMUtility.DBNull2Nothing(contact.Email2)
            Me.Email3 = COMUtility.DBNull2Nothing(contact.Email3)
            Me.WebAddress = COMUtility.DBNull2Nothing(contact.WebAddress)
            Me.NickName = COMUtility.DBNull2Nothing(contact.NickName)
            Me.ContactText1 = COMUtility.DBNull2Nothing(contact.ContactText1)
            Me.ContactText2 = COMUtility.DBNull2Nothing(contact.ContactText2)
            Me.ContactText3 = COMUtility.DBNull2Nothing(contact.ContactText3)
            If COMUtility.DBNull2Nothing(CObj(contact.ContactCode1)) IsNot Nothing Then
                Me.ContactCode1 = New Identity(contact.ContactCode1.ToString, contact.ContactCode1.Name)
                ' A code whose id string equals NULLGUID is given an empty Id, so callers see ""
                ' instead of an all-zero identifier; ContactCode2 and ContactCode3 are handled the
                ' same way.
                If Me.ContactCode1.Id = NULLGUID Then
                    Me.ContactCode1.Id = ""
                End If
            End If
            If COMUtility.DBNull2Nothing(CObj(contact.ContactCode2)) IsNot Nothing Then
                Me.ContactCode2 = New Identity(contact.ContactCode2.ToString, contact.ContactCode2.Name)
                If Me.ContactCode2.Id = NULLGUID Then
                    Me.ContactCode2.Id = ""
                End If
            End If
            If COMUtility.DBNull2Nothing(CObj(contact.ContactCode3)) IsNot Nothing Then
                Me.ContactCode3 = New Identity(contact.ContactCode3.ToString, contact.ContactCode3.Name)
                If Me.ContactCode3.Id = NULLGUID Then
                    Me.ContactCode3.Id = ""
                End If
            End If
            ' IIf returns Object, so CBool turns the result back into a Boolean before it is
            ' stored.
            Me.AvailableToAll = CBool(IIf(contact.AvailableToAll, True, False))
            Me.Reference = CBool(IIf(contact.CustomerReference, True, False))
            ' History is loaded by a separate call using the original id string and kept in
            ' msHistory.
            msHistory = GetContactHistory(sContactId)
            ' The creator signature is built only when the creator id is present, and it carries
            ' the date part of CreatedOn; UpdatedBy below follows the same rule with UpdatedOn.
            If COMUtility.DBNull2Nothing(contact.CreatedBy.Id) IsNot Nothing Then
                Me.CreatedBy = New Signature(contact.CreatedBy.Id.ToString, contact.CreatedBy.Name, contact.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(contact.CreatedOn.Date))
            End If
            If COMUtility.DBNull2Nothing(CObj(contact.UpdatedBy.Id)) IsNot Nothing Then
                Me.UpdatedBy = New Signature(contact.UpdatedBy.Id.ToString, contact.UpdatedBy.Name, contact.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(contact.UpdatedOn.Date))
            End If
            ' Work-location identities are always assigned, with no presence check and no NULLGUID
            ' blanking, unlike the contact codes.
            Me.HomeWorkLocationGroup = New Identity(contact.HomeWorkLocationGroupId.ToString, contact.HomeWorkLocationGroupId.Name)
            Me.HomeWorkLocation = New Identity(contact.HomeWorkLocationId.ToString, contact.HomeWorkLocationId.Name)
            Me.BusinessWorkLocationGroup = New Identity(contact.BusinessWorkLocationGroupId.ToString, contact.BusinessWorkLocationGroupId.Name)
            Me.BusinessWorkLocation = New Identity(contact.BusinessWorkLocationId.ToString, contact.BusinessWorkLocationId.Name)
            Me.OtherWorkLocationGroup = New Identity(contact.OtherWorkLocationGroupId.ToString, contact.OtherWorkLocationGroupId.Name)
            Me.OtherWorkLocation = New Identity(contact.OtherWorkLocationId.ToString, contact.OtherWorkLocationId.Name)
            ' Reached only when every assignment above succeeded; any exception skips this line
            ' and leaves ContactExists False.
            Me.ContactExists = True
            GetContact = Me
            Exit Try
        Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is BO.RecordNotFoundException
            aeEx.SetError(-10, ex.BusinessException.Message, False, "")
            Exit Try
        Catch ex As Csla.DataPortalException
            ' Other data-portal failures and any remaining exception are copied onto the clone;
            ' the two handlers differ only in the Boolean passed to CopyError.
            aeEx.CopyError(ex, False)
            Exit Try
        Catch ex As Exception
            aeEx.CopyError(ex, True)
            Exit Try
        Finally
            ' Errors move to mCPEx only when the clone actually holds one, so a successful call
            ' leaves mCPEx as it was; logs are written at the same point.
            If aeEx.HasError() Then
                mCPEx.CopyError(aeEx, False)
                aeEx.WriteLogs(False)
            End If
            aeEx = Nothing
            GetContact = Me
        End Try
    End Function
#End Region

#Region "Delete Contact"
    ''' <summary>
    ''' Returns 0 after a successful save, -1300 when the entity does not allow deletion, -10 when
    ''' the record is not found and -1 for other caught failures; error details are placed on mCPEx.
    ''' </summary>
    Public Function DeleteContact(ByVal contactId As String) As Integer
        Dim iRetVal As Integer
        Dim aeEx As ApiException
        aeEx = mCPEx.Clone()
        aeEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            InitializeGlobalContext()
            If Not COMUtility.IsValidId(contactId, False) Then
                aeEx.SetError(-7, "[contactId]", True, "")
            End If
            If Not validateConnection() Then
                ' A failed connection check records error -8 and skips the fetch and delete.
                aeEx.SetError(-8, "", True, "")
                Exit Try
            End If

            ' The entity is fetched first so that marking it for deletion and saving it run
            ' through the business object's own rules.
            Dim contact As BusinessServices.Contact.ContactEntity = BusinessServices.Contact.ContactEntity.GetContact(New Guid(contactId))
            ' Under CSLA, Delete only marks the object as deleted; nothing is removed until Save
            ' runs, and the IsDeleteAllowed check below is made after marking.
            contact.Delete()
            If contact.IsDeleteAllowed Then
                Try
                    ' Save commits the deletion; an exception from it is caught here and copied
                    ' onto the clone, so it does not reach the outer handlers.
                    contact.Save()
                    iRetVal = 0
                    Exit Try
                Catch ex As Exception
                    aeEx.CopyError(ex, True)
                    Exit Try
                End Try
            Else
                ' A refused deletion gets a fixed code and message rather than an exception, so it
                ' reaches the Finally block as an ordinary error.
                iRetVal = -1300
                aeEx.SetError(iRetVal, "Delete Contact failed.", False, "")
                Exit Try
            End If
        Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is BO.RecordNotFoundException
            aeEx.SetError(-10, ex.BusinessException.Message, False, "")
            iRetVal = -10
            Exit Try
        Catch ex As Csla.DataPortalException
            aeEx.CopyError(ex, False)
            iRetVal = -1
            Exit Try
        Catch ex As Exception
            aeEx.CopyError(ex, True)
            iRetVal = -1
            Exit Try
        Finally
            ' The returned code and the error on mCPEx are set separately, so callers should check
            ' both; logging happens only when an error was recorded.
            If aeEx.HasError() Then
                mCPEx.CopyError(aeEx, False)
                aeEx.WriteLogs(False)
            End If
            aeEx = Nothing
        End Try
        Return iRetVal
    End Function
#End Region

End Class

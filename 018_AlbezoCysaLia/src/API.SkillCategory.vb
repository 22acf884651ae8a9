' Manages rows of the SkillCategory table through a COM-visible object whose properties hold one
' category and whose methods add, update, list and load categories. Add and Update validate with
' ValidateCategory, take the connection's user as signer when no valid one is set, and pass
' positional parameters through LegacyInterface.Utility.Main. Each data method works on a clone of
' mCPEx and copies it back in Finally, so errors surface in mCPEx and the log rather than as
' exceptions. Reads skip rows whose Deleted flag is set.
Option Strict Off

Imports System.Runtime.InteropServices

Imports Albezo.LegacyInterface
Imports Albezo.CommonServices
Imports System.Runtime.Serialization
Imports Albezo.Base.BusinessBase

''' <summary>
''' AutoDual builds the COM interface from the public members; the fixed GUID keeps the COM class
''' identity stable.
''' </summary>
<ClassInterfaceAttribute(ClassInterfaceType.AutoDual), _
GuidAttribute(ApiSkillCategory.ClassId)> _
Public Class ApiSkillCategory
    Inherits APIBase

    Friend Const ClassId As String = "1CDA256D-00A1-49D8-B4CD-8C8EC402FBFD"


    Private msSkillCategoryId As String
    Private msName As String
    Private mdDescription As String

    Private myCPConnection As ApiConnection

    ''' <summary>
    ''' Signatures for the audit columns; they are taken from the instance whose method is called,
    ''' not from the category passed in.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    Private Const _mVersion As String = "15.00"

    Public Property SkillCategoryId() As String
        Get
            SkillCategoryId = msSkillCategoryId
        End Get
        Set(ByVal Value As String)
            msSkillCategoryId = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    ' Max length 255
    Public Property Description() As String
        Get
            Description = mdDescription
        End Get
        Set(ByVal Value As String)
            mdDescription = Value
        End Set
    End Property


    ''' <summary>
    ''' Validates oSkillCategory, makes a new GUID-based Code and inserts the row with Deleted 0.
    ''' Returns an empty string if validation fails; once the id exists it is returned even when the
    ''' insert throws, with the error left in mCPEx.
    ''' </summary>
    Public Function Add(ByRef oSkillCategory As ApiSkillCategory) As String
        Dim oUtil As New LegacyInterface.Utility.Main
        Dim sSQL As String = ""
        Dim iRetVal As Integer
        Dim sSkillCategoryId As String = ""

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Try
            validateConnection()

            ' A creator without a valid id is replaced by the connection's user; CreatedOn itself
            ' comes from GetDate() on the server, not from ActionDate.
            If Not IsValidId(_CreatedBy.ActionPerson.Id) Then
                _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _CreatedBy.ActionDate = Today

            If Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            iRetVal = ValidateCategory(oSkillCategory)
            If iRetVal <> 0 Then
                oEx.SetError(iRetVal, "Validation failed.", True)
                ' The early Return still runs Finally, which passes the validation error to mCPEx
                ' and the log.
                Return sSkillCategoryId
            End If

            sSkillCategoryId = Guid2String(Guid.NewGuid)

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = " INSERT INTO SkillCategory (Code, Name, Description, CreatedOn, CreatedBy, UpdatedOn, UpdatedBy, Deleted) VALUES (?, ?, ?, GetDate(), ?, Getdate(), ?, 0)"

            ' The arrays follow the ? placeholders one for one, so a column added to the statement
            ' needs its array in the matching position; Name and Description carry their text
            ' length in the fourth slot.
            With oSkillCategory
                oExec.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New String() {"Code", CStr(72), CStr(1), CStr(0), sSkillCategoryId}, _
                    New String() {"Name", CStr(200), CStr(1), CStr(Len(.Name)), .Name}, _
                    New String() {"Description", CStr(200), CStr(1), CStr(Len(.Description)), .Description}, _
                    New String() {"CreatedBy", CStr(72), CStr(1), CStr(0), _CreatedBy.ActionPerson.Id}, _
                    New String() {"UpdatedBy", CStr(72), CStr(1), CStr(0), _UpdatedBy.ActionPerson.Id})
            End With


        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return sSkillCategoryId

    End Function

    ''' <summary>
    ''' Overwrites Name, Description and the update stamp for the row whose Code equals
    ''' oSkillCategory.SkillCategoryId. When validation fails, its code is returned and no SQL runs.
    ''' </summary>
    Public Function Update(ByRef oSkillCategory As ApiSkillCategory) As Integer
        Dim oUtil As New LegacyInterface.Utility.Main
        Dim sSQL As String = ""
        Dim iRetVal As Integer

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Try
            validateConnection()

            If Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            iRetVal = ValidateCategory(oSkillCategory)
            If iRetVal <> 0 Then
                oEx.SetError(iRetVal, "Validation failed.", True)
                Return iRetVal
            End If

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = "UPDATE SkillCategory SET Name=?, Description=?, UpdatedOn=Getdate(), UpdatedBy=? WHERE Code=?"

            With oSkillCategory
                If Not IsValidId(.SkillCategoryId) Then
                    iRetVal = -601
                    oEx.SetError(iRetVal, "SkillCategoryId is not valid", True)
                End If

                oExec.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New String() {"Name", CStr(200), CStr(1), CStr(Len(.Name)), .Name}, _
                    New String() {"Description", CStr(200), CStr(1), CStr(Len(.Description)), .Description}, _
                    New String() {"UpdatedBy", CStr(72), CStr(1), CStr(0), _UpdatedBy.ActionPerson.Id}, _
                    New String() {"Code", CStr(72), CStr(1), CStr(0), .SkillCategoryId})

            End With

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return iRetVal
    End Function

    ''' <summary>
    ''' Returns every non-deleted category as Code and Name, ordered by Name, in a table named
    ''' NewTable, or Nothing if anything throws; NOLOCK can include rows from uncommitted writes.
    ''' </summary>
    Public Function GetSkillCategories() As DataSet
        Dim oUtil As New LegacyInterface.Utility.Main
        Dim oRs As ADODB.Recordset
        Dim sSQL As String = ""

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Try
            validateConnection()

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = "SELECT Code, Name FROM SkillCategory WITH (NOLOCK) " & _
                    " WHERE Deleted=0 ORDER BY Name"

            oRs = oExec.Execute(mCPCon.ADOConnectionString, sSQL)
            GetSkillCategories = COMUtility.Recordset2DataSet(oRs, "NewTable")

        Catch ex As Exception
            GetSkillCategories = Nothing
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills a new ApiSkillCategory from the matching non-deleted row. With no match its properties
    ''' stay unset, so SkillCategoryId tells a found category from a missing one.
    ''' </summary>
    Public Function GetSkillCategory(ByRef sSkillCategoryId As String) As ApiSkillCategory
        Dim oSkillCategory As New ApiSkillCategory
        Dim oUtil As New LegacyInterface.Utility.Main
        Dim oRs As ADODB.Recordset
        Dim sSQL As String
        Dim iRetVal As Integer

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Try
            validateConnection()

            If Not IsValidId(sSkillCategoryId) Then
                iRetVal = -601
                oEx.SetError(iRetVal, "SkillCategoryId is not valid", True)
            End If

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = "SELECT Name, Description FROM SkillCategory WITH (NOLOCK) " & _
                    " WHERE Deleted=0 AND Code=?"

            oRs = oExec.Execute(mCPCon.ADOConnectionString, sSQL, New String() _
                {"SkillCategoryCode", CStr(72), CStr(1), CStr(0), sSkillCategoryId})

            If Not oRs.EOF Then
                oSkillCategory.SkillCategoryId = sSkillCategoryId
                oSkillCategory.Name = oRs.Fields("Name").Value
                oSkillCategory.Description = oRs.Fields("Description").Value
            End If


        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' Closes only a recordset that exists and is open; oRs stays Nothing when Execute
            ' throws.
            If oRs IsNot Nothing AndAlso oRs.State <> ADODB.ObjectStateEnum.adStateClosed Then
                oRs.Close()
            End If
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return oSkillCategory
    End Function

    ''' <summary>
    ''' Sets up the exception holder and, through initial, the signatures that Add and Update read
    ''' at once.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    ''' <summary>
    ''' Returns 0 or a negative code; categories have no parent to check, so only -604, -605 and
    ''' -606 occur. Later failures overwrite earlier ones: an empty Name with a 300-character
    ''' Description gives -606.
    ''' </summary>
    Private Function ValidateCategory(ByRef oSkillCategory As ApiSkillCategory) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Dim iRetVal As Integer = 0

        Try
            With oSkillCategory
                If Len(.Name) = 0 Then
                    iRetVal = -604
                    oEx.SetError(iRetVal)
                End If
                If Len(.Name) > 255 Then
                    iRetVal = -605
                    oEx.SetError(iRetVal)
                End If
                If Len(.Description) > 255 Then
                    iRetVal = -606
                    oEx.SetError(iRetVal)
                End If
            End With

            ValidateCategory = iRetVal
        Catch ex As Exception
            ValidateCategory = iRetVal
            oEx.CopyError(ex, True)
        Finally
            ' A passing validation leaves mCPEx untouched; only failures are copied and logged.
            If oEx.HasError Then
                mCPEx.CopyError(oEx, False)
                oEx.WriteLogs()
            End If
            oEx = Nothing
        End Try
    End Function

    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx = New ApiException
        _CreatedBy = New Signature
        _UpdatedBy = New Signature
    End Sub


    ''' <summary>
    ''' Because deserialization skips New, the signatures are created here and Nothing strings
    ''' become empty, so later writes and property reads find values in place.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)

        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature
        End If

        If Me.Description Is Nothing Then
            Me.Description = String.Empty
        End If
        If Me.Name Is Nothing Then
            Me.Name = String.Empty
        End If
        If Me.SkillCategoryId Is Nothing Then
            Me.SkillCategoryId = String.Empty
        End If

    End Sub

End Class

' Adds, updates and reads skill competency rows in the SkillCompetency table. It runs
' parameterized SQL through the legacy Utility.Main helper against the connection string of
' mCPCon. Each data method clones the shared mCPEx, records validation or runtime errors on the
' clone, and in Finally copies it back to mCPEx and writes logs, so callers read failures from
' mCPEx rather than catching exceptions. Add and Update fill unset audit signatures with the
' connected user and run ValidateCompetency before writing. Both reads skip rows flagged Deleted.
#Region " Imports "

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports Albezo.Base.BusinessBase
Imports System.Runtime.Serialization

#End Region

<Guid("5820EE9B-600B-4740-9148-04A3FD7C7108"), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ApiSkillCompetency
    Inherits APIBase
#Region " Apply OnDeserialized to all serializable classes in namespace "
    ''' <summary>
    ''' Runs after deserialization. Fields not restored from the stream come back as Nothing, so the
    ''' signatures are recreated and each string property is set to an empty string. This keeps
    ''' later member access such as _CreatedBy.ActionPerson.Id from hitting a null reference.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature()
        End If

        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature()
        End If

        If Description Is Nothing Then
            Description = String.Empty
        End If
        If Name Is Nothing Then
            Name = String.Empty
        End If
        If SkillCategoryId Is Nothing Then
            SkillCategoryId = String.Empty
        End If
        If SkillCompetencyId Is Nothing Then
            SkillCompetencyId = String.Empty
        End If
        If SkillId Is Nothing Then
            SkillId = String.Empty
        End If
    End Sub
#End Region

#Region " Constants "
    ''' <summary>
    ''' Same value as the Guid attribute on the class.
    ''' </summary>
    Friend Const ClassId As String = "5820EE9B-600B-4740-9148-04A3FD7C7108"
#End Region

#Region " Properties "

    Public Property SkillCompetencyId() As String
        Get
            Return msSkillCompetencyId
        End Get
        Set(ByVal Value As String)
            msSkillCompetencyId = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return mdDescription
        End Get
        Set(ByVal Value As String)
            mdDescription = Value
        End Set
    End Property

    Public Property SkillCategoryId() As String
        Get
            Return msSkillCategoryId
        End Get
        Set(ByVal Value As String)
            msSkillCategoryId = Value
        End Set
    End Property

    Public Property SkillId() As String
        Get
            Return msSkillId
        End Get
        Set(ByVal Value As String)
            msSkillId = Value
        End Set
    End Property

#Region " Private Members "
    Private msSkillCompetencyId As String      ' -> SkillCompetency.Code
    Private msName As String                   ' -> SkillCompetency.Name
    Private mdDescription As String            ' -> SkillCompetency.Description
    Private msSkillCategoryId As String        ' -> SkillCompetency.SkillCategoryCode
    Private msSkillId As String                ' -> SkillCompetency.SkillCode
    Private myCPConnection As ApiConnection

    ''' <summary>
    ''' Add and Update read these audit signatures from the instance the method is called on, not
    ''' from the argument record. When the person Id is not valid, they fill it with the connected
    ''' user.
    ''' </summary>
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature

    Private _Deleted As Boolean
    Private Const _mVersion As String = "15.00"
#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Inserts oSkillCompetency as a new row and returns its generated code. It returns an empty
    ''' string when validation fails.
    ''' </summary>
    Public Function Add( _
        ByRef oSkillCompetency As ApiSkillCompetency _
         ) As String

        Dim oUtility As New Albezo.LegacyInterface.Utility.Main
        Dim sSQL As String = ""
        Dim iError As Integer = 0
        Dim sCompetencyCode As String = ""
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            validateConnection()

            If Not IsValidId(_CreatedBy.ActionPerson.Id) Then
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If
            ' Only ActionPerson.Id reaches the SQL; the stored timestamps come from the server's
            ' GetDate(), not from this date.
            _CreatedBy.ActionDate = Today

            If Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            'Validate Request
            iError = ValidateCompetency(oSkillCompetency)
            ' Any nonzero code converts to True in VB, so every validation error stops before a
            ' code is generated.
            If iError Then
                oEx.SetError(iError, "Validation failed.", True)
                Return sCompetencyCode
            End If

            ' The code is set before the insert runs, so if Execute throws, this value is still
            ' returned. Callers need to check mCPEx rather than rely on a non-empty result.
            sCompetencyCode = COMUtility.Guid2String(System.Guid.NewGuid)
            oUtility = New Albezo.LegacyInterface.Utility.Main

            ' The placeholders are filled in the order of the parameter arrays below, so the
            ' arrays must stay in column order. Deleted starts at 0 so the readers in this class
            ' can see the row.
            sSQL = " INSERT INTO SkillCompetency (SkillCategoryCode, SkillCode, Code, Name, Description, CreatedOn, CreatedBy, UpdatedOn, UpdatedBy, Deleted) VALUES (" & _
                                                            "?,?,?,?,?,GetDate(),?,Getdate(),?,0)"
            With oSkillCompetency
                ' Each array holds name, ADO type, direction, size and value. GUID parameters pass
                ' size 0, while varchar sizes use the current text length.
                oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New String() _
                    {"SkillCategoryCode", adGUID, adParamInput, 0, .SkillCategoryId}, _
                    New String() _
                    {"SkillCode", adGUID, adParamInput, 0, .SkillId}, _
                    New String() _
                    {"Code", adGUID, adParamInput, 0, sCompetencyCode}, _
                    New String() _
                    {"Name", adVarChar, adParamInput, Len(.Name), .Name}, _
                    New String() _
                    {"Description", adVarChar, adParamInput, Len(.Description), .Description}, _
                    New String() _
                    {"CreatedBy", adGUID, adParamInput, 0, _CreatedBy.ActionPerson.Id}, _
                    New String() _
                    {"UpdatedBy", adGUID, adParamInput, 0, _UpdatedBy.ActionPerson.Id} _
                    )
            End With

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' Runs on success as well, copying the clone's state into the shared mCPEx that
            ' callers inspect.
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return sCompetencyCode

    End Function

    ''' <summary>
    ''' Rewrites Name, Description and the updater of the row whose Code equals SkillCompetencyId.
    ''' Category and skill are validated but never changed. Returns 0 on success, otherwise the last
    ''' error code set.
    ''' </summary>
    Public Function Update( _
        ByRef oSkillCompetency As ApiSkillCompetency _
            ) As Integer

        Dim oUtility As New Albezo.LegacyInterface.Utility.Main
        Dim sSQL As String = ""
        Dim iError As Integer = 0

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            validateConnection()

            If Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            'Validate Request
            iError = ValidateCompetency(oSkillCompetency)
            If iError Then
                oEx.SetError(iError, "Validation failed.", True)
                Return iError
            End If

            oUtility = New Albezo.LegacyInterface.Utility.Main
            sSQL = "UPDATE SkillCompetency SET Name=?, Description=?, UpdatedOn=GetDate(), UpdatedBy=? " & _
                "Where Code=?"
            With oSkillCompetency
                ' -603 becomes the return value, but the statement that follows still executes
                ' with the given Id.
                If Not IsValidId(.SkillCompetencyId) Then
                    iError = -603
                    oEx.SetError(iError, "SkillCompetencyId is not valid", True)
                End If
                oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New String() _
                    {"Name", adVarChar, adParamInput, Len(.Name), .Name}, _
                    New String() _
                    {"Description", adVarChar, adParamInput, Len(.Description), .Description}, _
                    New String() _
                    {"UpdatedBy", adGUID, adParamInput, 0, _UpdatedBy.ActionPerson.Id}, _
                    New String() _
                    {"SkillCompetencyCode", adGUID, adParamInput, 0, .SkillCompetencyId} _
                    )
            End With
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return iError

    End Function

    ''' <summary>
    ''' Returns the non-deleted competencies of one skill as a DataSet whose table "NewTable" holds
    ''' SkillCompetencyCode and Name, sorted by Name. Returns Nothing when an exception occurs.
    ''' </summary>
    Public Function GetSkillCompetencies(ByRef sSkillId As String) As DataSet

        Dim oUtility As New Albezo.LegacyInterface.Utility.Main
        Dim sSQL As String = ""
        Dim iError As Integer = 0
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            validateConnection()

            ' An invalid Id is recorded as -602 on the error object, and the query still runs.
            If Not IsValidId(sSkillId) Then
                iError = -602
                oEx.SetError(iError, "SkillId is not valid", True)
            End If

            oUtility = New Albezo.LegacyInterface.Utility.Main

            sSQL = "SELECT Code AS SkillCompetencyCode, Name FROM SkillCompetency WITH (NOLOCK) " & _
                    "WHERE Deleted=0 and SkillCode=? ORDER BY Name"
            GetSkillCompetencies = COMUtility.Recordset2DataSet( _
                oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                                    New String() {"SkillCode", adGUID, adParamInput, 0, sSkillId}), _
                                    "NewTable")

        Catch ex As Exception
            GetSkillCompetencies = Nothing
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one non-deleted competency by code. When no row matches, a fresh instance is
    ''' returned with its string properties still Nothing, which is how a miss shows.
    ''' </summary>
    Public Function GetSkillCompetency(ByRef sSkillCompetencyId As String) As ApiSkillCompetency

        GetSkillCompetency = New ApiSkillCompetency()

        Dim oUtility As New Albezo.LegacyInterface.Utility.Main
        Dim oSkillCategory As ADODB.Recordset
        Dim iError As Integer = 0
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)

        Try
            validateConnection()

            If Not IsValidId(sSkillCompetencyId) Then
                iError = -603
                oEx.SetError(iError, "SkillCompetencyId is not valid", True)
            End If

            oSkillCategory = _
                New Albezo.LegacyInterface.Utility.Main().Execute( _
                mCPCon.ADOConnectionString, _
                "SELECT SkillCategoryCode, SkillCode, Name, Description FROM SkillCompetency WITH (NOLOCK) " & _
                "WHERE Deleted=0 AND Code=?", _
                New String() {"SkillCompetencyCode", adGUID, adParamInput, 0, sSkillCompetencyId} _
                )
            If Not oSkillCategory.EOF Then
                GetSkillCompetency.SkillCategoryId = CStr(oSkillCategory.Fields("SkillCategoryCode").Value)
                GetSkillCompetency.SkillId = CStr(oSkillCategory.Fields("SkillCode").Value)
                ' Copied from the argument because the query does not select Code.
                GetSkillCompetency.SkillCompetencyId = sSkillCompetencyId
                GetSkillCompetency.Name = CStr(oSkillCategory.Fields("Name").Value)
                GetSkillCompetency.Description = CStr(oSkillCategory.Fields("Description").Value)
            End If
            oSkillCategory.Close()

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' Closes the recordset when an exception skipped the Close inside Try.
            If oSkillCategory IsNot Nothing AndAlso oSkillCategory.State <> ADODB.ObjectStateEnum.adStateClosed Then
                oSkillCategory.Close()
            End If
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' initial() resets mCPEx and creates blank signatures, so Add and Update can read
    ''' ActionPerson.Id without a null check.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    ''' <summary>
    ''' Checks run in order and each one overwrites iError, so the last failing check decides the
    ''' result. For example, an empty Name with an invalid SkillId returns -604, and a 300-character
    ''' Description would then turn it into -606. Returns 0 when all checks pass. The errors reach
    ''' mCPEx and the log only when the clone holds an error.
    ''' </summary>
    Private Function ValidateCompetency(ByRef oSkillCompetency As ApiSkillCompetency) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New System.Diagnostics.StackFrame)

        Dim iError As Integer = 0
        Try
            With oSkillCompetency
                If Not IsValidId(.SkillCategoryId) Then
                    iError = -601
                    oEx.SetError(iError)
                End If
                If Not IsValidId(.SkillId) Then
                    iError = -602
                    oEx.SetError(iError)
                End If
                ' Len counts characters, and both 0 and more than 255 fail, so a valid Name has 1
                ' to 255 characters.
                If Len(.Name) = 0 Then
                    iError = -604
                    oEx.SetError(iError)
                End If
                If Len(.Name) > 255 Then
                    iError = -605
                    oEx.SetError(iError)
                End If
                If Len(.Description) > 255 Then
                    iError = -606
                    oEx.SetError(iError)
                End If
            End With

            ValidateCompetency = iError

        Catch ex As Exception
            ValidateCompetency = iError
            oEx.CopyError(ex, True)
        Finally
            If oEx.HasError Then
                mCPEx.CopyError(oEx)
                oEx.WriteLogs()
            End If
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Called from New. Base initialization runs first, then this instance gets a fresh error
    ''' object and blank signatures.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx = New ApiException
        _CreatedBy = New Signature()
        _UpdatedBy = New Signature()
    End Sub
#End Region

End Class

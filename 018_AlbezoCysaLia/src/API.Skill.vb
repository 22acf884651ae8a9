' Reads and writes rows of the Skill table through a COM-visible object whose public properties
' hold one skill while Add, Update, GetSkill and GetSkills take or return other ApiSkill
' instances. Writes run ValidateSkill first, then send a parameterised statement through
' LegacyInterface.Utility.Main using the connection string held in mCPCon. Each of the four data
' methods clones mCPEx into a local ApiException, records problems there, and in Finally copies it
' back to mCPEx and writes logs, so callers learn of failures from mCPEx rather than from thrown
' exceptions. The two signature fields must exist before a write, which New and OnDeserialized see
' to.
Option Strict Off

Imports System.Runtime.InteropServices

Imports Albezo.LegacyInterface
Imports Albezo.CommonServices
Imports Albezo.Base.BusinessBase


''' <summary>
''' AutoDual exposes a COM interface built from the public members, and the fixed GUID keeps the COM
''' class identity the same from build to build.
''' </summary>
<ClassInterfaceAttribute(ClassInterfaceType.AutoDual), _
GuidAttribute(ApiSkill.ClassId)> _
Public Class ApiSkill
    Inherits APIBase

    Friend Const ClassId As String = "958D294B-6ED5-40AA-A146-72B8C6E4A17F"
    Private msSkillId As String
    Private msName As String
    Private mdDescription As String

    Private msSkillCategoryId As String

    Private myCPConnection As ApiConnection

    ''' <summary>
    ''' Audit signatures used by writes; they belong to the instance Add or Update is called on, not
    ''' to the skill passed in, and only ActionPerson.Id is sent to the database.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    Private Const _mVersion As String = "15.00"

    Public Property SkillId() As String
        Get
            SkillId = msSkillId
        End Get
        Set(ByVal Value As String)
            msSkillId = Value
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

    Public Property SkillCategoryId() As String
        Get
            SkillCategoryId = msSkillCategoryId
        End Get
        Set(ByVal Value As String)
            msSkillCategoryId = Value
        End Set
    End Property


    ''' <summary>
    ''' Validates oSkill, gives it a new GUID-based SkillCode and inserts it with Deleted set to 0.
    ''' Returns an empty string when validation fails, since no id has been made yet. Because the id
    ''' is generated before the insert, it is still returned when Execute throws, and the error is
    ''' then only in mCPEx.
    ''' </summary>
    Public Function Add(ByRef oSkill As ApiSkill) As String
        Dim oUtil As New LegacyInterface.Utility.Main
        Dim sSQL As String = ""
        Dim iRetVal As Integer
        Dim sSkillId As String = ""
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Try
            validateConnection()

            ' When no valid creator is set, the connection's user becomes the creator; the date is
            ' refreshed here, but the CreatedOn column is filled by the server's GetDate().
            If Not IsValidId(_CreatedBy.ActionPerson.Id) Then
                _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _CreatedBy.ActionDate = Today

            If Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If
            _UpdatedBy.ActionDate = Today

            iRetVal = ValidateSkill(oSkill)
            If iRetVal <> 0 Then
                oEx.SetError(iRetVal, "Validation failed.", True)
                ' Returning inside Try still runs Finally, so the validation code reaches mCPEx
                ' and the log.
                Return sSkillId
            End If

            sSkillId = Guid2String(Guid.NewGuid)

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = " INSERT INTO Skill (SkillCategoryCode, SkillCode, Name, Description, CreatedOn, CreatedBy, UpdatedOn, UpdatedBy, Deleted) " & _
                "VALUES (?,?,?,?,GetDate(),?,Getdate(),?,0)"

            ' Each string array fills one ? placeholder in the same order as the column list: a
            ' name, three numeric settings and the value, with the text length in the fourth slot
            ' for Name and Description. Reordering arrays without the columns would put values in
            ' the wrong columns.
            With oSkill
                oExec.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New String() {"SkillCategoryCode", CStr(72), CStr(1), CStr(0), .SkillCategoryId}, _
                    New String() {"SkillCode", CStr(72), CStr(1), CStr(0), sSkillId}, _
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

        Return sSkillId

    End Function

    ''' <summary>
    ''' Rewrites Name, Description and the update stamp of the row whose SkillCode equals
    ''' oSkill.SkillId, leaving the category and creator as stored. When ValidateSkill fails, its
    ''' code is returned before any SQL runs.
    ''' </summary>
    Public Function Update(ByRef oSkill As ApiSkill) As Integer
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

            iRetVal = ValidateSkill(oSkill)
            If iRetVal <> 0 Then
                oEx.SetError(iRetVal, "Validation failed.", True)
                Return iRetVal
            End If

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = "UPDATE Skill SET Name=?, Description=?, UpdatedOn=GetDate(), UpdatedBy=? Where SkillCode=?"

            With oSkill
                If Not IsValidId(.SkillId) Then
                    iRetVal = -602
                    oEx.SetError(iRetVal, "SkillId is not valid", True)
                End If

                oExec.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New String() {"Name", CStr(200), CStr(1), CStr(Len(.Name)), .Name}, _
                    New String() {"Description", CStr(200), CStr(1), CStr(Len(.Description)), .Description}, _
                    New String() {"UpdatedBy", CStr(72), CStr(1), CStr(0), _UpdatedBy.ActionPerson.Id}, _
                    New String() {"SkillCode", CStr(72), CStr(1), CStr(0), .SkillId})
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
    ''' Lists the non-deleted skills of one category as SkillCode and Name, sorted by Name, in a
    ''' DataSet table named NewTable, or returns Nothing if anything throws. NOLOCK lets the read go
    ''' ahead without waiting on locks, so rows from writes not yet committed can appear.
    ''' </summary>
    Public Function GetSkills(ByRef sSkillCategoryId As String) As DataSet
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
            sSQL = "SELECT SkillCode, Name FROM Skill WITH (NOLOCK) " & _
                    " WHERE Deleted=0 and SkillCategoryCode=? ORDER BY Name"

            oRs = oExec.Execute(mCPCon.ADOConnectionString, sSQL, New String() _
                {"SkillCategoryCode", CStr(72), CStr(1), CStr(0), sSkillCategoryId})

            GetSkills = COMUtility.Recordset2DataSet(oRs, "NewTable")

        Catch ex As Exception
            GetSkills = Nothing
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one non-deleted skill into a fresh ApiSkill. When no row matches, the returned
    ''' object's properties stay unset, SkillId included, which is how a miss differs from a hit;
    ''' errors are reported through mCPEx.
    ''' </summary>
    Public Function GetSkill(ByRef sSkillId As String) As ApiSkill
        Dim oSkill As New ApiSkill
        Dim oUtil As New LegacyInterface.Utility.Main
        Dim oRs As ADODB.Recordset
        Dim sSQL As String
        Dim iRetVal As Integer

        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Try
            validateConnection()

            If Not IsValidId(sSkillId) Then
                iRetVal = -602
                oEx.SetError(iRetVal, "SkillId is not valid", True)
            End If

            Dim oExec As New LegacyInterface.Utility.Main
            sSQL = "SELECT SkillCategoryCode, Name, Description FROM Skill WITH (NOLOCK) " & _
                    " WHERE Deleted=0 AND SkillCode=?"

            oRs = oExec.Execute(mCPCon.ADOConnectionString, sSQL, New String() _
                {"SkillCode", CStr(72), CStr(1), CStr(0), sSkillId})

            If Not oRs.EOF Then
                oSkill.SkillCategoryId = oRs.Fields("SkillCategoryCode").Value
                oSkill.SkillId = sSkillId
                oSkill.Name = oRs.Fields("Name").Value
                oSkill.Description = oRs.Fields("Description").Value
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' oRs is still Nothing if Execute throws, hence the check before closing.
            If oRs IsNot Nothing Then
                oRs.Close()
            End If
            mCPEx.CopyError(oEx)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return oSkill
    End Function

    ''' <summary>
    ''' Creates the exception holder and, through initial, the two signatures that Add and Update
    ''' read before anything else.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    ''' <summary>
    ''' Returns 0 when oSkill passes, otherwise a negative code. The checks run in order and each
    ''' failure overwrites iRetVal, so the last failing check wins: a skill with no category and a
    ''' 300-character Name returns -605, not -601. Len of Nothing is 0, so a missing Name gives
    ''' -604.
    ''' </summary>
    Private Function ValidateSkill(ByRef oSkill As ApiSkill) As Integer
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New Diagnostics.StackFrame)

        Dim iRetVal As Integer = 0

        Try
            With oSkill
                If Not IsValidId(.SkillCategoryId) Then
                    iRetVal = -601
                    oEx.SetError(iRetVal)
                End If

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

            ValidateSkill = iRetVal
        Catch ex As Exception
            ValidateSkill = iRetVal
            oEx.CopyError(ex, True)
        Finally
            ' Only a failed check is copied to mCPEx and logged, so a passing validation leaves
            ' the shared error state as it was.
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
    ''' Deserialization does not run New, so initial has not made the signatures; this creates them
    ''' and turns Nothing strings into empty ones, so Add and Update can read the signatures and the
    ''' properties never return Nothing.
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
        If Me.SkillId Is Nothing Then
            Me.SkillId = String.Empty
        End If

    End Sub

End Class

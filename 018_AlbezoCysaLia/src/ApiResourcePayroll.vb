' Holds the payroll settings of one resource in the inherited property bag mCPVars, registered by
' name in initial and read and written through the public properties. GetById fills the bag from a
' resource entity (kept in _oResource, fetched or handed in through SetCOMResource), and
' SetPropertiesByXML overlays values from an XML payroll element. Update merges in stored values
' the caller did not set, validates them against ranges, the PayrollCycle and CertificationCycle
' tables and the metadata rules, copies them into the entity and saves it. Non-working days are
' kept as a seven-character 0/1 string, Sunday first, and turned into a bitmask (Sunday = 1 …
' Saturday = 64) for the entity and the ProcessNonWorkingDayImpacts procedure. Each method gathers
' errors on a clone of mCPEx and merges them back into mCPEx in its Finally block, so callers read
' errors there after a method returns.
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.vb
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.vb.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.PortalsAndWebServices.BusinessObjects.vb
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
#Disable Warning BC42303 ' XML comment block is not a recognized XML comment. Start the comment block with '''.

<ClassInterface(ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("3D977416-0B93-485c-ABB5-19FA6B7A13BE")>
Partial Public Class ApiResourcePayroll
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IResourcePayrollBase
#Enable Warning BC42303 ' XML comment block is not a recognized XML comment. Start the comment block with '''.
    ''' <summary>
    ''' initial runs after the base constructor and replaces mCPEx, mCPVars and the connection
    ''' again, so every new instance starts with the registered metadata and default values.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    ''' <summary>
    ''' Reported through the mVersion property.
    ''' </summary>
    Private _mVersion As String = "15.00"
    Private _Entity As Albezo.CommonServices.Enumerations.CPEntity = CPEntity.ResourcePayroll
    ''' <summary>
    ''' Set to Undefined by GetById and to Edit by Update and UpdateFirstPayrollDate;
    ''' ValidateMetadata picks its validation path from it, and initial resets it to the enum's
    ''' default.
    ''' </summary>
    Private _Action As CPObjectAction

    ''' <summary>
    ''' Entity that payroll values are read from in GetById and written into by
    ''' PopulateResourceEntityforPayroll. GetById and Update load it only when it is Nothing, so an
    ''' entity passed in through SetCOMResource is reused as is.
    ''' </summary>
    Private _oResource As Resource.ResourceEntity
    Private sOrigNonWorkDay As String = String.Empty
    Private _oAPIMetadata As ApiMetadata

    Friend Const ClassId As String = "3D977416-0B93-485c-ABB5-19FA6B7A13BE"
    ''' <summary>
    ''' Bit flags for the days of the week; string position i (0 = Sunday) corresponds to bit 2^i,
    ''' which UpdateNonWorkingDays, GetIntValue and GetById all rely on.
    ''' </summary>
    Private Const SUNDAY As Int16 = 1 ' 00000001
    Private Const MONDAY As Int16 = 2 ' 00000010
    Private Const TUESDAY As Int16 = 4 ' 00000100
    Private Const WEDNESDAY As Int16 = 8 ' 00001000
    Private Const THURSDAY As Int16 = 16 ' 00010000
    Private Const FRIDAY As Int16 = 32 ' 00100000
    Private Const SATURDAY As Int16 = 64 ' 01000000
    Private _ApiLookup As ApiLookup

    ''' <summary>
    ''' Used where a GUID is needed but no id is set: the UpdatedBy getter returns a Signature with
    ''' it, Update replaces such a signature, the ResourceId getter maps it to an empty string, and
    ''' ProcessNonWorkingDayImpacts sends it for empty workgroup ids.
    ''' </summary>
    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
    Private Const _ExternalClient As Boolean = True
    ''' <summary>
    ''' Seven zeros, one per day from Sunday to Saturday, meaning no non-working days; used as the
    ''' fallback whenever a stored value cannot be read.
    ''' </summary>
    Private Const _NONWORKDAY As String = "0000000"

    ''' <summary>
    ''' Resets the instance: new bag, error object and connection, then registers every property and
    ''' sets defaults. Each SetMetadata call gives the bag key, a second name, the lowercase name
    ''' that the SetProperty calls below also use, and the DbType. _bCurrDataLoaded and _oResource
    ''' are left as they are.
    ''' </summary>
    Private Shadows Sub initial()
        mCPVars = New CPVariable
        _Action = Nothing
        mCPEx = New ApiException
        mCPCon = New ApiConnection
        ' Deleted is registered for the metadata layer; no property of this class reads or writes
        ' it.
        mCPVars.SetMetadata("Deleted", String.Empty, "deleted", DbType.Boolean)
        mCPVars.SetMetadata("UpdatedById", String.Empty, "updatedby", DbType.Guid)
        ' The name fields have no database name; they are kept only so the UpdatedBy getter can
        ' rebuild a full Signature.
        mCPVars.SetMetadata("UpdatedByName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedByAlternateName", String.Empty, String.Empty, DbType.String)
        mCPVars.SetMetadata("UpdatedOn", String.Empty, "updatedon", DbType.Date)

        mCPVars.SetMetadata("AnnualTargetHours", "AnnualHrs", "annualtargethours", DbType.Double)
        mCPVars.SetMetadata("AnnualVacationHours", "VacHrs", "annualvacationhours", DbType.Double)
        mCPVars.SetMetadata("CertificationCycle", String.Empty, "certificationcycle", DbType.Object)
        mCPVars.SetMetadata("CertificationHours", String.Empty, "certificationhours", DbType.Double)
        mCPVars.SetMetadata("EarliestTimeEntry", String.Empty, "earliesttimeentry", DbType.Date)
        mCPVars.SetMetadata("FirstPayroll", String.Empty, "firstpayroll", DbType.Date)
        mCPVars.SetMetadata("HoursPerDay", "FullDayHrs", "hoursperday", DbType.Double)
        mCPVars.SetMetadata("LieuCarryOver", "LieuCarryOver", "lieucarryover", DbType.Double)
        mCPVars.SetMetadata("PayrollCycle", "PayFreq", "payrollcycle", DbType.Object)
        mCPVars.SetMetadata("PayrollGroup", "Payrollgroup", "payrollgroup", DbType.String)
        mCPVars.SetMetadata("PayrollLagDays", "PayLag", "payrolllagdays", DbType.Int16)
        mCPVars.SetMetadata("ResourceId", String.Empty, "resourceid", DbType.String)
        mCPVars.SetMetadata("VacationCarryOver", "VacCarryOver", "vacationcarryover", DbType.Double)
        mCPVars.SetMetadata("NonWorkingDay", String.Empty, "nonworkingday", DbType.String)
        mCPVars.SetMetadata("BypassMetadataCheck", String.Empty, "bypassmetadatacheck", DbType.String)
        mCPVars.SetMetadata("ConversionToDay", "ConversionToDay", "conversiontoday", DbType.Double)

        _oAPIMetadata = New ApiMetadata
        _ApiLookup = New ApiLookup

        ' Same seven defaults that InitializeOnAdd applies to unassigned fields. The dates use
        ' Now, including the time of day, while the getters' fallback is Now.Date.
        CertificationCycle = New Identity("")
        EarliestTimeEntry = Now
        FirstPayroll = Now
        PayrollCycle = New Identity("")
        PayrollGroup = String.Empty
        ResourceId = String.Empty
        NonWorkingDay = _NONWORKDAY
    End Sub

    ''' <summary>
    ''' Called by Update just before ValidateMe, so fields never given a value still hold objects.
    ''' CertificationCycle and PayrollCycle become Identity objects whose Id ValidateMe can read;
    ''' because that Id is empty, they still fail validation with their own error codes.
    ''' </summary>
    Private Sub InitializeOnAdd()
        If Not mCPVars("CertificationCycle").ValueAssigned Then CertificationCycle = New Identity("")
        If Not mCPVars("EarliestTimeEntry").ValueAssigned Then EarliestTimeEntry = Now
        If Not mCPVars("FirstPayroll").ValueAssigned Then FirstPayroll = Now
        If Not mCPVars("PayrollCycle").ValueAssigned Then PayrollCycle = New Identity("")
        If Not mCPVars("PayrollGroup").ValueAssigned Then PayrollGroup = String.Empty
        If Not mCPVars("ResourceId").ValueAssigned Then ResourceId = String.Empty
        If Not mCPVars("NonWorkingDay").ValueAssigned Then NonWorkingDay = _NONWORKDAY
    End Sub
    ''' <summary>
    ''' Builds an eight-character binary string with the most significant bit first. Example: 5
    ''' gives "1", then "01", then "101" over the first three passes, then zeros in front, ending as
    ''' "00000101". Bit 0 ends up rightmost, the reverse of the Sunday-first order of NonWorkingDay
    ''' strings.
    ''' </summary>
    Private Function ConvertByteToString(ByVal byteVal As Byte) As String
        'ResourceCostRate object returns byteval
        Dim sValue As String = String.Empty
        Dim i As Int16
        For i = 0 To 7
            sValue = IIf(CBool(byteVal And CDbl(2 ^ i)), "1", "0") & sValue
        Next
        Return sValue
    End Function

    ''' <summary>
    ''' Returns True only when exactly one non-deleted Resources row has this id. An empty id
    ''' returns False without a query, and a string that is not a GUID throws in New Guid, which
    ''' lands in the Catch and also returns False. With no connection the error is -25 and the
    ''' result is False.
    ''' </summary>
    Private Function ResourceExists(Optional ByVal sId As String = "") As Boolean
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim oDbAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
        Dim arParams As New ArrayList
        Dim cnt As Integer
        Dim sSQL As String
        ' Errors go into this clone and are copied into the shared mCPEx in the Finally block, so
        ' they reach the caller even when an exception interrupts the work.
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim bReturn As Boolean = False

        Try
            Cpex.SetSource(mCPStk)
            mCPStk = Nothing

            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sId, "Parameter sId:")

            If (mCPCon.Connected) Then
                ' The connection is open so check if the resource exists.
                oDbAccess = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
                arParams = New ArrayList()
                If sId <> String.Empty Then
                    sSQL = "SELECT COUNT(*) FROM Resources WITH (NOLOCK) WHERE ResourceId = ? And Deleted = 0"
                    Dim oGUID As New System.Guid(sId)
                    arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ResourceId", DbType.Guid, oGUID, ParameterDirection.Input))
                    cnt = oDbAccess.ExecuteScalar(sSQL, arParams, CommandType.Text, 0)

                Else
                    bReturn = False
                End If
                If cnt = 1 Then
                    bReturn = True
                End If

            Else
                ' No connection to the database.
                Cpex.SetError(-25, "", True, "")
            End If

        Catch Ex As Exception
            Cpex.CopyError(Ex, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
            arParams = Nothing
            If Not oDbAccess Is Nothing Then Call oDbAccess.ReleaseObjects()
            oDbAccess = Nothing
        End Try
        Return bReturn

    End Function
    ''' <summary>
    ''' Escapes bare ampersands so LoadXml accepts text such as "A &amp; B", and leaves &amp;quot;
    ''' &amp;lt; &amp;gt; &amp;amp; and &amp;#39; untouched. Other numeric references are escaped
    ''' too: "&amp;#60;" becomes "&amp;amp;#60;". Trace for "a&amp;b&amp;lt;c": "a" moves left and
    ''' "&amp;b" is escaped to "a&amp;amp;b"; "&amp;lt;" is kept; "c" remains; the result is
    ''' "a&amp;amp;b&amp;lt;c".
    ''' </summary>
    Private Function CleanXMLString(ByVal sXMLString As String) As String
        Dim bFound As Int32 = -1
        Dim sLeftSide As String = String.Empty
        Dim sNewString As String = sXMLString
        Dim sMore As String = String.Empty

        ' sLeftSide holds the part already handled and sNewString the remainder, which starts at
        ' the next ampersand; setting bFound to -1 marks an entity as kept so the later checks
        ' skip it, and the loop ends only when InStr finds no further ampersand.
        While bFound <> 0
            bFound = InStr(sNewString, "&")
            If bFound = 0 Then Exit While
            sLeftSide = sLeftSide & Left(sNewString, bFound - 1)
            ' Keeps the tail starting at the ampersand itself; InStr is one-based, so bFound - 1
            ' characters went to sLeftSide.
            sNewString = Right(sNewString, sNewString.Length - (bFound - 1))
            sMore = Left(sNewString, 6)
            ' Leave Alone &quot;
            If sMore = "&quot;" Then
                sNewString = sNewString.Substring(6)
                sLeftSide = sLeftSide & sMore
                bFound = -1
            End If

            If bFound <> -1 Then
                sMore = Left(sNewString, 4)

                ' Leave Alone &gt; &lt;
                If sMore = "&lt;" Or sMore = "&gt;" Then
                    sNewString = sNewString.Substring(4)
                    sLeftSide = sLeftSide & sMore
                    bFound = -1
                End If
            End If

            If bFound <> -1 Then
                sMore = Left(sNewString, 5)

                'Leave Alone &amp; &#39;
                If sMore <> "&amp;" And sMore <> "&#39;" Then
                    If bFound > 0 Then
                        sLeftSide = sLeftSide & "&amp;"
                        sNewString = Mid$(sNewString, 2)
                    End If
                Else
                    sNewString = sNewString.Substring(5)
                    sLeftSide = sLeftSide & sMore
                    bFound = -1
                End If
            End If
        End While

        sNewString = sLeftSide & sNewString

        Return sNewString

    End Function
    ''' <summary>
    ''' Runs every check instead of stopping at the first failure, so one call can record several
    ''' error codes; returns False if any check failed. The range checks apply only to positive
    ''' values, and HoursPerDay only when it has a value. Example: HoursPerDay = 100 exceeds 99.999
    ''' and records -397 with "HoursPerDay" as the detail.
    ''' </summary>
    Private Function ValidateMe() As Boolean
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim bValid As Boolean = True
        Dim dbAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
        Dim arParams As New ArrayList


        Try
            Cpex.SetSource(mCPStk)
            mCPStk = Nothing


            If Not IsDate(FirstPayroll) Then
                Cpex.SetError(-120, "", False, "")
                bValid = False
            End If
            If CertificationCycle.Id = String.Empty Then
                Cpex.SetError(-101, "", False, "")
                bValid = False
            End If
            If PayrollCycle.Id = String.Empty Then
                Cpex.SetError(-100, "", False, "")
                bValid = False
            End If
            If HoursPerDay.HasValue Then
                If HoursPerDay > 0 AndAlso Not ValidateNumeric(HoursPerDay, 99.999D) Then
                    Cpex.SetError(-397, "HoursPerDay", False, "")
                    bValid = False
                End If
            End If
            If AnnualTargetHours > 0 AndAlso Not ValidateNumeric(AnnualTargetHours, 9999999.9D) Then
                Cpex.SetError(-397, "AnnualTargetHours", False, "")
                bValid = False
            End If
            If AnnualVacationHours > 0 AndAlso Not ValidateNumeric(AnnualVacationHours, 9999999.99D) Then
                Cpex.SetError(-397, "AnnualVacationHours", False, "")
                bValid = False
            End If
            If LieuCarryOver > 0 AndAlso Not ValidateNumeric(LieuCarryOver, 900000000000000D) Then
                Cpex.SetError(-397, "LieuCarryOver", False, "")
                bValid = False
            End If
            If VacationCarryOver > 0 AndAlso Not ValidateNumeric(VacationCarryOver, 900000000000000D) Then
                Cpex.SetError(-397, "VacationCarryOver", False, "")
                bValid = False
            End If
            If PayrollLagDays > 0 AndAlso Not ValidateNumeric(PayrollLagDays, 32768D) Then
                Cpex.SetError(-397, "PayrollLagDays", False, "")
                bValid = False
            End If
            If CertificationHours > 0 AndAlso Not ValidateNumeric(CertificationHours, 9999999.99D) Then
                Cpex.SetError(-397, "CertificationHours", False, "")
                bValid = False
            End If

            If ConversionToDay > 0 AndAlso Not ValidateNumeric(ConversionToDay, 99.999D) Then
                Cpex.SetError(-397, "ConversionToDay", False, "")
                bValid = False
            End If

            ' Looks up both cycle codes among non-deleted rows. When ExecuteScalar finds no row,
            ' it returns Nothing, which VB compares equal to String.Empty, so a missing code takes
            ' the error branch.
            If mCPCon.Connected Then
                Dim sQuery As String
                Dim sId As String = String.Empty

                sQuery = "SELECT Code FROM PayrollCycle WITH (NOLOCK) WHERE Code = ? And Deleted = 0"
                arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, PayrollCycle.Id, ParameterDirection.Input))
                dbAccess = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
                sId = dbAccess.ExecuteScalar(sQuery, arParams, CommandType.Text, 0)
                If sId <> String.Empty Then
                    ' The code stored in the table replaces the caller's Id when the two differ,
                    ' so the entity receives the table's spelling.
                    If PayrollCycle.Id <> sId Then PayrollCycle.Id = sId
                Else
                    Cpex.SetError(-100, "Invalid Payroll Cycle", False, "")
                    bValid = False
                End If

                sQuery = "SELECT Code FROM CertificationCycle WITH (NOLOCK) WHERE Code = ? And Deleted = 0"
                ' The same parameter list is reused for the second query, so it has to be emptied
                ' first; the DBAccess instance is reused as well.
                arParams.Clear()
                sId = String.Empty
                arParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, CertificationCycle.Id, ParameterDirection.Input))

                sId = dbAccess.ExecuteScalar(sQuery, arParams, CommandType.Text, 0)
                If sId = String.Empty Then
                    Cpex.SetError(-101, "Invalid Certification Cycle", False, "")
                    bValid = False
                End If

            Else

                Cpex.SetError(-25, "", True, "")
                bValid = False
            End If

            ' Metadata rules run only when no earlier check recorded an error and the switch is
            ' not BypassAll. Log entries are copied into the local error, and -89 is added only if
            ' one of them made it an error.
            If Not Cpex.HasError And BypassMetadataCheck <> Albezo.Base.UIBase.CPMetadataCheck.BypassAll Then


                Dim oLogs As Albezo.CommonServices.DataTypes.CPLogs = ValidateMetadata()
                If oLogs.Count > 0 Then
                    Dim i As Int16
                    For i = 0 To oLogs.Count - 1
                        Cpex.AddLog(oLogs.Item(i))
                    Next
                    If Cpex.HasError Then
                        Cpex.SetError(-89, String.Empty, False, "")
                        bValid = False
                    End If
                End If

            End If


        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
            If Not dbAccess Is Nothing Then Call dbAccess.ReleaseObjects()
            dbAccess = Nothing


        End Try
        Return bValid

    End Function
    ''' <summary>
    ''' For Add, validates the current bag on its own. For Edit, loads a second instance for the
    ''' same ResourceId that shares this connection and entity, and passes its bag in as the stored
    ''' values to compare against. For any other action it returns an empty log list. The second
    ''' instance's GetById reads from the shared _oResource, so its values are those the entity
    ''' holds at this moment.
    ''' </summary>
    Private Function ValidateMetadata() As Albezo.CommonServices.DataTypes.CPLogs
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim oLogs As New Albezo.CommonServices.DataTypes.CPLogs
        Dim objResourcePayroll As ApiResourcePayroll

        Try
            Cpex.SetSource(mCPStk)
            mCPStk = Nothing

            If _oAPIMetadata Is Nothing Then _oAPIMetadata = New ApiMetadata
            _oAPIMetadata.CPConnection = mCPCon

            If _Action = CPObjectAction.Add Then

                oLogs = _oAPIMetadata.Validate(_Entity, mCPVars, BypassMetadataCheck, _Action, "", Nothing, "")

            End If
            If _Action = CPObjectAction.Edit Then

                objResourcePayroll = New ApiResourcePayroll
                objResourcePayroll.CPConnection = mCPCon
                objResourcePayroll.SetCOMResource(_oResource)
                If objResourcePayroll.GetById(ResourceId) = 0 Then oLogs = _oAPIMetadata.Validate(_Entity, mCPVars, BypassMetadataCheck, _Action, ResourceId, objResourcePayroll.mCPVars, "")

            End If

        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
            objResourcePayroll = Nothing

        End Try

        Return oLogs

    End Function
    ''' <summary>
    ''' Numeric input "1" maps to BypassAll and "2" to OnlyMandatory; text input is compared with
    ''' the enum member names. In both cases anything else, including an empty string, gives
    ''' CheckAll.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.CommonServices.BO.CPMetadataCheck
        Dim xsValue As Albezo.CommonServices.BO.CPMetadataCheck

        If bisInputNumeric Then
            Select Case CType(oSwitchSetting, String)
                Case "1"
                    xsValue = Albezo.CommonServices.BO.CPMetadataCheck.BypassAll
                Case "2"
                    xsValue = Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory
                Case Else
                    xsValue = Albezo.CommonServices.BO.CPMetadataCheck.CheckAll
            End Select
        Else
            Select Case oSwitchSetting.ToString
                Case Albezo.CommonServices.BO.CPMetadataCheck.BypassAll.ToString
                    xsValue = Albezo.CommonServices.BO.CPMetadataCheck.BypassAll
                Case Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory.ToString
                    xsValue = Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory
                Case Else
                    xsValue = Albezo.CommonServices.BO.CPMetadataCheck.CheckAll
            End Select
        End If
        Return xsValue
    End Function
    ''' <summary>
    ''' Reads the string with index 0 as the lowest bit, the same order as NonWorkingDay strings:
    ''' "0100000" (Monday) gives 2, and "1000001" gives 1 + 64 = 65. Characters other than "1" count
    ''' as zero. An empty string returns Nothing, which is 0 for Int32, and an all-space string
    ''' trims to nothing and also gives 0.
    ''' </summary>
    Private Function GetIntValue(ByVal sBinaryString As String) As Int32
        Dim dblVal As Integer = 0
        Dim iLen As Int32
        Dim caString As Char()

        If sBinaryString.Length = 0 Then Return Nothing
        sBinaryString = sBinaryString.Trim(" "c)

        ReDim caString(sBinaryString.Length)
        caString = sBinaryString.ToCharArray()


        iLen = sBinaryString.Length
        For i As Integer = (sBinaryString.Length - 1) To 0 Step -1
            If (caString(i) = "1") And (i <= sBinaryString.Length - 1) Then
                dblVal = dblVal + (2 ^ i)
            End If
        Next i
        Return dblVal
    End Function
    ''' <summary>
    ''' Asks ResourceCommand.CheckIfPasswordEmpty about the resource; when the result is not Found,
    ''' it returns the fixed literal below, otherwise an empty string. An id that is not a GUID
    ''' throws, the error is recorded, and an empty string is returned.
    ''' </summary>
    Private Function GetWebPassword(ByVal sResourceId As String) As String

        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim sPWD As String = String.Empty
        Try
            Cpex.SetSource(mCPStk)
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sResourceId, "sResourceId:")
            mCPStk = Nothing

            Dim oRet As BusinessServices.Resource.ResourceCommand = BusinessServices.Resource.ResourceCommand.CheckIfPasswordEmpty(New Guid(sResourceId))
            If Not oRet.Found Then
                sPWD = "ZzZzZzZzZzZzZzZz"
            End If


        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            Cpex.WriteLogs(False)
            mCPEx.CopyError(Cpex, False)
        End Try
        Return sPWD

    End Function

    ''' <summary>
    ''' Copies every payroll property into _oResource for Update, which has already run ValidateMe,
    ''' and tells the entity to skip its own metadata check. VacationCarryOver goes to
    ''' HolidayCarryOver and LieuCarryOver to LieuTimeCarryOver. If _oResource is Nothing, the first
    ''' assignment throws and the error ends up in mCPEx.
    ''' </summary>
    Private Sub PopulateResourceEntityforPayroll()
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim Cpex As ApiException = mCPEx.Clone()

        Try
            Cpex.SetSource(mCPStk)
            mCPStk = Nothing


            With _oResource
                .ExternalClient = True
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

                .FirstPayroll = FirstPayroll
                .PayrollGroup = PayrollGroup
                .PayrollCycle = COMUtility.Empty2CodeField(PayrollCycle.Id)
                ' A HoursPerDay with no value is passed as Nothing, so the entity keeps the
                ' distinction between unset and zero.
                If HoursPerDay.HasValue Then
                    .HoursPerDay = CType(HoursPerDay, Decimal?)
                Else
                    .HoursPerDay = Nothing
                End If
                .PayrollLagDays = PayrollLagDays
                .CertificationCycle = COMUtility.Empty2CodeField(CertificationCycle.Id)
                .CertificationHours = CertificationHours
                ' The entity takes the bitmask form: "1000001" is stored as 65.
                .NonWorkingDay = UpdateNonWorkingDays(NonWorkingDay)
                .AnnualTargetHours = AnnualTargetHours
                .AnnualVacationHours = AnnualVacationHours
                .HolidayCarryOver = VacationCarryOver
                .LieuTimeCarryOver = LieuCarryOver
                ' WebPassword is reassigned on every update from GetWebPassword, depending only on
                ' whether the resource's password is empty.
                .WebPassword = GetWebPassword(_oResource.ResourceId.ToString)
                .ConversionToDay = ConversionToDay

            End With

        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            Cpex.WriteLogs(False)
            Cpex = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Turns the Sunday-first 0/1 string into a bitmask by ORing the flag for each "1". Example:
    ''' "0100010" sets Monday (2) and Friday (32), giving 34. Mid returns "" past the end of the
    ''' string, so a shorter string leaves the missing days at 0, and characters after the seventh
    ''' are ignored.
    ''' </summary>
    Private Function UpdateNonWorkingDays(ByVal sNonWorkingDays As String) As Int32
        Dim i As Int16
        Dim iSum As Int16 = 0
        Dim iDay As Int16
        If Len(sNonWorkingDays) > 0 Then
            For i = 0 To 6
                'RETQ1002 - conditional flag to determine which index of loop 
                'day 0 is sunday, day 1 has monday, day 2 has tuesday and so on
                If (Mid(sNonWorkingDays, i + 1, 1)) = "1" Then
                    Select Case i
                        Case 0
                            iDay = SUNDAY
                        Case 1
                            iDay = MONDAY
                        Case 2
                            iDay = TUESDAY
                        Case 3
                            iDay = WEDNESDAY
                        Case 4
                            iDay = THURSDAY
                        Case 5
                            iDay = FRIDAY
                        Case 6
                            iDay = SATURDAY
                    End Select
                    iSum = iSum Or iDay
                End If
            Next i
        End If
        Return iSum

    End Function
    ''' <summary>
    ''' Inclusive and symmetric: True when -dRange &lt;= vData &lt;= dRange, so 99.999 passes a
    ''' range of 99.999 and 100 does not. The Double arguments from ValidateMe are converted to
    ''' Decimal at the call.
    ''' </summary>
    Friend Function ValidateNumeric(ByVal vData As Decimal, ByVal dRange As Decimal) As Boolean
        Dim bReturn As Boolean = False

        If (vData <= dRange) And (vData >= (-dRange)) Then
            bReturn = True
        End If

        Return bReturn
    End Function
    ''' <summary>
    ''' Lets a caller supply an entity that is already loaded; only the reference is stored, so
    ''' later changes made by Update are visible through the caller's object as well.
    ''' </summary>
    Friend Sub SetCOMResource(ByRef oResource As Resource.ResourceEntity)
        _oResource = oResource

    End Sub
    Dim sOldResourceWrkGrp As String = String.Empty
    Dim sNewResourceWrkGrp As String = String.Empty
    ''' <summary>
    ''' Set True by GetById and SetValues. While it is True, SetValues does nothing and
    ''' SetPropertiesByXML does not reload stored data. initial does not reset it.
    ''' </summary>
    Private _bCurrDataLoaded As Boolean = False
    ''' <summary>
    ''' Records a workgroup id as the old value when bIsOldVal is True, otherwise as the new value.
    ''' </summary>
    Friend Sub SetWorkGroupChanges(ByVal sWrkGrpId As String, ByVal bIsOldVal As Boolean)
        If bIsOldVal Then
            sOldResourceWrkGrp = sWrkGrpId
        Else
            sNewResourceWrkGrp = sWrkGrpId
        End If
    End Sub

    ''' <summary>
    ''' Runs the ProcessNonWorkingDayImpacts stored procedure for one resource with its old and new
    ''' workgroups and non-working-day masks. Returns 0 on success, -25 without a connection, the
    ''' procedure's row count as an error code for any other result, and -9 (or -7) if an exception
    ''' occurs first.
    ''' </summary>
    Friend Overloads Function ProcessNonWorkingDayImpacts(ByVal sOldWG As String, ByVal sNewWG As String, ByVal sOldNonWorkingDays As String, ByVal sNewNonWorkingDays As String, ByVal sResId As String, ByVal sUserId As String) As Int32

        Dim oDBAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
        Dim arParams As New ArrayList
        Dim iRetValue As Int32 = -9
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim mCPStk As New System.Diagnostics.StackFrame

        Try

            Cpex.SetSource(mCPStk)
            mCPStk = Nothing

            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sOldWG, "sOldWG - OldWorkgroup")
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sNewWG, "sNewWG - NewWorkgroup")
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sOldNonWorkingDays, "sOldNonWorkingDays - OldNonWorkingdays")
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sNewNonWorkingDays, "sNewNonWorkingDays - NewNonWorkingdays")
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sResId, "sResId - ResourceId")
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sUserId, "sUserId - UserId")
            ' Records -7 when the two day strings together are exactly seven characters long (one
            ' empty, the other full) or when neither workgroup id is valid. Execution continues,
            ' and the procedure's result then replaces iRetValue.
            If sOldNonWorkingDays.Length + sNewNonWorkingDays.Length = 7 Or (Not COMUtility.IsValidId(sOldWG, True) And Not COMUtility.IsValidId(sNewWG, True)) Then
                iRetValue = -7
                Cpex.SetError(iRetValue, "Missing or incorrect parameters.", True, "")
            End If

            If mCPCon.Connected Then
                oDBAccess = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
                ' @ResourceId receives the user id, while @LevelId and @ImpactedResourceId both
                ' receive the resource id. New Guid throws on a malformed string, and the Catch
                ' then leaves iRetValue at its earlier value.
                arParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sUserId), ParameterDirection.Input))
                arParams.Add(New CPDBParameter("@Type", DbType.String, "RES", ParameterDirection.Input))
                arParams.Add(New CPDBParameter("@LevelId", DbType.Guid, New Guid(sResId), ParameterDirection.Input))
                arParams.Add(New CPDBParameter("@ImpactedResourceId", DbType.Guid, New Guid(sResId), ParameterDirection.Input))
                ' An empty workgroup id is sent as the all-zero GUID string; a non-empty one must
                ' parse as a GUID.
                arParams.Add(New CPDBParameter("@OldWorkgroupId", DbType.Guid, If(sOldWG.Length = 0, CObj(_NULLGUID), CObj(New Guid(sOldWG))), ParameterDirection.Input))
                arParams.Add(New CPDBParameter("@NewWorkgroupId", DbType.Guid, If(sNewWG.Length = 0, CObj(_NULLGUID), CObj(New Guid(sNewWG))), ParameterDirection.Input))
                arParams.Add(New CPDBParameter("@ImpactedDate", DbType.Date, DBNull.Value, ParameterDirection.Input))
                ' IIf evaluates both branches, so GetIntValue also runs for an empty string; that
                ' is harmless because it returns 0 in that case.
                arParams.Add(New CPDBParameter("@OldResNonWorkingDay", DbType.Int32, IIf(sOldNonWorkingDays.Length = 0, 0, GetIntValue(sOldNonWorkingDays)), ParameterDirection.Input))
                arParams.Add(New CPDBParameter("@NewResNonWorkingDay", DbType.Int32, IIf(sNewNonWorkingDays.Length = 0, 0, GetIntValue(sNewNonWorkingDays)), ParameterDirection.Input))

                iRetValue = oDBAccess.ExecuteNonQuery("ProcessNonWorkingDayImpacts", arParams, CommandType.StoredProcedure, 0)
                ' -1 is the ADO.NET ExecuteNonQuery result when no row count is reported, and it
                ' is treated as success.
                If iRetValue = -1 Then
                    iRetValue = 0
                Else
                    Cpex.SetError(iRetValue, "Error in executing ProcessNonWorkingDayImpacts.", False, "")
                End If
            Else
                iRetValue = -25
                Cpex.SetError(iRetValue, "No Connection to the database", True, "")
            End If


        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
            If Not oDBAccess Is Nothing Then Call oDBAccess.ReleaseObjects()
            oDBAccess = Nothing
            arParams = Nothing
        End Try

        Return iRetValue

    End Function
    ''' <summary>
    ''' Loads the stored record into a fresh instance and copies only the fields this instance has
    ''' not assigned, so values set by the caller win over stored ones. Returns 0 on success,
    ''' GetById's code on failure, and -9 when data was already loaded, because the body is skipped
    ''' then.
    ''' </summary>
    Friend Function SetValues(ByVal sResId As String) As Int32
        Dim iRetValue As Int32 = -9
        Dim objResourcePayroll As New ApiResourcePayroll
        If Not _bCurrDataLoaded Then
            objResourcePayroll.CPConnection = mCPCon
            ' With no id given, the helper receives this instance's ResourceId, so its GetById
            ' falls back to that value.
            If sResId.Length = 0 Then objResourcePayroll.ResourceId = ResourceId
            ' The helper has no entity of its own, so GetById fetches the resource from the data
            ' layer rather than reading this instance's _oResource.
            iRetValue = objResourcePayroll.GetById(sResId)

            If iRetValue = 0 Then

                'Resource Payroll Specific Properities

                If Not mCPVars("UpdatedById").ValueAssigned Then Me.UpdatedBy = objResourcePayroll.UpdatedBy
                If Not mCPVars("AnnualTargetHours").ValueAssigned Then Me.AnnualTargetHours = objResourcePayroll.AnnualTargetHours
                If Not mCPVars("AnnualVacationHours").ValueAssigned Then Me.AnnualVacationHours = objResourcePayroll.AnnualVacationHours
                If Not mCPVars("CertificationCycle").ValueAssigned Then Me.CertificationCycle = objResourcePayroll.CertificationCycle
                If Not mCPVars("CertificationHours").ValueAssigned Then Me.CertificationHours = objResourcePayroll.CertificationHours
                If Not mCPVars("EarliestTimeEntry").ValueAssigned Then Me.EarliestTimeEntry = objResourcePayroll.EarliestTimeEntry
                If Not mCPVars("FirstPayroll").ValueAssigned Then Me.FirstPayroll = objResourcePayroll.FirstPayroll
                If Not mCPVars("HoursPerDay").ValueAssigned Then Me.HoursPerDay = objResourcePayroll.HoursPerDay
                If Not mCPVars("LieuCarryOver").ValueAssigned Then Me.LieuCarryOver = objResourcePayroll.LieuCarryOver
                If Not mCPVars("PayrollCycle").ValueAssigned Then Me.PayrollCycle = objResourcePayroll.PayrollCycle
                If Not mCPVars("PayrollGroup").ValueAssigned Then Me.PayrollGroup = objResourcePayroll.PayrollGroup
                If Not mCPVars("PayrollLagDays").ValueAssigned Then Me.PayrollLagDays = objResourcePayroll.PayrollLagDays
                If Not mCPVars("ResourceId").ValueAssigned Then Me.ResourceId = objResourcePayroll.ResourceId
                If Not mCPVars("VacationCarryOver").ValueAssigned Then Me.VacationCarryOver = objResourcePayroll.VacationCarryOver
                If Not mCPVars("NonWorkingDay").ValueAssigned Then Me.NonWorkingDay = objResourcePayroll.NonWorkingDay
                If Not mCPVars("BypassMetadataCheck").ValueAssigned Then Me.BypassMetadataCheck = objResourcePayroll.BypassMetadataCheck
                If Not mCPVars("ConversionToDay").ValueAssigned Then Me.ConversionToDay = objResourcePayroll.ConversionToDay

                iRetValue = 0
                _bCurrDataLoaded = True
            End If
        End If
        objResourcePayroll = Nothing
        Return iRetValue
    End Function
    '''' <summary>
    '''' Update the first payroll date for a particular resource
    '''' </summary>
    '''' <param name="sResourceId"></param>
    '''' <returns>The number of records updated (0 or 1)</returns>
    '''' <remarks></remarks>
    Friend Function UpdateFirstPayrollDate(ByVal sResourceId As String) As Int32
        ' Writes only the first payroll date with a direct SQL UPDATE, without going through the
        ' entity or validation. Returns the number of rows updated, -25 without a connection, or
        ' -9 if an exception occurs.
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim objDB As Albezo.CommonServices.DataAccess.DBAccess = Nothing

        Dim iRetValue As Int32 = -9

        Dim ds As New DataSet

        Try

            Cpex.SetSource(mCPStk)
            mCPStk = Nothing

            _Action = CPObjectAction.Edit

            If mCPCon.Connected Then

                'Update the resource payroll record based on the resource ID

                Dim sSql As String = "UPDATE ResourcePayroll SET FirstPayRoll = ?  WHERE ResourceId = ? "


                objDB = New Albezo.CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
                Dim arParams As New ArrayList
                ' Only the date part is written. When COMUtility.IsTypeMini reports FirstPayroll
                ' for DbType.DateTime, today's date is written instead.
                arParams.Add(New CPDBParameter("@FirstPayrollDate", DbType.Date, IIf(COMUtility.IsTypeMini(FirstPayroll, DbType.DateTime), Now.Date, FirstPayroll.Date)))
                ' String2Guid converts the id for the WHERE clause; if no row matches, the update
                ' affects no rows and 0 is returned.
                arParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(sResourceId, False)))
                iRetValue = objDB.ExecuteNonQuery(sSql, arParams, CommandType.Text, 0)
                arParams = Nothing

            Else
                iRetValue = -25
                Cpex.SetError(-25, "No Connection to the database", True, "")
            End If

        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
            If Not objDB Is Nothing Then Call objDB.ReleaseObjects()
            objDB = Nothing

        End Try
        Return iRetValue
    End Function
#Region " IResourcePayrollBase Interface "
    Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IResourcePayrollBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    Public ReadOnly Property mVersion() As String Implements Base.BusinessBase.IResourcePayrollBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

#Region " Properties "

    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IResourcePayrollBase.UpdatedBy
        Get
            ' The Signature is rebuilt from four separate bag entries; missing names become empty
            ' and a missing date becomes today. Without an id, a Signature carrying the all-zero
            ' GUID is returned, which Update later replaces with the current user.
            If mCPVars.HasValue("UpdatedById") Then
                Return New Albezo.CommonServices.DataTypes.Signature(mCPVars.GetProperty("UpdatedById"), _
                            IIf(mCPVars.GetProperty("UpdatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByName")), _
                            IIf(mCPVars.GetProperty("UpdatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByAlternateName")), _
                            IIf(mCPVars.GetProperty("UpdatedOn") Is Nothing, Now.Date(), mCPVars.GetProperty("UpdatedOn")))
            Else
                'Using NULL Guid instead of '' here as Guid can't be '' 
                Return New Albezo.CommonServices.DataTypes.Signature(_NULLGUID)
            End If
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            ' Assigning Nothing leaves the stored signature unchanged. An ActionDate that IsDate
            ' rejects is stored as today.
            If Not value Is Nothing Then
                mCPVars.SetProperty("UpdatedById", DbType.Guid, value.ActionPerson.Id, "", "updatedby", False)
                mCPVars.SetProperty("UpdatedByName", DbType.String, value.ActionPerson.Name, String.Empty, String.Empty, False)
                mCPVars.SetProperty("UpdatedByAlternateName", DbType.String, value.ActionPerson.AlternateName, String.Empty, String.Empty, False)
                mCPVars.SetProperty("UpdatedOn", DbType.Date, IIf(IsDate(value.ActionDate), value.ActionDate, Now.Date), "", "updatedon", False)
            End If
        End Set
    End Property

    Public Property AnnualTargetHours() As Double Implements Base.BusinessBase.IResourcePayrollBase.AnnualTargetHours
        Get
            ' The bag returns Object; a missing value reads as 0.0. The other numeric getters
            ' below follow the same pattern.
            Return IIf(mCPVars.GetProperty("AnnualTargetHours") Is Nothing, 0.0, mCPVars.GetProperty("AnnualTargetHours"))
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("AnnualTargetHours", DbType.Double, Value, "", "annualtargethours", False)
        End Set
    End Property
    Public Property AnnualVacationHours() As Double Implements Base.BusinessBase.IResourcePayrollBase.AnnualVacationHours
        Get
            Return IIf(mCPVars.GetProperty("AnnualVacationHours") Is Nothing, 0.0, mCPVars.GetProperty("AnnualVacationHours"))
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("AnnualVacationHours", DbType.Double, Value, "", "annualvacationhours", False)
        End Set
    End Property
    Public Property CertificationCycle() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IResourcePayrollBase.CertificationCycle
        Get
            Return mCPVars.GetProperty("CertificationCycle")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("CertificationCycle", value, "", String.Empty)

        End Set
    End Property

    Public Property CertificationHours() As Double Implements Base.BusinessBase.IResourcePayrollBase.CertificationHours
        Get
            Return IIf(mCPVars.GetProperty("CertificationHours") Is Nothing, 0.0, mCPVars.GetProperty("CertificationHours"))
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("CertificationHours", DbType.Double, Value, "", "certificationhours", False)
        End Set
    End Property
    Public Property EarliestTimeEntry() As DateTime Implements Base.BusinessBase.IResourcePayrollBase.EarliestTimeEntry
        Get
            Return IIf(mCPVars.GetProperty("EarliestTimeEntry") Is Nothing, Now.Date, mCPVars.GetProperty("EarliestTimeEntry"))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("EarliestTimeEntry", DbType.Date, Value, "", "earliesttimeentry", False)
        End Set
    End Property
    Public Property FirstPayroll() As DateTime Implements Base.BusinessBase.IResourcePayrollBase.FirstPayroll
        Get
            Return IIf(mCPVars.GetProperty("FirstPayroll") Is Nothing, Now.Date, mCPVars.GetProperty("FirstPayroll"))
        End Get
        Set(ByVal Value As DateTime)
            mCPVars.SetProperty("FirstPayroll", DbType.Date, Value, "", "firstpayroll", False)
        End Set
    End Property
    Public Property HoursPerDay() As System.Nullable(Of Double) Implements Base.BusinessBase.IResourcePayrollBase.HoursPerDay
        Get
            ' Returned as a nullable value, so an unset value stays distinct from zero for
            ' ValidateMe and PopulateResourceEntityforPayroll.
            Return mCPVars.GetProperty("HoursPerDay")
        End Get
        Set(ByVal Value As System.Nullable(Of Double))
            mCPVars.SetProperty("HoursPerDay", DbType.Double, Value, "", "hoursperday", True)
        End Set
    End Property
    Public Property LieuCarryOver() As Double Implements Base.BusinessBase.IResourcePayrollBase.LieuCarryOver
        Get
            Return IIf(mCPVars.GetProperty("LieuCarryOver") Is Nothing, 0.0, mCPVars.GetProperty("LieuCarryOver"))
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("LieuCarryOver", DbType.Double, Value, "", "lieucarryover", False)
        End Set
    End Property
    Public Property PayrollCycle() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IResourcePayrollBase.PayrollCycle
        Get
            Return mCPVars.GetProperty("PayrollCycle")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("PayrollCycle", value, "", String.Empty)

        End Set
    End Property

    Public Property PayrollGroup() As String Implements Base.BusinessBase.IResourcePayrollBase.PayrollGroup
        Get
            Return IIf(mCPVars.GetProperty("PayrollGroup") Is Nothing, String.Empty, mCPVars.GetProperty("PayrollGroup"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("PayrollGroup", DbType.String, Value, "", "payrollgroup", False)
        End Set
    End Property
    Public Property PayrollLagDays() As Int16 Implements Base.BusinessBase.IResourcePayrollBase.PayrollLagDays
        Get
            Return IIf(mCPVars.GetProperty("PayrollLagDays") Is Nothing, 0, mCPVars.GetProperty("PayrollLagDays"))
        End Get
        Set(ByVal Value As Int16)
            mCPVars.SetProperty("PayrollLagDays", DbType.Int16, Value, "", "payrolllagdays", False)
        End Set
    End Property
    Public Property ResourceId() As String Implements Base.BusinessBase.IResourcePayrollBase.ResourceId
        Get
            ' Both the missing case and the all-zero GUID read as an empty string, which GetById
            ' and SetValues treat as no id. Or evaluates both sides; a missing value compares
            ' equal to "" in VB and raises no exception.
            Return IIf(mCPVars.GetProperty("ResourceId") Is Nothing Or mCPVars.GetProperty("ResourceId") = _NULLGUID, String.Empty, mCPVars.GetProperty("ResourceId"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("ResourceId", DbType.String, Value, "", "resourceid", False)
        End Set
    End Property
    Public Property VacationCarryOver() As Double Implements Base.BusinessBase.IResourcePayrollBase.VacationCarryOver
        Get
            Return IIf(mCPVars.GetProperty("VacationCarryOver") Is Nothing, 0.0, mCPVars.GetProperty("VacationCarryOver"))
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("VacationCarryOver", DbType.Double, Value, "", "vacationcarryover", False)
        End Set
    End Property
    Public Property NonWorkingDay() As String Implements Base.BusinessBase.IResourcePayrollBase.NonWorkingDay
        Get
            ' A missing value reads as "0000000", so callers always get a seven-character string
            ' even before a value is set.
            Return IIf(mCPVars.GetProperty("NonWorkingDay") Is Nothing, _NONWORKDAY, mCPVars.GetProperty("NonWorkingDay"))
        End Get
        Set(ByVal Value As String)
            mCPVars.SetProperty("NonWorkingDay", DbType.String, Value, "", "nonworkingday", False)
        End Set
    End Property
    Public Property ConversionToDay() As Double Implements Base.BusinessBase.IResourcePayrollBase.ConversionToDay
        Get
            Return IIf(mCPVars.GetProperty("ConversionToDay") Is Nothing, 0.0, mCPVars.GetProperty("ConversionToDay"))
        End Get
        Set(ByVal Value As Double)
            mCPVars.SetProperty("ConversionToDay", DbType.Double, Value, "", "conversiontoday", False)
        End Set
    End Property

    Public Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck Implements Base.BusinessBase.IResourcePayrollBase.BypassMetadataCheck
        Get
            ' Reads back the lowercase name written by the setter; a missing value or any
            ' unrecognised text gives CheckAll.
            If mCPVars.HasValue("BypassMetadataCheck") Then
                Select Case mCPVars.GetProperty("BypassMetadataCheck").ToString
                    Case "bypassall"
                        Return Albezo.Base.UIBase.CPMetadataCheck.BypassAll
                    Case "checkall"
                        Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
                    Case "onlymandatory"
                        Return Albezo.Base.UIBase.CPMetadataCheck.OnlyMandatory
                    Case Else
                        Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
                End Select
            Else
                Return Albezo.Base.UIBase.CPMetadataCheck.CheckAll
            End If
        End Get
        Set(ByVal Value As Albezo.Base.UIBase.CPMetadataCheck)
            ' Stored under the common-services name of the value (checkall, bypassall, onlymandatory), which the getter reads.
            mCPVars.SetProperty("BypassMetadataCheck", DbType.String, CType(Value, Albezo.CommonServices.BO.CPMetadataCheck).ToString.ToLower, "", "bypassmetadatacheck", False)
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Loads a payroll element (the resource's payroll section, or the web service's XML) into
    ''' this object, as the resource address does for its section: a resource id, when given, must
    ''' be valid and loads the stored values first; bypassmetadatacheck sets the switch (CheckAll
    ''' without it). With bNotInitialize False the object is reset first. Returns 0, or -9 when the
    ''' XML cannot be read or the resource id is invalid (the error holds -7 then).
    ''' </summary>
    Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        ' Errors are gathered on oExTemp and merged into mCPEx in Finally; any exception during
        ' parsing or loading sets the result to -9.
        Dim oExTemp As ApiException = mCPEx.Clone
        Dim xmlDoc As New Xml.XmlDocument
        Dim sKeyValue As String = String.Empty

        SetPropertiesByXML = 0

        Try
            oExTemp.SetSource(New StackFrame)

            ' The <root> wrapper is stripped only when "/root" appears after the first character,
            ' so the payroll element's parent becomes the document element.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", "")
                sXML = sXML.Replace("</root>", "")
            End If

            ' Bare ampersands are escaped first; without this, LoadXml throws on values such as "A
            ' & B". With bNotInitialize False the bag is reset after parsing succeeds, so a
            ' malformed document leaves the current values untouched.
            xmlDoc.LoadXml(CleanXMLString(sXML))
            If Not bNotInitialize Then
                initial()
            End If

            If Not xmlDoc.SelectSingleNode("//resourceid") Is Nothing Then
                sKeyValue = xmlDoc.SelectSingleNode("//resourceid").InnerText
            End If

            ' A valid id loads the stored record first, so the XML only overrides the fields it
            ' contains. An invalid id records -7 without leaving the Try, so the remaining nodes
            ' are still applied.
            If sKeyValue.Length > 0 Then
                If Not COMUtility.IsValidId(sKeyValue) Then
                    SetPropertiesByXML = -7
                    oExTemp.SetError(-7, "Invalid or missing ResourceId in xml string sXML", True)
                ElseIf Not _bCurrDataLoaded Then
                    SetPropertiesByXML = Me.GetById(sKeyValue)
                    If SetPropertiesByXML <> 0 Then
                        oExTemp.SetError(SetPropertiesByXML, "Error Retrieving current data.")
                        Exit Try
                    End If
                End If
            End If

            If Not xmlDoc.SelectSingleNode("//bypassmetadatacheck") Is Nothing Then
                Dim sBypassMetadataCheck As String = xmlDoc.SelectSingleNode("//bypassmetadatacheck").InnerText
                Me.BypassMetadataCheck = BypassMetadataCheckConvert(sBypassMetadataCheck, IsNumeric(sBypassMetadataCheck))
                ' The switch node is removed after it is read, so xmlNodeToEntity does not receive
                ' it as a payroll field.
                xmlDoc.DocumentElement.RemoveChild(xmlDoc.SelectSingleNode("//bypassmetadatacheck"))
            Else
                BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.CheckAll
            End If

            ' The //payroll element is located anywhere in the document and handed to
            ' xmlNodeToEntity.
            xmlNodeToEntity(xmlDoc.SelectSingleNode("//payroll"), False)

            SetPropertiesByXML = 0
        Catch ex As Exception
            SetPropertiesByXML = -9
            oExTemp.CopyError(ex, False)
        Finally
            mCPEx.CopyError(oExTemp)
            mCPEx.WriteLogs()
            oExTemp.Dispose()
            xmlDoc = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads the payroll values of one resource from its entity into the bag. An empty sId falls
    ''' back to ResourceId, and a non-empty one must be a valid id. Returns 0 on success, -7 for a
    ''' missing or malformed id, -10 when the resource is not found, the connection error code, or
    ''' -9 for any other failure.
    ''' </summary>
    Public Function GetById(Optional ByVal sId As String = "") As Integer Implements Base.BusinessBase.IResourcePayrollBase.GetById
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim iRetValue As Integer = -9
        Dim sNonWorkingDays As String

        Try

            Cpex.SetSource(mCPStk)
            mCPStk = Nothing

            _Action = CPObjectAction.Undefined
            InitializeGlobalContext()

            ' A connection failure is recorded directly on mCPEx rather than the local clone.
            If Not validateConnection() Then
                iRetValue = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(iRetValue, "", False, "")
                Exit Try
            End If
            Dim sResId As String = sId
            Cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Debug, sId, "Parameters sResId:")
            If sResId.Length = 0 Then
                If ResourceId <> String.Empty Then
                    sResId = ResourceId
                    ' The fallback id comes from this object's own property and skips the format
                    ' check below.
                    GoTo ContinueProc
                End If
                Cpex.SetError(-7, "Missing ResourceId in call to: GetById(Optional ByVal sId As String = String.Empty)", True, "")
                iRetValue = -7
                Exit Try
            End If

            If Not COMUtility.IsValidId(sResId, False) Then
                Cpex.SetError(-7, "Bad format for parameter sId passed in call to: GetById(Optional ByVal sId As String = String.Empty)", True, "")
                iRetValue = -7
                Exit Try
            End If

ContinueProc:
            ' Try to get the Resource Entity.
            Try
                ' An entity already held is used without comparing its id to sResId. When the data
                ' portal reports RecordNotFoundException, iRetValue becomes -10 and _oResource
                ' stays Nothing; the first field read below then throws, and the outer Catch
                ' returns -10.
                If _oResource Is Nothing Then _oResource = Resource.ResourceEntity.GetResource(New Guid(sResId), False)
            Catch oEx As Csla.DataPortalException When TypeOf oEx.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                iRetValue = -10
                Cpex.SetError(iRetValue, "The Resource does not exist.", True, "")
            End Try

            ResourceId = COMUtility.ValidatedId(sResId, True, True)


            ' Each nullable entity field is copied only when it holds a value, so unset fields
            ' keep whatever the bag already had.
            If Not COMUtility.DBNull2Nothing(_oResource.HoursPerDay) Is Nothing Then HoursPerDay = CType(_oResource.HoursPerDay, Double?)
            If Not COMUtility.DBNull2Nothing(_oResource.AnnualVacationHours) Is Nothing Then AnnualVacationHours = Convert.ToDouble(_oResource.AnnualVacationHours)
            If Not COMUtility.DBNull2Nothing(_oResource.HolidayCarryOver) Is Nothing Then VacationCarryOver = Convert.ToDouble(_oResource.HolidayCarryOver.Value)
            If Not COMUtility.DBNull2Nothing(_oResource.AnnualTargetHours) Is Nothing Then AnnualTargetHours = Convert.ToDouble(_oResource.AnnualTargetHours)
            PayrollGroup = COMUtility.DBNull2Nothing(_oResource.PayrollGroup)
            ' FirstPayroll is always copied as a date without a time.
            FirstPayroll = COMUtility.DBNull2Nothing(_oResource.FirstPayroll.Date)
            If Not COMUtility.DBNull2Nothing(_oResource.PayrollCycle) Is Nothing Then PayrollCycle = New Albezo.CommonServices.DataTypes.Identity(_oResource.PayrollCycle.ToString, _oResource.PayrollCycle.Name)
            If Not COMUtility.DBNull2Nothing(_oResource.CertificationCycle) Is Nothing Then CertificationCycle = New Albezo.CommonServices.DataTypes.Identity(_oResource.CertificationCycle.ToString, _oResource.CertificationCycle.Name)
            If Not COMUtility.DBNull2Nothing(_oResource.CertificationHours) Is Nothing Then CertificationHours = Convert.ToDouble(_oResource.CertificationHours)
            If Not COMUtility.DBNull2Nothing(_oResource.LieuTimeCarryOver) Is Nothing Then LieuCarryOver = Convert.ToDouble(_oResource.LieuTimeCarryOver.Value)
            If Not COMUtility.DBNull2Nothing(_oResource.HolidayCarryOver) Is Nothing Then VacationCarryOver = Convert.ToDouble(_oResource.HolidayCarryOver.Value)
            If Not COMUtility.DBNull2Nothing(_oResource.ConversionToDay) Is Nothing Then ConversionToDay = Convert.ToDouble(_oResource.ConversionToDay)

            ' Three stored forms are accepted. A one- to three-character value is read as a
            ' decimal bitmask and expanded Sunday first: "65" becomes "1000001". A seven-character
            ' 0/1 string is copied as is. Anything else, or an empty value, becomes "0000000".
            sNonWorkingDays = _oResource.NonWorkingDay
            If sNonWorkingDays <> String.Empty Then
                ' The regex excludes values containing '/', 'w' or 's' from the bitmask path; CLng
                ' then parses the remaining short values.
                If sNonWorkingDays.Length > 0 And sNonWorkingDays.Length < 4 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sNonWorkingDays, "[/w/s]") Then
                    NonWorkingDay = String.Concat(IIf(CShort(CLng(sNonWorkingDays) And SUNDAY), "1", "0"), _
                               IIf(CShort(CLng(sNonWorkingDays) And MONDAY), "1", "0"), _
                               IIf(CShort(CLng(sNonWorkingDays) And TUESDAY), "1", "0"), _
                               IIf(CShort(CLng(sNonWorkingDays) And WEDNESDAY), "1", "0"), _
                               IIf(CShort(CLng(sNonWorkingDays) And THURSDAY), "1", "0"), _
                               IIf(CShort(CLng(sNonWorkingDays) And FRIDAY), "1", "0"), _
                               IIf(CShort(CLng(sNonWorkingDays) And SATURDAY), "1", "0"))
                ElseIf sNonWorkingDays.Length = 7 And System.Text.RegularExpressions.Regex.IsMatch(sNonWorkingDays, "[0-1][0-1][0-1][0-1][0-1][0-1][0-1]") Then
                    NonWorkingDay = sNonWorkingDays
                Else
                    NonWorkingDay = _NONWORKDAY
                End If
            Else
                NonWorkingDay = _NONWORKDAY
            End If
            If Not COMUtility.DBNull2Nothing(_oResource.PayrollLagDays) Is Nothing Then PayrollLagDays = _oResource.PayrollLagDays
            If Not COMUtility.DBNull2Nothing(_oResource.ResourcePayrollUpdatedBy) Is Nothing Then UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(_oResource.ResourcePayrollUpdatedBy.ToString, _oResource.ResourcePayrollUpdatedBy.Name, _oResource.ResourcePayrollUpdatedBy.AlternateName, COMUtility.DBNull2Nothing(_oResource.ResourcePayrollUpdatedOn.Date))

            ' The properties that are not needed for compatibility.
            ' =====================================================
            BypassMetadataCheck = Nothing
            iRetValue = 0
            ' Marks the bag as loaded, so SetValues and SetPropertiesByXML do not fetch the record
            ' again.
            _bCurrDataLoaded = True

        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
        End Try
        Return iRetValue
    End Function
    ''' <summary>
    ''' Saves the payroll values into the resource entity. The steps run in this order: connection
    ''' and id checks, merge of stored values the caller did not set (SetValues), UpdatedBy
    ''' defaults, InitializeOnAdd, ValidateMe, entity load, copy, save. Returns 0 after a successful
    ''' save, -1 when saving fails or the entity is not savable, and -9, -10 or the connection code
    ''' for the earlier failures.
    ''' </summary>
    Public Function Update() As Integer Implements Base.BusinessBase.IResourcePayrollBase.Update
        Dim Cpex As ApiException = mCPEx.Clone()
        Dim mCPStk As New System.Diagnostics.StackFrame
        Dim bIsValidId As Boolean
        Dim iRetValue As Integer = -9
        Try
            Cpex.SetSource(mCPStk)
            mCPStk = Nothing
            ' Operation context.
            _Action = CPObjectAction.Edit

            InitializeGlobalContext()
            If Not validateConnection() Then
                iRetValue = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(iRetValue, "", False, "")
                Exit Try
            End If


            bIsValidId = COMUtility.IsValidId(ResourceId, False)
            If Not bIsValidId Then
                iRetValue = -9
                Cpex.SetError(iRetValue, "Invalid ResourceId set for payroll object.", True, "")
            Else
                If Not ResourceExists(ResourceId) Then
                    iRetValue = -10
                    Cpex.SetError(iRetValue, "Resource not found.", True, "")
                End If
                ' Stored values are merged in only when nothing is loaded yet and no entity was
                ' supplied; with a supplied entity, unset fields keep their defaults from
                ' InitializeOnAdd.
                If _bCurrDataLoaded = False And _oResource Is Nothing Then
                    iRetValue = SetValues(ResourceId)
                    If Not (iRetValue = 0) Then Cpex.SetError(iRetValue, "Error in method SetValues", True, "")
                End If

            End If

            ' A signature with no person gets the connection's current user and today's date;
            ' UpdatedOn is then forced to today in either case.
            If UpdatedBy.ActionPerson.Id = _NULLGUID Or UpdatedBy.ActionPerson.Id = String.Empty Then UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId, Now.Date)
            mCPVars.SetProperty("UpdatedOn", DbType.Date, Now.Date, "", "", False)
            'set the data as setvalues is not called if none of the resource payroll attributes are set
            InitializeOnAdd()
            If Not ValidateMe() Then
                ' Cpex is itself an exception; throwing it leaves Update through the outer Catch
                ' with iRetValue as it stands. ValidateMe's own errors are merged into mCPEx, so
                ' this test sees only errors recorded in this method, such as an invalid or
                ' missing resource.
                If Cpex.HasError Then Throw Cpex
                iRetValue = -9
                Cpex.SetError(iRetValue, "Validation failed.", True, "")

            End If

            If _oResource Is Nothing Then _oResource = Resource.ResourceEntity.GetResource(New Guid(ResourceId), False)

            ' Populate the Generated Resource Entity.
            PopulateResourceEntityforPayroll()

            ' IsSavable is the CSLA flag for an object that is changed and valid. Save returns a
            ' new instance, which is why _oResource is reassigned.
            If _oResource.IsSavable Then
                Try
                    _oResource = _oResource.Save()
                    iRetValue = 0
                Catch oEx As Exception
                    iRetValue = -1
                    Cpex.CopyError(oEx, True)
                End Try
            Else
                iRetValue = -1
                Dim rule As Csla.Rules.BrokenRule
                Dim sBRErr As StringBuilder = New StringBuilder
                ' Each broken rule's name and description goes on its own line, and the whole text
                ' is recorded as error -1.
                For Each rule In _oResource.GetAllBrokenRules
                    sBRErr.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                    sBRErr.AppendLine()
                Next
                Cpex.SetError(-1, sBRErr.ToString, False, "")
            End If
        Catch oEx As Exception
            Cpex.CopyError(oEx, True)
        Finally
            mCPEx.CopyError(Cpex, False)
            mCPEx.WriteLogs(False)
            Cpex.Dispose()
        End Try
        Return iRetValue
    End Function

#End Region

#End Region

End Class

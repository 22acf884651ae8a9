' Acts as a COM-visible business object for request demand rows, each tying a workgroup, an
' optional resource and an optional function to a start date, an end date, effort hours and three
' flags. Field values live in the mCPVars property bag, which initial sets up and the private
' properties read and write. validateMe walks an XML batch of r rows and checks each known column.
' It loads and locks rows that carry an existing RequestDemandId, fills absent fields from the
' stored row or from defaults, and keeps the rewritten XML in _sXmlToSave. The read side queries
' the RequestDemand table with joined names and turns rows into the REQDEMANDTEMPLATE shape
' through toXML, and each method collects errors on a clone of mCPEx before handing them back.
Imports System.Data.SqlClient
Imports System.EnterpriseServices
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Runtime.InteropServices
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase


''' <summary>
''' The Guid attribute fixes the COM class identity and AutoDual exposes a dual class interface to
''' COM clients; ClassId below repeats the same GUID, so the two must change together.
''' </summary>
<Guid("8655A880-D7F5-4344-8872-57E6F12833C2"), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ApiRequestDemand
    Inherits APIBase
    Implements IRequestDemandBase, IApiRequestDemand

#Region "Enum Definitions"

    Friend Const ClassId As String = "8655A880-D7F5-4344-8872-57E6F12833C2"
    ''' <summary>
    ''' Version text returned through IBusinessBase.mVersion; being a constant, every instance
    ''' reports the same value.
    ''' </summary>
    Const _mVersion As String = "15.00"
    Public ReadOnly Property mVersion As String Implements IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Passed as the first argument to ApiMetadata.Validate in validateMetadata, for both the add
    ''' and the modify checks.
    ''' </summary>
    Private _Entity As CPEntity = CPEntity.RequestDemand
    Public ReadOnly Property Entity As CPEntity Implements IBusinessBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    ''' <summary>
    ''' Empty shape shared by the read and validate sides: toXML clones the single r element once
    ''' per data row, fills its children by element name and finally removes this blank r, while
    ''' GetByRequestID and toXML return the template unchanged when there is nothing to show.
    ''' Element names are matched case-sensitively in the Select Case blocks, so renaming one here
    ''' means renaming the matching Case too. toXML leaves the checkall block as it is.
    ''' </summary>
    Public Const REQDEMANDTEMPLATE = _
         "<root><r status=''>" &
         "<RequestDemandId/>" & _
         "<rid/>" &
         "<resourcename/>" & _
         "<resourcealternatename/>" &
         "<wid/>" &
         "<workgroupname/>" &
         "<workgroupalternatename/>" &
         "<fid/>" &
         "<functionname/>" &
         "<durationchange/>" & _
         "<sdate/>" &
         "<edate/>" &
         "<hrs/>" &
         "<softbooked/>" &
         "<updateavailability/>" & _
         "<showontimesheet/>" & _
         "</r><checkall><softbooked/><updateavailability/><showontimesheet/></checkall></root>"
#End Region

#Region "Class Member Variables that map to database field"
    ''' <summary>
    ''' Resets every field to its starting state and is called once by the constructor. mCPVars must
    ''' be created before setMetadataFields and before the Resource, RDFunction and Workgroup
    ''' setters run, because all of them write into that bag. A new object starts as AddNew with the
    ''' default metadata check.
    ''' </summary>
    Protected Overloads Overrides Sub initial()
        MyBase.initial()
        mCPVars = New CPVariable
        _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        _RequestId = String.Empty
        _RequestNum = String.Empty
        _sXmlToSave = String.Empty
        _SetShowOnTimeToFalse = False
        _xmlRDLocked = String.Empty
        _Action = CPObjectAction.AddNew
        _BypassMetadataCheck = CPMetadataCheck.Default
        setMetadataFields()
        ' Seeds empty Identity objects so code such as validateMe can assign Resource.Id,
        ' RDFunction.Id and Workgroup.Id without first creating the object.
        Resource = New Identity
        RDFunction = New Identity
        Workgroup = New Identity
    End Sub

    ''' <summary>
    ''' Registers five fields with their property key and DbType; the key RDFunction is paired with
    ''' the name Function in the other two arguments. Dates, effort and ids are not registered here;
    ''' their setters pass a DbType to SetProperty instead.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("Resource", "Resource", "Resource", DbType.Object)
            .SetMetadata("RDFunction", "Function", "Function", DbType.Object)
            .SetMetadata("Softbooked", "Softbooked", "Softbooked", DbType.Boolean)
            .SetMetadata("UpdateAvailability", "UpdateAvailability", "UpdateAvailability", DbType.Boolean)
            .SetMetadata("ShowOnTimesheet", "ShowOnTimesheet", "ShowOnTimesheet", DbType.Boolean)
        End With
    End Sub

    Private _BypassMetadataCheck As CPMetadataCheck
    ''' <summary>
    ''' When set to SkipMetadata, validateMe skips both the fill-in of absent fields and the
    ''' metadata check; the value is also forwarded to ApiMetadata.Validate.
    ''' </summary>
    Public Property BypassMetadataCheck() As CPMetadataCheck
        Get
            Return _BypassMetadataCheck
        End Get
        Set(ByVal value As CPMetadataCheck)
            _BypassMetadataCheck = value
        End Set
    End Property

    ''' <summary>
    ''' Checks an XML batch of r rows and, when nothing fails, keeps the rewritten batch in
    ''' _sXmlToSave and returns True. Each row is parsed into a fresh ApiRequestDemand; a row with
    ''' an existing RequestDemandId is also loaded into a second object, locked and compared, and
    ''' its absent fields are filled from the stored row or from defaults. Required fields, number
    ''' ranges, flag values and date order are checked per row, errors from every row are gathered,
    ''' and any single error makes the whole batch return False.
    ''' </summary>
    Private Function validateMe(ByVal sXmlRequestDemand As String) As Boolean
        ' Errors are gathered on a clone of mCPEx and copied back in the Finally block, so mCPEx
        ' sees them whichever way the method ends.
        Dim oException As ApiException = mCPEx.Clone
        oException.SetSource(New StackFrame())
        Dim oXML As New Xml.XmlDocument        'in case user creats invalid xml
        Dim oRequestDemandNodes As Xml.XmlNodeList
        Dim oRows As Xml.XmlNodeList

        validateMe = False
        Try
            '--- Check validity of xml
            If sXmlRequestDemand.Length() > 0 Then
                Try
                    oXML.LoadXml(sXmlRequestDemand)

                    ' The first node of the document must be named root in any letter case; a
                    ' leading XML declaration or comment becomes FirstChild and trips this check.
                    If oXML.FirstChild.Name.ToLower() <> "root" Then
                        oException.SetError(CPErrors.CP_E_XmlRootTagMissing, "Tag <root></root> is missing in the xmlRequestDemand.", CPERRMLevel.CPERRML_MED)
                    End If
                    ' A root element sitting directly inside root is reported as a duplicate root.
                    If oXML.FirstChild.FirstChild.Name.ToLower() = "root" Then
                        oException.SetError(CPErrors.CP_E_XmlMoreThanOneRootTag, "More than one <root></root> tags exist in the xmlRequestDemand.", CPERRMLevel.CPERRML_MED)
                    End If
                Catch er As Exception
                    oException.SetError(CPErrors.CP_E_XmlLoadError, "Load XML failed.")
                    oException.CopyError(er, True)
                End Try
            End If
            If oXML Is Nothing Then oException.SetError(CPErrors.CP_E_XmlLoadError, "Load XML failed.", CPERRMLevel.CPERRML_MED)  'error if cannot load xml

            ' The //r path finds r elements at any depth, so rows nested below other elements are
            ' processed too.
            oRequestDemandNodes = oXML.SelectNodes("//r")
            If oRequestDemandNodes Is Nothing Then
                oException.SetError(CPErrors.CP_E_XmlNodeDoesNotExist, "Node [//r] does not exist.", CPERRMLevel.CPERRML_MED)
            End If
            Dim iRow As Integer  'row index
            Dim iCol As Integer  'col index

            ' Rows are handled one by one; after an error is recorded the loop carries on, and
            ' only the HasError test after the loop decides whether anything is kept.
            For iRow = 0 To oRequestDemandNodes.Count - 1
                oException.SetLogs(CPLogLevelType.Mid, "Processing row:" & iRow + 1)
                oRows = oRequestDemandNodes(iRow).ChildNodes
                If oRows Is Nothing Then
                    oException.SetError(CPErrors.CP_E_XmlNodeDoesNotExist, "There are no childnodes in this row.")
                    Exit For    'no child nodes
                End If
                ' oRequestDemand gathers the values sent for this row; oOldRD receives the stored
                ' record when a RequestDemandId is given, for the change test and as the source of
                ' values the row leaves out.
                Dim oRequestDemand As ApiRequestDemand = New ApiRequestDemand
                Dim oOldRD As ApiRequestDemand = New ApiRequestDemand
                ' A missing RequestDemandId element is added as the first child, so the row is
                ' treated as new and later inserts of rid have an anchor to follow. ChildNodes is
                ' a live list, so the new element also shows up in the column loop below.
                If oRequestDemandNodes(iRow).SelectSingleNode("RequestDemandId") Is Nothing Then
                    oRequestDemandNodes(iRow).InsertBefore(oXML.CreateElement("RequestDemandId"), oRequestDemandNodes(iRow).FirstChild)
                End If
                ' Every row gets a durationchange element reset to 0; it becomes 1 later only for
                ' a modified row whose dates or effort differ from the stored record. Assigning
                ' the number writes its text, 0 or 1.
                If oRequestDemandNodes(iRow).SelectSingleNode("durationchange") Is Nothing Then
                    oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("durationchange"), oRequestDemandNodes(iRow).LastChild)
                End If
                oRequestDemandNodes(iRow).SelectSingleNode("durationchange").InnerText() = 0
                '-------------- Process each col
                For iCol = 0 To oRows.Count - 1
                    ' Continue For inside this Select skips to the next column of the same row,
                    ' not the next row; the row's required and date checks still run afterwards.
                    Select Case oRows(iCol).Name
                        ' A non-empty id marks the row as Modify and must load through
                        ' oOldRD.GetById, where any return other than 0 counts as failure. Only
                        ' after a successful load is the record locked with type RED; a non-empty
                        ' return from lockUnlockRecord is reported as Locked By and becomes an
                        ' error. An empty id makes the row AddNew.
                        Case "RequestDemandId"
                            If oRows(iCol).InnerText.Length > 0 Then
                                If Not COMUtility.IsValidId(oRows(iCol).InnerText) Then
                                    oException.SetError(CPErrors.CP_E_InvalidId, "id:RequestDemandId")
                                    Continue For
                                Else
                                    oRequestDemand.RequestDemandId = oRows(iCol).InnerText
                                    oRequestDemand._Action = CPObjectAction.Modify
                                    ' oOldRD borrows this object's connection, so the load runs
                                    ' against the same database as the rest of the batch.
                                    oOldRD.CPConnection = mCPCon
                                    If oOldRD.GetById(oRequestDemand.RequestDemandId) <> 0 Then
                                        oException.SetError(CPErrors.CP_E_GetByIDFailed, "id: " & oRows(iCol).InnerText())
                                        Continue For
                                    End If
                                End If
                                '---  try to lock record
                                Dim sLockedBy As String = lockUnlockRecord("RED", oRequestDemand.RequestDemandId, True)
                                If sLockedBy.Length() > 0 Then
                                    oException.SetError(CPErrors.CP_E_LockFailed_BY, String.Format("[{0}].  Locked By: {1}", oRows(iCol).InnerText, sLockedBy))
                                    Continue For
                                Else
                                    ' Locked ids accumulate in _xmlRDLocked across rows and across
                                    ' calls; only initial clears it, and the success path wraps
                                    ' the list in rdlocked.
                                    _xmlRDLocked &= "<RequestDemandId>" & oRequestDemand.RequestDemandId & "</RequestDemandId>"
                                End If
                            Else
                                oRequestDemand._Action = CPObjectAction.AddNew
                            End If
                        ' rid and fid pass True as the second argument to IsValidId, which
                        ' RequestDemandId and wid do not; an empty rid or fid sets nothing, so the
                        ' fill-in step below can supply it.
                        Case "rid"
                            If oRows(iCol).InnerText.Length > 0 Then
                                If Not COMUtility.IsValidId(oRows(iCol).InnerText, True) Then
                                    oException.SetError(CPErrors.CP_E_InvalidId, "rid:ResourceId")
                                    Continue For
                                Else
                                    oRequestDemand.Resource.Id = oRows(iCol).InnerText
                                End If
                            End If
                        ' An empty wid sets nothing here; the required check after the loop tests
                        ' Workgroup through mCPVars.HasValue.
                        Case "wid"
                            If oRows(iCol).InnerText.Length > 0 Then
                                If Not COMUtility.IsValidId(oRows(iCol).InnerText) Then
                                    oException.SetError(CPErrors.CP_E_InvalidId, "wid:WorkgroupId")
                                    Continue For
                                Else
                                    oRequestDemand.Workgroup.Id = oRows(iCol).InnerText
                                End If
                            End If
                        Case "fid"
                            If oRows(iCol).InnerText.Length > 0 Then
                                If Not COMUtility.IsValidId(oRows(iCol).InnerText, True) Then
                                    oException.SetError(CPErrors.CP_E_InvalidId, "fid:FunctionId")
                                    Continue For
                                Else
                                    oRequestDemand.RDFunction.Id = oRows(iCol).InnerText
                                End If
                            End If
                        ' Dates must be non-empty and accepted by IsDate; the text is then
                        ' converted to Date on assignment under the current culture's date rules.
                        Case "sdate"
                            If oRows(iCol).InnerText.Length = 0 OrElse Not IsDate(oRows(iCol).InnerText) Then
                                oException.SetError(CPErrors.CP_E_InvalidValue, "sdate:StartDate")
                                Continue For
                            Else
                                oRequestDemand.StartDate = oRows(iCol).InnerText
                            End If
                        Case "edate"
                            If oRows(iCol).InnerText.Length = 0 OrElse Not IsDate(oRows(iCol).InnerText) Then
                                oException.SetError(CPErrors.CP_E_InvalidValue, "edate:EndDate")
                                Continue For
                            Else
                                oRequestDemand.EndDate = oRows(iCol).InnerText
                            End If
                        ' Effort must be above 0 and at most 999999999.99: 8 passes, while 0 and
                        ' -2 are rejected. CDbl raises on text that is not numeric, which the
                        ' outer Catch turns into a failed batch.
                        Case "hrs"  'effort hours
                            If oRows(iCol).InnerText.Length = 0 OrElse (CDbl(oRows(iCol).InnerText) <= 0 Or CDbl(oRows(iCol).InnerText) > 999999999.99) Then
                                oException.SetError(CPErrors.CP_E_InvalidNumber, "hrs:Efforts")
                                Continue For
                            Else
                                oRequestDemand.Effort = oRows(iCol).InnerText
                            End If
                        ' Each flag accepts only text whose numeric value is 0 or 1: 1 stores
                        ' True, 0 stores False, 2 is rejected. The same check repeats for
                        ' updateavailability and showontimesheet.
                        Case "softbooked"
                            If oRows(iCol).InnerText.Length = 0 OrElse (CDbl(oRows(iCol).InnerText) <> 1 AndAlso CDbl(oRows(iCol).InnerText) <> 0) Then
                                oException.SetError(CPErrors.CP_E_BadBoolFormat, "SoftBooked")
                                Continue For
                            Else
                                oRequestDemand.Softbooked = CBool(oRows(iCol).InnerText)
                            End If
                        Case "updateavailability"
                            If oRows(iCol).InnerText.Length = 0 OrElse (CDbl(oRows(iCol).InnerText) <> 1 AndAlso CDbl(oRows(iCol).InnerText) <> 0) Then
                                oException.SetError(CPErrors.CP_E_BadBoolFormat, "updateavailability")
                                Continue For
                            Else
                                oRequestDemand.UpdateAvailability = CBool(oRows(iCol).InnerText)
                            End If
                        Case "showontimesheet"
                            If oRows(iCol).InnerText.Length = 0 OrElse (CDbl(oRows(iCol).InnerText) <> 1 AndAlso CDbl(oRows(iCol).InnerText) <> 0) Then
                                oException.SetError(CPErrors.CP_E_BadBoolFormat, "showontimesheet")
                                Continue For
                            Else
                                oRequestDemand.ShowOnTimesheet = CBool(oRows(iCol).InnerText)
                            End If
                    End Select
                Next iCol
                oRows = Nothing
                ' Workgroup, StartDate, EndDate and Effort are required for every row, new or
                ' modified; resource, function and the flags are optional here.
                If Not oRequestDemand.mCPVars.HasValue("Workgroup") Then
                    oException.SetError(CPErrors.CP_E_RequiredValue, "wid: Workgroupid is required.")
                End If
                If Not oRequestDemand.mCPVars.HasValue("StartDate") Then
                    oException.SetError(CPErrors.CP_E_RequiredValue, "sdate: StartDate is required.")
                End If
                If Not oRequestDemand.mCPVars.HasValue("EndDate") Then
                    oException.SetError(CPErrors.CP_E_RequiredValue, "edate: EndDate is required.")
                End If
                If Not oRequestDemand.mCPVars.HasValue("Effort") Then
                    oException.SetError(CPErrors.CP_E_RequiredValue, "hrs: Effort hours is required.")
                End If
                ' A start later than the end is an error; equal dates pass, so a single-day demand
                ' is allowed.
                If IsNothing(oRequestDemand.StartDate) = False AndAlso IsNothing(oRequestDemand.EndDate) = False Then
                    If oRequestDemand.StartDate > oRequestDemand.EndDate Then
                        oException.SetError(CPErrors.CP_E_DateFromMustSmall, "sStartDate")
                    End If
                End If
                ' Only an error-free modified row is compared with its stored version; a change to
                ' start, end or effort flips durationchange to 1, while changes to flags or
                ' resource leave it at 0.
                If Not oException.HasError Then
                    If oRequestDemand._Action = CPObjectAction.Modify Then
                        If oRequestDemand.StartDate <> oOldRD.StartDate _
                        Or oRequestDemand.EndDate <> oOldRD.EndDate _
                        Or oRequestDemand.Effort <> oOldRD.Effort Then
                            oRequestDemandNodes(iRow).SelectSingleNode("durationchange").InnerText() = 1
                        End If
                    End If
                End If
                '--- validate metadata
                If Not oException.HasError AndAlso BypassMetadataCheck <> CPMetadataCheck.SkipMetadata Then
                    If oRequestDemand._Action = CPObjectAction.Modify Then
                        If Not oRequestDemand.mCPVars.HasValue("Resource") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("rid"), oRequestDemandNodes(iRow).SelectSingleNode("RequestDemandId"))
                            oRequestDemandNodes(iRow).SelectSingleNode("rid").InnerText() = oOldRD.Resource.Id
                            oRequestDemand.Resource.Id = oOldRD.Resource.Id
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("RDFunction") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("fid"), oRequestDemandNodes(iRow).SelectSingleNode("rid"))
                            oRequestDemandNodes(iRow).SelectSingleNode("fid").InnerText() = oOldRD.RDFunction.Id
                            oRequestDemand.RDFunction.Id = oOldRD.RDFunction.Id
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("Softbooked") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("SoftBooked"), oRequestDemandNodes(iRow).SelectSingleNode("hrs"))
                            ' Stored flags are written back as 1 or 0, the same form the column
                            ' loop accepts.
                            oRequestDemandNodes(iRow).SelectSingleNode("SoftBooked").InnerText() = IIf(oOldRD.Softbooked, 1, 0)
                            oRequestDemand.Softbooked = oOldRD.Softbooked
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("UpdateAvailability") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("UpdateAvailability"), oRequestDemandNodes(iRow).SelectSingleNode("SoftBooked"))
                            oRequestDemandNodes(iRow).SelectSingleNode("UpdateAvailability").InnerText() = IIf(oOldRD.UpdateAvailability, 1, 0)
                            oRequestDemand.UpdateAvailability = oOldRD.UpdateAvailability
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("ShowOnTimesheet") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("showontimesheet"), oRequestDemandNodes(iRow).SelectSingleNode("UpdateAvailability"))
                            oRequestDemandNodes(iRow).SelectSingleNode("showontimesheet").InnerText() = IIf(oOldRD.ShowOnTimesheet, 1, 0)
                            oRequestDemand.ShowOnTimesheet = oOldRD.ShowOnTimesheet
                        End If
                    End If
                    ' Metadata results come back as logs; any entries are copied onto this call's
                    ' error record and a low-level metadata error is set, which fails the batch.
                    Dim oMDCheck As CPLogs = validateMetadata(oRequestDemand, oOldRD)
                    If oMDCheck.Count > 0 Then
                        For i = 0 To oMDCheck.Count - 1
                            oException.AddLog(oMDCheck(i))
                        Next
                        oException.SetError(CPErrors.CP_E_MetadataVal, String.Empty, CPERRMLevel.CPERRML_LOW)
                    End If
                    ' New rows get defaults for absent fields only in the XML, after metadata
                    ' validation has already run: empty rid and fid, SoftBooked 1,
                    ' UpdateAvailability 0 and showontimesheet 0.
                    If oRequestDemand._Action = CPObjectAction.AddNew Then
                        '--- add default values for undefined required fields
                        If Not oRequestDemand.mCPVars.HasValue("Resource") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("rid"), oRequestDemandNodes(iRow).SelectSingleNode("RequestDemandId"))
                            oRequestDemandNodes(iRow).SelectSingleNode("rid").InnerText() = String.Empty
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("RDFunction") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("fid"), oRequestDemandNodes(iRow).SelectSingleNode("rid"))
                            oRequestDemandNodes(iRow).SelectSingleNode("fid").InnerText() = String.Empty
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("SoftBooked") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("SoftBooked"), oRequestDemandNodes(iRow).SelectSingleNode("hrs"))
                            oRequestDemandNodes(iRow).SelectSingleNode("SoftBooked").InnerText() = 1  'if not specify set default to true
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("UpdateAvailability") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("UpdateAvailability"), oRequestDemandNodes(iRow).SelectSingleNode("SoftBooked"))
                            oRequestDemandNodes(iRow).SelectSingleNode("UpdateAvailability").InnerText() = 0
                        End If
                        If Not oRequestDemand.mCPVars.HasValue("ShowOnTimesheet") Then
                            oRequestDemandNodes(iRow).InsertAfter(oXML.CreateElement("showontimesheet"), oRequestDemandNodes(iRow).SelectSingleNode("UpdateAvailability"))
                            oRequestDemandNodes(iRow).SelectSingleNode("showontimesheet").InnerText() = 0
                        End If
                    End If
                End If
                ' When _SetShowOnTimeToFalse is set, showontimesheet is forced to 0 on every row
                ' whatever was sent; initial sets it False.
                If _SetShowOnTimeToFalse Then
                    oRequestDemandNodes(iRow).SelectSingleNode("showontimesheet").InnerText() = 0
                End If
                oOldRD = Nothing
                oRequestDemand = Nothing
            Next iRow
            '--- validate errors
            If Not oException.HasError() Then
                '--- set to add new and return true
                _sXmlToSave = oXML.InnerXml
                ' On success the whole rewritten document, with inserted ids, flags and
                ' durationchange values, has been kept in _sXmlToSave, and the locked ids are
                ' wrapped once in an rdlocked element.
                If _xmlRDLocked.Length > 0 Then _xmlRDLocked = "<rdlocked>" & _xmlRDLocked & "</rdlocked>"
                validateMe = True
            End If
            ' The document is emptied once its text has been copied out.
            oXML.RemoveAll()
        Catch e As Exception
            ' Unexpected exceptions, such as CDbl on non-numeric hrs, end the whole batch with
            ' False and leave _sXmlToSave as it was.
            oException.CopyError(e)
            validateMe = False
        Finally
            oRequestDemandNodes = Nothing
            oRows = Nothing
            oXML = Nothing
            ' Runs on every exit, so mCPEx receives this call's errors and logs are written even
            ' after an exception.
            mCPEx.CopyError(oException)
            oException.WriteLogs()
            oException.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Holds the rewritten XML from the last validateMe call that passed; a failed call leaves the
    ''' previous value in place.
    ''' </summary>
    Private _sXmlToSave As String

    ''' <summary>
    ''' Picks the ApiMetadata.Validate call by the row's action: AddNew sends entity, property bag,
    ''' bypass setting and action, while Modify also sends the id and the stored record's mCPVars,
    ''' so objOriginal must be given for a Modify row. Any other action, or an exception, returns an
    ''' empty CPLogs. Errors reach mCPEx only when the clone has one, and it is the returned logs
    ''' that validateMe uses to fail a row.
    ''' </summary>
    Private Function validateMetadata(ByVal oRequestDemand As ApiRequestDemand, Optional ByVal objOriginal As ApiRequestDemand = Nothing) As CPLogs
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        Dim oMDCheck As New CPLogs
        Dim oApiMetadata As ApiMetadata = New ApiMetadata
        oApiMetadata.CPConnection = mCPCon
        Try
            '--- check through add/update
            If oRequestDemand._Action = CPObjectAction.AddNew Then
                oException.SetLogs(CPLogLevelType.Mid, "Metadata Validation on New RequestDemand")
                With oRequestDemand
                    oMDCheck = oApiMetadata.Validate(._Entity, .mCPVars, ._BypassMetadataCheck, ._Action)
                End With
            End If
            If oRequestDemand._Action = CPObjectAction.Modify Then
                With oRequestDemand
                    oException.SetLogs(CPLogLevelType.Mid, "Metadata Validation on RequestDemandId: " & .RequestDemandId)
                    oMDCheck = oApiMetadata.Validate(._Entity, .mCPVars, .BypassMetadataCheck, ._Action, .RequestDemandId, objOriginal.mCPVars)
                End With
            End If
        Catch e As Exception
            oException.CopyError(e)
        Finally
            oApiMetadata = Nothing
        End Try
        If oException.HasError Then
            mCPEx.CopyError(oException, True)
        End If
        oException.WriteLogs()
        oException.Dispose()
        Return oMDCheck
    End Function

    ''' <summary>Retrieve request information</summary>
    ''' <param name="sRequestId">Request Id</param>
    Private Function getRequestInfo(ByVal sRequestId As String) As System.Data.DataSet
        ' Reads number, type and status of one request through DBAccess; the id is sent as a Guid
        ' parameter bound to the ? placeholder. A thrown query leaves ds as Nothing with the error
        ' copied to mCPEx. WITH (NOLOCK) reads without taking shared locks, so uncommitted rows
        ' may be seen.
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        Dim params As New ArrayList
        Dim sSql As String
        Dim ds As System.Data.DataSet = Nothing
        Try
            '--- validate
            validateConnection()
            ' DBAccess is built from the connection string with the SqlClient provider name,
            ' unlike the other readers here, which go through ApiLookup.
            Dim oDB As DBAccess = New DBAccess(mCPCon.ConnectionString, "SqlClient")
            sSql = "Select RequestNum,RequestType,RequestStatus from Request WITH (NOLOCK)  where RequestId = ?"
            params.Add(New CPDBParameter("@RequestId", DbType.Guid, COMUtility.String2Guid(sRequestId)))
            ds = oDB.ExecuteDataSet(sSql, params, , , 0)
        Catch e As Exception
            oException.CopyError(e)
        Finally
            mCPEx.CopyError(oException)
            oException.WriteLogs()
            oException.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Loads one stored row into this instance's properties and returns a CPErrors code: CP_CALL_OK
    ''' only when a row is found, CP_E_InvalidArg for a malformed id, and CP_FAIL otherwise,
    ''' including no matching row and lookup errors. validateMe calls it on a fresh oOldRD and tests
    ''' the result against 0.
    ''' </summary>
    Private Function GetById(ByVal sId As String) As Integer
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        Dim ds As System.Data.DataSet = Nothing
        Dim oAL As ApiLookup = Nothing
        Dim params As New ArrayList
        Try
            ' Starting at CP_FAIL makes every early Exit Function report failure unless a row is
            ' found.
            GetById = CPErrors.CP_FAIL
            'Validate Input
            mCPEx.SetLogs(CPLogLevelType.High, sId, "RequestDemandId")
            If Not COMUtility.IsValidId(sId) Then
                ' The bad-id error goes onto mCPEx directly rather than the clone; the Finally
                ' then copies the clone's errors in as well.
                mCPEx.SetError(CPErrors.CP_E_InvalidArg, "RequestDemandId")
                GetById = CPErrors.CP_E_InvalidArg
                Exit Function
            End If
            '--- validate
            validateConnection()
            '-----------------
            Dim sSql As String = _
            "SELECT rd.RequestDemandId, ISNULL(rd.ResourceId,'00000000-0000-0000-0000-000000000000') ResourceId, ISNULL(rd.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId, " & _
            "rd.StartDate, rd.EndDate, rd.Effort, rd.Softbooked, rd.UpdateAvailability, rd.ShowOnTimesheet FROM RequestDemand rd WITH (NOLOCK) WHERE rd.RequestDemandId = ? "
            params.Add(New CPDBParameter("@RequestdemandId", DbType.Guid, COMUtility.String2Guid(sId)))
            '---
            oAL = New ApiLookup
            oAL.CPConnection = mCPCon
            ' The query runs through ApiLookup as plain text with the id bound as a Guid.
            ds = oAL.executeDataSet(sSql, params, CommandType.Text)
            '---check of an exception has occurred
            If oAL.CPException.HasError Then
                oException.CopyError(oAL.CPException)
                oAL.Dispose()
                ' A lookup error ends the call with the CP_FAIL code set above.
                Exit Function
            End If
            oAL.Dispose()
            If ds.Tables.Count > 0 Then
                ' An empty result keeps CP_FAIL and leaves the properties as initial set them.
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Values are taken from the first row only; ids come back as text, and dates,
                    ' effort and flags pass through DBNull2Empty with their DbType.
                    RequestDemandId = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("RequestDemandId").ToString, DbType.String)
                    Resource.Id = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("ResourceId").ToString, DbType.String)
                    RDFunction.Id = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("FunctionId").ToString, DbType.String)
                    StartDate = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("StartDate"), DbType.Date)
                    EndDate = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("EndDate"), DbType.Date)
                    Effort = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("Effort"), DbType.Decimal)
                    Softbooked = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("Softbooked"), DbType.Boolean)
                    UpdateAvailability = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("UpdateAvailability"), DbType.Boolean)
                    ShowOnTimesheet = COMUtility.DBNull2Empty(ds.Tables(0).Rows(0).Item("ShowOnTimesheet"), DbType.Boolean)
                    GetById = CPErrors.CP_CALL_OK
                End If
            End If
        Catch e As Exception
            oException.CopyError(e)
            GetById = CPErrors.CP_FAIL
        Finally
            If Not oAL Is Nothing Then oAL.Dispose()
            If Not ds Is Nothing Then ds.Dispose()
            ds = Nothing
            mCPEx.CopyError(oException)
            oException.WriteLogs()
            oException.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks ApiLookup whether a RequestDemand row with this id exists and returns its answer, or
    ''' False after an exception. Unlike the methods that copy errors, the Finally assigns the clone
    ''' itself to mCPEx.
    ''' </summary>
    Private Function Exists(ByVal sId As String) As Boolean
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        oException.SetLogs(CPLogLevelType.High, sId, "sId:")
        Try
            If Not COMUtility.IsValidId(sId) Then
                oException.SetError(CPErrors.CP_E_InvalidArg, "[sId]", CPERRMLevel.CPERRML_MED)
            End If
            '--- validate
            validateConnection()
            '-----------------
            Dim sSql As String = _
            "SELECT 1 FROM RequestDemand WITH (NOLOCK)  WHERE RequestDemandId=?"
            Dim params As New ArrayList
            params.Add(New CPDBParameter("@RequestDemandId", DbType.Guid, COMUtility.String2Guid(sId)))
            '---
            Dim oAL As New ApiLookup
            oAL.CPConnection = mCPCon
            Exists = oAL.exists(sSql, params)
            params = Nothing
            oAL.Dispose()
        Catch e As Exception
            Exists = False
            oException.CopyError(e, True)
        Finally
            mCPEx = oException    '--- copy results to global exception
            oException.WriteLogs()
            oException.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Turns a data set of demand rows into template XML: for each DataRow the blank r is cloned,
    ''' each child is filled from the column its name maps to, and the copy is appended to root
    ''' after the checkall block. A Nothing data set or an empty first table returns the template
    ''' unchanged; a data set with no tables throws, and the Catch returns an empty string. The
    ''' Finally disposes the passed data set, so callers must not use it afterwards.
    ''' </summary>
    Private Function toXML(ByVal dsRequestDemand As System.Data.DataSet) As String
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        Dim oXML As New Xml.XmlDocument        'in case user creats invalid xml
        Dim oRoot As Xml.XmlElement
        Dim [oR] As Xml.XmlNode
        Dim oRoot_r As Xml.XmlNode
        Dim oR_Nodes As Xml.XmlNodeList
        Dim iRow As Integer  'row index
        Dim iCol As Integer  'col index
        Try
            mCPEx.SetLogs(CPLogLevelType.High, "RequestDemand DataSet", "dsRequestDemand")
            If Not dsRequestDemand Is Nothing AndAlso dsRequestDemand.Tables(0).Rows.Count > 0 Then
                oXML.LoadXml(REQDEMANDTEMPLATE)
                oRoot = oXML.DocumentElement
                oRoot_r = oXML.SelectSingleNode("//r")
                '-------------- process each row
                For iRow = 0 To dsRequestDemand.Tables(0).Rows.Count - 1
                    ' Clone copies the element with all its children, giving a fresh set of empty
                    ' fields for each row.
                    [oR] = oRoot_r.Clone()
                    oR_Nodes = [oR].ChildNodes
                    '-------------- Process each col
                    For iCol = 0 To oR_Nodes.Count - 1
                        Select Case oR_Nodes(iCol).Name
                            Case "RequestDemandId"
                                oR_Nodes(iCol).InnerText = COMUtility.Guid2String(dsRequestDemand.Tables(0).Rows(iRow).Item("RequestDemandId"))
                            Case "rid" 'ResourceId
                                oR_Nodes(iCol).InnerText = COMUtility.Guid2String(dsRequestDemand.Tables(0).Rows(iRow).Item("ResourceId"))
                            Case "resourcename"  'ResourceName
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("ResourceName")
                            Case "resourcealternatename"  'ResourceAlternateName
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("ResourceAlternateName")
                            Case "wid"  'WorkgroupId
                                oR_Nodes(iCol).InnerText = COMUtility.Guid2String(dsRequestDemand.Tables(0).Rows(iRow).Item("WorkgroupId"))
                            Case "workgroupname"  'workgroupname
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("WorkgroupName")
                            Case "workgroupalternatename"  'WorkgroupAlternateName
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("WorkgroupAlternateName")
                            Case "fid"  'FunctionId
                                oR_Nodes(iCol).InnerText = COMUtility.Guid2String(dsRequestDemand.Tables(0).Rows(iRow).Item("FunctionId"))
                            Case "functionname"  'FunctionName
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("FunctionName")
                            Case "sdate"  'startdate
                                ' Dates are written as year-month-day without zero padding, so
                                ' month 3 and day 5 give text ending in -3-5.
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("StartDate").Year & "-" & dsRequestDemand.Tables(0).Rows(iRow).Item("StartDate").Month & "-" & dsRequestDemand.Tables(0).Rows(iRow).Item("StartDate").Day
                            Case "edate"  'enddate
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("EndDate").Year & "-" & dsRequestDemand.Tables(0).Rows(iRow).Item("EndDate").Month & "-" & dsRequestDemand.Tables(0).Rows(iRow).Item("EndDate").Day
                            Case "hrs"  'effort
                                oR_Nodes(iCol).InnerText = dsRequestDemand.Tables(0).Rows(iRow).Item("Effort")
                            Case "softbooked"  'softbooked
                                ' Flags become 1 or 0 through IIf, the same form validateMe
                                ' accepts on input.
                                oR_Nodes(iCol).InnerText = IIf(dsRequestDemand.Tables(0).Rows(iRow).Item("Softbooked"), 1, 0)
                            Case "updateavailability"  'updateavailability
                                oR_Nodes(iCol).InnerText = IIf(dsRequestDemand.Tables(0).Rows(iRow).Item("UpdateAvailability"), 1, 0)
                            Case "showontimesheet"  'showontimesheet
                                oR_Nodes(iCol).InnerText = IIf(dsRequestDemand.Tables(0).Rows(iRow).Item("ShowOnTimesheet"), 1, 0)
                        End Select
                    Next iCol
                    oRoot.AppendChild([oR])
                Next 'row
                ' Removing the blank template row only after the loop keeps it available as the
                ' clone source for every row, so the output holds data rows only.
                oRoot.RemoveChild(oRoot_r)
                toXML = oXML.InnerXml
            Else
                toXML = REQDEMANDTEMPLATE
            End If
            oXML.RemoveAll()
        Catch e As Exception
            oException.CopyError(e, True)
            toXML = String.Empty
        Finally
            oR_Nodes = Nothing
            oXML = Nothing
            If Not dsRequestDemand Is Nothing Then
                dsRequestDemand.Dispose()
                dsRequestDemand = Nothing
            End If
            mCPEx.CopyError(oException)
            oException.WriteLogs()
            oException.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Locks or unlocks a record through ApiLookup and returns its text; validateMe reads an empty
    ''' result from a lock as success and anything else as the holder. Locking passes _RequestNum as
    ''' the third argument, unlocking passes an empty string. Exceptions are logged here but not
    ''' copied to mCPEx.
    ''' </summary>
    Private Function lockUnlockRecord(ByVal sLockType As String, ByVal sRecordId As String, ByVal bLock As Boolean) As String
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        lockUnlockRecord = String.Empty
        Dim oAL As ApiLookup
        Try
            oAL = New ApiLookup
            oAL.CPConnection = mCPCon
            If bLock Then
                lockUnlockRecord = oAL.lockUnlockRecord(sLockType, sRecordId, _RequestNum, True)
            Else
                lockUnlockRecord = oAL.lockUnlockRecord(sLockType, sRecordId, String.Empty, False)
            End If
        Catch e As Exception
            oException.CopyError(e, True)
        Finally
            If oException.HasError Then oException.WriteLogs()
            oException.Dispose()
            oAL = Nothing
        End Try
    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Every instance starts through initial, including the per-row objects validateMe creates.
    ''' </summary>
    Sub New()
        MyBase.New()
        Call initial()
    End Sub
#End Region

#Region "Class Method"
    ''' <summary>
    ''' Defaults to AddNew from initial; validateMe switches a per-row object to Modify when its row
    ''' carries a valid RequestDemandId, and validateMetadata dispatches on it.
    ''' </summary>
    Private _Action As CPObjectAction
    Private Property Action() As CPObjectAction
        Get
            Return _Action
        End Get
        Set(ByVal Value As CPObjectAction)
            _Action = Value
        End Set
    End Property



    ''' <summary>
    ''' When True, validateMe writes 0 into every row's showontimesheet.
    ''' </summary>
    Private _SetShowOnTimeToFalse As Boolean
    ''' <summary>
    ''' Growing list of RequestDemandId elements locked by validateMe, wrapped in rdlocked after a
    ''' successful batch.
    ''' </summary>
    Private _xmlRDLocked As String

#Region "IRequestDemandBase Implementation"
    Private Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements [Base].BusinessBase.IBusinessPropertyBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = value
        End Set
    End Property
    Private Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements [Base].BusinessBase.IBusinessPropertyBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = value
        End Set
    End Property
    Private Property Deleted As Boolean Implements [Base].BusinessBase.IBusinessPropertyBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(value As Boolean)

        End Set
    End Property
    Private _Deleted As Boolean = False
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    ''' <summary>
    ''' _RequestId and _RequestNum sit outside mCPVars, so HasValue and metadata validation do not
    ''' see them; _RequestNum is the value lockUnlockRecord sends when locking.
    ''' </summary>
    Private _RequestId As String
    Private _RequestNum As String


    ''' <summary>
    ''' This and the fields below are kept in mCPVars under their own names, which HasValue and
    ''' ApiMetadata.Validate read; renaming a key here means renaming it at every HasValue call.
    ''' </summary>
    Private Property RequestDemandId As String Implements Base.BusinessBase.IRequestDemandBase.RequestDemandId
        Get
            Return mCPVars.GetProperty("RequestDemandId")
        End Get
        Set(value As String)
            mCPVars.SetProperty("RequestDemandId", DbType.String, value)
        End Set
    End Property

    Private Property iRequestId As String Implements Base.BusinessBase.IRequestDemandBase.RequestId
        Get
            Return _RequestId
        End Get
        Set(value As String)
            _RequestId = value
        End Set
    End Property

    ''' <summary>
    ''' Identity-valued fields are stored without a DbType; Resource and RDFunction carry the Object
    ''' type registered in setMetadataFields, while Workgroup is not registered there.
    ''' </summary>
    Private Property Resource As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestDemandBase.Resource
        Get
            Return mCPVars.GetProperty("Resource")
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Resource", value)
        End Set
    End Property

    Private Property Workgroup As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestDemandBase.Workgroup
        Get
            Return mCPVars.GetProperty("Workgroup")
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Workgroup", value)
        End Set
    End Property

    Private Property RDFunction As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestDemandBase.RDFunction
        Get
            Return mCPVars.GetProperty("RDFunction")
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("RDFunction", value)
        End Set
    End Property

    Private Property iRequestNum As String Implements Base.BusinessBase.IRequestDemandBase.RequestNum
        Get
            Return _RequestNum
        End Get
        Set(value As String)
            _RequestNum = value
        End Set
    End Property

    ''' <summary>
    ''' Dates are stored as DbType.DateTime; validateMe compares them directly for order and for the
    ''' change test.
    ''' </summary>
    Private Property StartDate As Date Implements Base.BusinessBase.IRequestDemandBase.StartDate
        Get
            Return mCPVars.GetProperty("StartDate")
        End Get
        Set(value As Date)
            mCPVars.SetProperty("StartDate", DbType.DateTime, value)
        End Set
    End Property

    Private Property EndDate As Date Implements Base.BusinessBase.IRequestDemandBase.EndDate
        Get
            Return mCPVars.GetProperty("EndDate")
        End Get
        Set(value As Date)
            mCPVars.SetProperty("EndDate", DbType.DateTime, value)
        End Set
    End Property

    Private Property Effort As Decimal Implements Base.BusinessBase.IRequestDemandBase.Effort
        Get
            Return mCPVars.GetProperty("Effort")
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("Effort", DbType.Double, value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe reads the three flags through HasValue to decide whether a value was sent or must
    ''' be filled in.
    ''' </summary>
    Private Property Softbooked As Boolean Implements Base.BusinessBase.IRequestDemandBase.Softbooked
        Get
            Return mCPVars.GetProperty("Softbooked")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Softbooked", DbType.Boolean, value)
        End Set
    End Property

    Private Property UpdateAvailability As Boolean Implements Base.BusinessBase.IRequestDemandBase.UpdateAvailability
        Get
            Return mCPVars.GetProperty("UpdateAvailability")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("UpdateAvailability", DbType.Boolean, value)
        End Set
    End Property

    Private Property ShowOnTimesheet As Boolean Implements Base.BusinessBase.IRequestDemandBase.ShowOnTimesheet
        Get
            Return mCPVars.GetProperty("ShowOnTimesheet")
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("ShowOnTimesheet", DbType.Boolean, value)
        End Set
    End Property


#End Region
#End Region


#Region "database field accessable functions"
    ''' <summary>Gets list of request demand</summary>
    ''' <param name="iRetRows">The number of rows to return, -1 to return all rows</param>
    ''' <returns>DataSet</returns>
    Public Function GetList(Optional ByVal iRetRows As Short = -1) As System.Data.DataSet Implements IApiRequestDemand.GetList
        ' Returns demand rows with request number and resource, workgroup and function names,
        ' ordered by request number and then by those names. iRetRows 5 yields SELECT TOP 5, any
        ' negative value omits TOP, and 0 gives TOP 0 and so no rows. Inner joins to Request and
        ' Workgroup leave out demand rows lacking either, while a missing resource or function
        ' gives empty names. Lookup errors return Nothing, and the clone replaces mCPEx in the
        ' Finally.
        Dim oException As ApiException = mCPEx.Clone
        oException.SetSource(New StackFrame())
        Try
            Dim ds As System.Data.DataSet = Nothing
            oException.SetLogs(CPLogLevelType.High, CStr(iRetRows), "iRetRows:")
            validateConnection()
            Dim sSql As String = _
                "SELECT" & _
                IIf(iRetRows >= 0, " TOP " & iRetRows.ToString(), "") & _
                " rd.RequestDemandId, rd.RequestId, r.RequestNum RequestNum, ISNULL(res.Name,'') RName, ISNULL(res.ResourceId,'00000000-0000-0000-0000-000000000000') ResourceId, " & _
                "w.Name WName, w.WorkgroupId, ISNULL(f.Name,'') FName, ISNULL(f.FunctionId,'00000000-0000-0000-0000-000000000000') FunctionId, " & _
                "rd.StartDate, rd.EndDate, rd.Effort, rd.CreatedBy, rd.CreatedOn, rd.UpdatedBy, rd.UpdatedOn, rd.Softbooked, rd.UpdateAvailability, rd.ShowOnTimesheet " & _
                "FROM RequestDemand rd WITH (NOLOCK) " & _
                "Inner Join Request r WITH (NOLOCK)  on rd.requestid=r.requestid " & _
                "LEFT JOIN Resources res WITH (NOLOCK) ON res.ResourceId=rd.ResourceId " & _
                "INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId=rd.WorkgroupId " & _
                "LEFT JOIN FunctionDescription f WITH (NOLOCK) ON f.FunctionId=rd.FunctionId " & _
                "Order by RequestNum, RName, WName, FName"
            Dim oAL As New ApiLookup
            oAL.CPConnection = mCPCon
            ' No parameters are passed because the query has no placeholders; the only variable
            ' part is the TOP count, built from a Short, so only digits and a sign can enter the
            ' text.
            ds = oAL.executeDataSet(sSql, Nothing, CommandType.Text)
            '--- Check if an exception has occurred
            If oAL.CPException.HasError Then
                oException.CopyError(oAL.CPException)
                ds = Nothing
            End If
            oAL.Dispose()
            GetList = ds
        Catch e As Exception
            GetList = Nothing
            oException.CopyError(e, True)
        Finally
            mCPEx = oException    '--- copy results to global exception
            oException.WriteLogs()
            oException.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the demands of one request as template XML through toXML. An empty id returns the
    ''' bare template, an invalid id returns an empty string with an error, and lookup errors also
    ''' give an empty string. Every join except Request is outer with ISNULL on the names, so toXML
    ''' receives text for each name column; only rows whose request exists are returned.
    ''' </summary>
    Public Function GetByRequestID(Optional ByVal sRequestId As String = "") As String Implements IApiRequestDemand.GetByRequestID
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        Dim ds As System.Data.DataSet = Nothing
        Dim oAL As ApiLookup = Nothing
        Dim params As New ArrayList
        Try
            GetByRequestID = String.Empty
            mCPEx.SetLogs(CPLogLevelType.High, sRequestId, "sRequestId")
            If sRequestId.Length > 0 Then
                If Not COMUtility.IsValidId(sRequestId) Then
                    oException.SetError(CPErrors.CP_E_InvalidArg, "RequestId")
                    Exit Function
                End If
            Else
                GetByRequestID = REQDEMANDTEMPLATE
                Exit Function
            End If
            '--- validate
            validateConnection()
            '-----------------
            Dim sSql As String = _
                 "SELECT rd.RequestId, rd.RequestDemandId, rd.ResourceId, ISNULL(res.Name,'') As ResourceName, ISNULL(res.AlternateName,'') As ResourceAlternateName, " & _
                 "rd.WorkgroupId, ISNULL(wg.Name,'') As WorkgroupName, ISNULL(wg.AlternateName,'') As WorkgroupAlternateName, " & _
                 "rd.FunctionId, ISNULL(fd.Name,'') As FunctionName, rd.StartDate, rd.EndDate, " & _
                 "rd.Effort, rd.Softbooked, rd.UpdateAvailability, rd.ShowOnTimesheet " & _
                 "FROM RequestDemand rd WITH (NOLOCK)  " & _
                 "LEFT OUTER JOIN Resources res WITH (NOLOCK) ON rd.ResourceId = res.ResourceId " & _
                 "LEFT OUTER JOIN FunctionDescription fd WITH (NOLOCK) ON rd.FunctionId = fd.FunctionId " & _
                 "LEFT OUTER JOIN Workgroup wg WITH (NOLOCK) ON rd.WorkgroupId = wg.WorkgroupId " & _
                 "INNER JOIN Request req WITH (NOLOCK) ON rd.RequestId = req.RequestId " & _
                 "WHERE rd.RequestId = ? "
            params.Add(New CPDBParameter("@RequestId", DbType.Guid, COMUtility.String2Guid(sRequestId)))
            '---
            oAL = New ApiLookup
            oAL.CPConnection = mCPCon
            ds = oAL.executeDataSet(sSql, params, CommandType.Text)
            '---check of an exception has occurred
            If oAL.CPException.HasError Then
                oException.CopyError(oAL.CPException)
                GetByRequestID = String.Empty
            Else
                ' toXML disposes the data set it is given, so ds is not read again after this
                ' call.
                GetByRequestID = toXML(ds)
            End If
            oAL.Dispose()
        Catch e As Exception
            GetByRequestID = String.Empty
            oException.CopyError(e, True)
            If Not ds Is Nothing Then ds.Dispose()
        Finally
            mCPEx = oException    '--- copy results to global exception
            oException.WriteLogs()
            oException.Dispose()
            If Not oAL Is Nothing Then oAL.Dispose()
            If Not ds Is Nothing Then ds.Dispose()
            ds = Nothing
            params = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads EnableResDemandInfo and ResDemandInfoMandatory for the request type whose Code matches
    ''' the trimmed sCode, returning the data set from ApiLookup. A blank code sets an error on
    ''' mCPEx and returns Nothing, as do a failed connection check and a lookup error.
    ''' </summary>
    Friend Function getRDSetInfo(ByVal sCode As String) As System.Data.DataSet Implements IApiRequestDemand.getRDSetInfo
        Dim oException As ApiException = mCPEx.Clone
        Dim oSource As New StackFrame()        'leave this empty, it will be set by SetSource
        oException.SetSource(oSource)
        Dim ds As System.Data.DataSet = Nothing
        Dim oAL As ApiLookup = Nothing
        Dim params As New ArrayList
        Try
            getRDSetInfo = Nothing
            mCPEx.SetLogs(CPLogLevelType.High, sCode, "sCode")
            ' Trimming first means a code made only of spaces counts as empty, and the trimmed
            ' value is the one the query matches.
            sCode = Trim(sCode)
            If sCode.Length = 0 Then
                mCPEx.SetError(CPErrors.CP_E_InvalidArg, "sCode")
                Exit Function
            End If
            '--- validate
            If Not validateConnection() Then Exit Function
            Dim sSQL As String = _
                    "Select EnableResDemandInfo, ResDemandInfoMandatory from  Requesttype WITH (NOLOCK)  where Code = ?"

            params.Add(New CPDBParameter("@Code", DbType.String, sCode))
            '---
            oAL = New ApiLookup
            oAL.CPConnection = mCPCon
            ds = oAL.executeDataSet(sSQL, params, CommandType.Text)
            '---check of an exception has occurred
            If oAL.CPException.HasError Then
                oException.CopyError(oAL.CPException)
                Exit Function
            Else
                getRDSetInfo = ds
            End If
        Catch e As Exception
            oException.CopyError(e)
            getRDSetInfo = Nothing
        Finally
            If Not oAL Is Nothing Then oAL.Dispose()
            If Not ds Is Nothing Then ds.Dispose()
            ds = Nothing
            params = Nothing
            mCPEx.CopyError(oException)
            oException.WriteLogs()
            oException.Dispose()
        End Try
    End Function

#End Region

End Class

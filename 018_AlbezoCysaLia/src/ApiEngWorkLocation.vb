' Exposes an engagement's work location settings through a COM-visible object: the default work
' location group and location, the override flag, and the list of work locations held as an XML
' string. GetById loads an engagement and its location-type taxation rows and renders them into
' that XML, while SetPropertiesByXML fills the object from a caller's request XML. Save locks the
' engagement, loads it, and passes its taxation item to PopulateWorkLocation. PopulateWorkLocation
' loads a second instance of this class as a snapshot of the stored list, resolves and validates
' the submitted entries against it, and writes only entries whose selection changed into a <taxs>
' XML for the entity. Most methods work on a clone of the shared mCPEx error object and copy it
' back in Finally, so errors reach the caller through mCPEx instead of being thrown.
Option Explicit On

Imports System
Imports System.EnterpriseServices
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices.Enterprise
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes

''' <summary>
''' COM-visible with an auto-dual class interface and a fixed GUID; settings go through mCPVars,
''' while the signatures, Deleted and BypassMetadataCheck are plain auto-properties.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid("7218C047-2583-42e9-89A7-71593A780C87")> _
Public Class ApiEngWorkLocation
    Inherits APIBase
    Implements Base.BusinessBase.IEngWorkLocationBase
    Implements IApiEngWorkLocation

#Region "declarations"
    ''' <summary>
    ''' Same text as the Guid attribute on the class, so the two must be changed together.
    ''' </summary>
    Friend Const ClassId As String = "7218C047-2583-42e9-89A7-71593A780C87"
    Private Const _Entity As CPEntity = CPEntity.EngWorkLocation
    Private Const _mVersion As String = "15.00"
    Private Const _ExternalClient As Boolean = True

    Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngWorkLocationBase.CreatedBy
    Public Property Deleted As Boolean Implements Albezo.Base.BusinessBase.IEngWorkLocationBase.Deleted
    Private _mAction As CPObjectAction
    ''' <summary>
    ''' Set to True only on the snapshot instance that PopulateWorkLocation creates; it makes
    ''' GetById fill _arrEngWorkLocation instead of rendering sxmlWorkLocations.
    ''' </summary>
    Private _InternalCallFromSave As Boolean = False

    Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngWorkLocationBase.UpdatedBy
    Public Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck Implements Albezo.Base.BusinessBase.IEngWorkLocationBase.BypassMetadataCheck
    Private _Action As CPObjectAction

    ''' <summary>
    ''' Holds parsed entries. On the instance being saved it is the submitted list from xmlToArray;
    ''' on the _objOriginal snapshot it is the stored list from datasetToArray. It stays Nothing
    ''' when sxmlWorkLocations is blank, which validateMe and PopulateWorkLocation treat as no
    ''' entries.
    ''' </summary>
    Private _arrEngWorkLocation() As EngWorkLocation = Nothing
    ''' <summary>
    ''' Snapshot of the engagement's stored work locations, created by PopulateWorkLocation.
    ''' validateMe, checkDefaultWorkLocation and validateMetadata read it, so they can only run
    ''' after it is loaded; validateMe also writes exist flags into its array.
    ''' </summary>
    Private _objOriginal As ApiEngWorkLocation = Nothing
    ''' <summary>
    ''' The single engworklocation element is the pattern: datasetToXML clones it once per row and
    ''' then removes it, and GetXMLStructure returns this text unchanged so callers can see the
    ''' expected shape.
    ''' </summary>
    Private _sxmlWorkLocationsTemplate As String = "<root><engworklocation><worklocationgroupid/><userdefinedwlgid/><worklocationgroup/><worklocationid/><userdefinedwlid/><worklocation/><selected/></engworklocation></root>"

    Public ReadOnly Property Entity() As CPEntity Implements IBusinessBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion() As String Implements IBusinessBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Engagement identity whose Id is the key used by GetById, Save and the snapshot; initial
    ''' gives it an empty Identity so Id can be assigned before any load.
    ''' </summary>
    Public Property Engagement() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngWorkLocationBase.Engagement
        Get
            Return CType(mCPVars.GetProperty("Engagement"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Engagement", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' Filled from the engagement by GetById; PopulateWorkLocation uses the snapshot's value, not
    ''' this instance's, to choose the tax type and AllLocs.
    ''' </summary>
    Public Property AllLocations() As Boolean Implements Base.BusinessBase.IEngWorkLocationBase.AllLocations
        Get
            Return CBool(mCPVars.GetProperty("AllLocations"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AllLocations", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    Public Property AllowRTLocOverride() As Boolean Implements Base.BusinessBase.IEngWorkLocationBase.AllowRTLocOverride
        Get
            Return CBool(mCPVars.GetProperty("AllowRTLocOverride"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AllowRTLocOverride", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' This and DefaultWorkLocation are copied from the snapshot when the request leaves them
    ''' unassigned; an empty Id is passed to the taxation entity as a null identity field.
    ''' </summary>
    Public Property DefaultWorkLocationGroup() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngWorkLocationBase.DefaultWorkLocationGroup
        Get
            Return CType(mCPVars.GetProperty("DefaultWorkLocationGroup"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("DefaultWorkLocationGroup", value, "", "")
        End Set
    End Property

    Public Property DefaultWorkLocation() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IEngWorkLocationBase.DefaultWorkLocation
        Get
            Return CType(mCPVars.GetProperty("DefaultWorkLocation"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("DefaultWorkLocation", value, "", "")
        End Set
    End Property

    ''' <summary>
    ''' XML list of work locations. GetById writes it in the template's shape; on save, xmlToArray
    ''' reads every engworklocation element in it, whatever element wraps them.
    ''' </summary>
    Public Property sxmlWorkLocations() As String Implements Base.BusinessBase.IEngWorkLocationBase.sxmlWorkLocations
        Get
            Return CStr(mCPVars.GetProperty("sxmlWorkLocations"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("sxmlWorkLocations", DbType.String, value, "", "", False)
        End Set
    End Property

#Region " structure "
    ''' <summary>
    ''' One work location entry, keyed by group id concatenated with location id. Selected is the
    ''' wanted state. Changed marks a submitted entry whose selection differs from the snapshot.
    ''' Exist marks snapshot entries matched by a submitted one.
    ''' </summary>
    Friend Structure EngWorkLocation
        Friend worklocationgroupid As String
        Friend worklocationid As String
        Friend selected As Boolean
        Friend changed As Boolean
        Friend exist As Boolean
    End Structure
#End Region

#Region "methods: CPBusinessBBase required Methods"
    ''' <summary>
    ''' Resets the instance in order: base initialisation, then metadata mappings, then empty
    ''' identities for the engagement and both defaults. The empty identities let later code set
    ''' their Id without a null check. SetPropertiesByXML calls this again when bNotInitialize is
    ''' False.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New Diagnostics.StackFrame)
        setMetadataFields()
        Engagement = New Albezo.CommonServices.DataTypes.Identity
        DefaultWorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity
        DefaultWorkLocation = New Albezo.CommonServices.DataTypes.Identity
    End Sub

    ''' <summary>
    ''' Registers a short name, an XML element name and a data type with mCPVars for each of the
    ''' three settings; the engagement, AllLocations and the list are not registered here.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("DefaultWorkLocationGroup", "DefWorkGrp", "defaultworklocationgroup", DbType.Object)
            .SetMetadata("DefaultWorkLocation", "DefWorkLoc", "defaultworklocation", DbType.Object)
            .SetMetadata("AllowRTLocOverride", "AllowReqLocOver", "allowrtlocoverride", DbType.Boolean)
        End With
    End Sub

#End Region

#Region "methods: supportive method"
    ''' <summary>
    ''' Renders the first table of the dataset into the template shape, one engworklocation element
    ''' per row, and returns the document's XML. A null dataset, one with no tables, or any
    ''' exception gives an empty string; exceptions are recorded on mCPEx. Columns are read by name,
    ''' so the table must carry WorkLocationGroupId, UserDefinedWLGID, WorkLocationGroup,
    ''' WorkLocationId, UserDefinedWLId, WorkLocation and Selected.
    ''' </summary>
    Friend Function datasetToXML(ByVal dsWorkLocation As DataSet) As String
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim xmlDoc As New XmlDocument
        Dim xmlTempNode As XmlNode
        Dim nNodes As XmlNodeList
        Dim rowNo As Integer
        Dim i As Integer

        Try
            If Not dsWorkLocation Is Nothing AndAlso dsWorkLocation.Tables.Count > 0 Then
                xmlDoc.LoadXml(_sxmlWorkLocationsTemplate)
                Dim root As XmlElement = xmlDoc.DocumentElement
                ' The template's entry element is cloned for each row before its children are
                ' filled, so the original stays blank and can be cloned again.
                Dim oldnode As XmlNode = xmlDoc.SelectSingleNode("//engworklocation")

                For rowNo = 0 To dsWorkLocation.Tables(0).Rows.Count - 1
                    xmlTempNode = oldnode.Clone()
                    nNodes = xmlTempNode.ChildNodes
                    For i = 0 To nNodes.Count - 1
                        Select Case nNodes(i).Name
                            Case "worklocationgroupid"
                                nNodes(i).InnerText = Guid2String(dsWorkLocation.Tables(0).Rows(rowNo).Item("WorkLocationGroupId"))
                            Case "userdefinedwlgid"
                                nNodes(i).InnerText = DBNull2Nothing(dsWorkLocation.Tables(0).Rows(rowNo).Item("UserDefinedWLGID").ToString)
                            Case "worklocationgroup"
                                nNodes(i).InnerText = DBNull2Nothing(dsWorkLocation.Tables(0).Rows(rowNo).Item("WorkLocationGroup").ToString)
                            Case "worklocationid"
                                nNodes(i).InnerText = Guid2String(dsWorkLocation.Tables(0).Rows(rowNo).Item("WorkLocationId"))
                            Case "userdefinedwlid"
                                nNodes(i).InnerText = DBNull2Nothing(dsWorkLocation.Tables(0).Rows(rowNo).Item("UserDefinedWLId").ToString)
                            Case "worklocation"
                                nNodes(i).InnerText = DBNull2Nothing(dsWorkLocation.Tables(0).Rows(rowNo).Item("WorkLocation").ToString)
                            Case "selected"
                                ' The Selected value is assigned straight to InnerText through
                                ' Visual Basic's implicit conversion to String.
                                nNodes(i).InnerText = dsWorkLocation.Tables(0).Rows(rowNo).Item("Selected")
                        End Select
                    Next
                    root.AppendChild(xmlTempNode)
                Next

                ' Removing the blank pattern last leaves only the filled clones; with two rows,
                ' root ends up holding exactly two engworklocation elements.
                root.RemoveChild(oldnode)
                datasetToXML = xmlDoc.InnerXml
            Else
                datasetToXML = ""
            End If

            Exit Function
        Catch e As Exception
            ioEx.CopyError(e)
            datasetToXML = ""
            Exit Function
        Finally
            dsWorkLocation = Nothing
            mCPEx.CopyError(ioEx)
            ioEx.WriteLogs()
            ioEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts stored rows into entries for the snapshot. Only the two ids and the selected flag
    ''' are copied; changed and exist start False. Null input, no tables or an exception return
    ''' Nothing. The lower-case column names still find the mixed-case columns, because DataRow
    ''' lookup by name falls back to a case-insensitive match.
    ''' </summary>
    Private Function datasetToArray(ByVal dsWorkLocation As DataSet) As EngWorkLocation()
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim rowidx As Integer
        Dim rowValue As EngWorkLocation

        Try
            datasetToArray = Nothing
            If Not dsWorkLocation Is Nothing AndAlso dsWorkLocation.Tables.Count > 0 Then
                ReDim datasetToArray(dsWorkLocation.Tables(0).Rows.Count - 1)

                For rowidx = 0 To dsWorkLocation.Tables(0).Rows.Count - 1
                    rowValue = New EngWorkLocation
                    With dsWorkLocation.Tables(0).Rows(rowidx)
                        ' Both ids pass through ValidatedId, as in xmlToArray, so stored and
                        ' submitted keys are built the same way before validateMe compares them as
                        ' strings.
                        rowValue.worklocationgroupid = ValidatedId(.Item("worklocationgroupid").ToString)
                        rowValue.worklocationid = ValidatedId(.Item("worklocationid").ToString)
                        rowValue.selected = .Item("selected")
                    End With

                    datasetToArray.SetValue(rowValue, rowidx)
                Next
            Else
                datasetToArray = Nothing
            End If

            Exit Function
        Catch e As Exception
            ioEx.CopyError(e)
            datasetToArray = Nothing
            Exit Function
        Finally
            dsWorkLocation = Nothing
            mCPEx.CopyError(ioEx)
            ioEx.WriteLogs()
            ioEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the submitted list into entries, looking up any missing id from the user-defined id
    ''' or name. Only entries with both a group id and a location id are kept, and they are
    ''' compacted to the front of the array. The result is Nothing when the XML cannot be loaded or
    ''' holds no engworklocation elements; both cases leave an error on mCPEx.
    ''' </summary>
    Private Function xmlToArray(ByVal sxmlWorkLocations As String) As EngWorkLocation()
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim oEngWorkLocations As EngWorkLocation() = Nothing
        Dim rowValue As EngWorkLocation
        Dim xmldoc As New XmlDocument
        Dim xmlNodes As XmlNodeList
        Dim rowNo As Integer
        Dim Idx As Integer = 0
        Dim sworklocationgroupid As String = String.Empty
        Dim suserdefinedwlgid As String = String.Empty
        Dim sworklocationgroup As String = String.Empty
        Dim sworklocationid As String = String.Empty
        Dim suserdefinedwlid As String = String.Empty
        Dim sworklocation As String = String.Empty

        Try
            mCPEx.SetLogs(CPLogLevelType.cpLOGFULL, sxmlWorkLocations, "sxmlWorkLocations: ")
            xmldoc.LoadXml(sxmlWorkLocations)
            If Not xmldoc Is Nothing Then
                ' The descendant search finds entries at any depth, so either a <root> or an
                ' <sxmlworklocations> wrapper works.
                xmlNodes = xmldoc.SelectNodes("//engworklocation")
                If xmlNodes.Count > 0 Then
                    ReDim oEngWorkLocations(xmlNodes.Count - 1)
                    For rowNo = 0 To xmlNodes.Count - 1
                        rowValue = Nothing
                        'Inside each engworklocation node
                        Dim workingNode As XmlElement = DirectCast(xmlNodes.Item(rowNo), XmlElement)
                        ' A missing or empty worklocationgroupid means the group is given by
                        ' user-defined id and/or name. Their trimmed values go to
                        ' getWorkLocationGroupId, which returns an empty string when it cannot
                        ' resolve them.
                        If (workingNode("worklocationgroupid") Is Nothing OrElse
                             workingNode("worklocationgroupid").InnerText.Length = 0) Then

                            ' Cleared for each entry so values from the previous element cannot
                            ' leak into this lookup.
                            sworklocationgroupid = String.Empty
                            sworklocationgroup = String.Empty
                            suserdefinedwlgid = String.Empty

                            If Not workingNode("userdefinedwlgid") Is Nothing Then
                                suserdefinedwlgid = Trim(workingNode("userdefinedwlgid").InnerText)
                            End If

                            If Not workingNode("worklocationgroup") Is Nothing Then
                                sworklocationgroup = Trim(workingNode("worklocationgroup").InnerText)
                            End If

                            sworklocationgroupid = getWorkLocationGroupId(suserdefinedwlgid, sworklocationgroup)
                            rowValue.worklocationgroupid = ValidatedId(sworklocationgroupid)
                        Else
                            rowValue.worklocationgroupid = ValidatedId(workingNode("worklocationgroupid").InnerText)
                            sworklocationgroupid = rowValue.worklocationgroupid ' set to sworklocationgroupid for getWorkLocationId.
                        End If

                        If workingNode("worklocationid") Is Nothing OrElse
                             workingNode("worklocationid").InnerText.Length = 0 Then

                            suserdefinedwlid = String.Empty
                            sworklocation = String.Empty
                            sworklocationid = String.Empty

                            If Not workingNode("userdefinedwlid") Is Nothing Then
                                suserdefinedwlid = Trim(workingNode("userdefinedwlid").InnerText)
                            End If

                            If Not workingNode("worklocation") Is Nothing Then
                                sworklocation = Trim(workingNode("worklocation").InnerText)
                            End If

                            ' The location lookup is scoped by group, so when the group was not
                            ' resolved the location id stays empty and the entry is dropped
                            ' further down.
                            If sworklocationgroupid.Length > 0 Then    'Only call getWorkLocationId when sworklocationgroupid is found
                                sworklocationid = getWorkLocationId(suserdefinedwlid, sworklocation, sworklocationgroupid)
                            End If

                            rowValue.worklocationid = ValidatedId(sworklocationid)

                        Else
                            rowValue.worklocationid = ValidatedId(workingNode("worklocationid").InnerText)
                            sworklocationid = rowValue.worklocationid

                        End If

                        ' Selected is taken only when it is non-blank and numerically 0 or 1; the
                        ' string is then converted to Boolean, so "1" gives True. Other numbers
                        ' give False. Non-numeric text makes CDbl throw, and so does a missing
                        ' selected element; either ends parsing through the Catch.
                        If (Not Trim(workingNode("selected").InnerText).Length = 0 AndAlso
                            (CDbl(workingNode("selected").InnerText) = 0 Or
                             CDbl(workingNode("selected").InnerText) = 1)) Then
                            rowValue.selected = workingNode("selected").InnerText
                        Else
                            rowValue.selected = False
                        End If

                        If Not workingNode Is Nothing Then
                            workingNode = Nothing
                        End If

                        ' Example: with three elements where the second names an unknown group,
                        ' Idx ends at 2, with entries one and three in slots 0 and 1.
                        If sworklocationgroupid.Length > 0 AndAlso sworklocationid.Length > 0 Then
                            oEngWorkLocations(Idx) = rowValue
                            Idx = Idx + 1
                        End If
                    Next
                    ' Trims the array to the kept entries; when none were kept, Idx is 0 and the
                    ' bound of -1 leaves an empty array rather than Nothing.
                    ReDim Preserve oEngWorkLocations(Idx - 1)
                Else
                    ' Error -9 is set and oEngWorkLocations stays Nothing.
                    ioEx.SetError(-9, "There is no engworklocation node in sxmlWorkLocations.")
                End If
            End If
        Catch ex As Exception
            ioEx.CopyError(ex)
        Finally
            mCPEx.CopyError(ioEx)
            ioEx.WriteLogs()
            ioEx = Nothing
            rowValue = Nothing
        End Try

        Return oEngWorkLocations
    End Function

    ''' <summary>
    ''' Requires the default group and location pair to end up selected. If the pair is among the
    ''' submitted entries, it must be selected there. Otherwise, a snapshot entry with that key,
    ''' matched by no submitted entry and not selected, is also an error. It relies on validateMe
    ''' having set the snapshot's exist flags first, and returns False whenever an error was raised.
    ''' </summary>
    Private Function checkDefaultWorkLocation() As Boolean
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim rowNo As Integer
        Dim bExist As Boolean = False

        Try
            ' Ids are trimmed in place on the stored identities, so the keys compare without stray
            ' spaces; PopulateWorkLocation later builds Guids from these trimmed values.
            DefaultWorkLocationGroup.Id = Trim(DefaultWorkLocationGroup.Id)
            DefaultWorkLocation.Id = Trim(DefaultWorkLocation.Id)
            ' Key format matches the entries: group id followed by location id, with no separator.
            Dim sDefaultWorkLoc As String = DefaultWorkLocationGroup.Id + DefaultWorkLocation.Id

            If (Not _arrEngWorkLocation Is Nothing) Then
                For rowNo = 0 To _arrEngWorkLocation.Length - 1
                    With _arrEngWorkLocation(rowNo)
                        If sDefaultWorkLoc = .worklocationgroupid + .worklocationid Then
                            bExist = True
                            If Not .selected Then
                                ioEx.SetError(-7, "The default work location must be selected in the sxmlWorkLocations.")
                            End If
                        End If
                    End With
                Next
            End If

            ' Example: if the default pair is stored as unselected and the request does not
            ' mention it, this loop raises -7; if it is stored as selected, no error is raised.
            If bExist = False Then
                For rowNo = 0 To _objOriginal._arrEngWorkLocation.Length - 1
                    With _objOriginal._arrEngWorkLocation(rowNo)
                        If (Not .exist) And (sDefaultWorkLoc = .worklocationgroupid + .worklocationid) AndAlso
                            (Not .selected) Then
                            ioEx.SetError(-7, "The default work location must be included and selected in the sxmlWorkLocations.")
                        End If
                    End With
                Next
            End If

            checkDefaultWorkLocation = True
        Catch ex As Exception
            checkDefaultWorkLocation = False
            ioEx.CopyError(ex)
        Finally
            If (ioEx.HasError) Then
                checkDefaultWorkLocation = False
                mCPEx.CopyError(ioEx)
                ioEx.WriteLogs()
            End If
            ioEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares every pair of entries by their concatenated key and returns True when at least one
    ''' pair matches. Each matching pair logs one -7 error naming the later entry's location id; for
    ''' entries A, B, A the pair (0, 2) is reported once. Null or empty input returns False.
    ''' </summary>
    Private Function checkDuplicate(ByVal arrEngWorkLocation As EngWorkLocation()) As Boolean
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)

        Try
            checkDuplicate = False

            If Not arrEngWorkLocation Is Nothing AndAlso arrEngWorkLocation.Length > 0 Then
                Dim rowNo1, rowNo2 As Integer
                Dim value As String
                For rowNo1 = 0 To arrEngWorkLocation.Length - 1
                    With arrEngWorkLocation(rowNo1)
                        value = .worklocationgroupid + .worklocationid
                    End With
                    For rowNo2 = rowNo1 + 1 To arrEngWorkLocation.Length - 1
                        With arrEngWorkLocation(rowNo2)
                            If .worklocationgroupid + .worklocationid = value Then
                                checkDuplicate = True
                                ioEx.SetError(-7, "Duplicate work location in sxmlWorkLocations:" + .worklocationid)
                            End If
                        End With
                    Next
                Next
            End If
        Catch ex As Exception
            checkDuplicate = False
            ioEx.CopyError(ex)
        Finally
            If (ioEx.HasError) Then
                mCPEx.CopyError(ioEx)
                ioEx.WriteLogs()
            End If
            ioEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the save checks in a fixed order: duplicates, metadata unless bypassed, matching each
    ''' submitted entry against the snapshot, and the default location check, which needs the exist
    ''' flags set by the matching loop. Returns False when any check fails or an error is recorded.
    ''' It also sets changed on submitted entries, which PopulateWorkLocation uses to decide what to
    ''' write.
    ''' </summary>
    Private Function validateMe() As Boolean
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim rowNo As Integer
        Dim exist As Boolean
        Dim oLogs As CPLogs
        Dim rowNo2 As Integer
        Dim value As String
        Dim selected As Boolean
        Dim bValid As Boolean

        Try
            ' checkDuplicate reports through its own error object, so its result reaches the
            ' return value through bValid rather than through this method's ioEx.
            bValid = Not checkDuplicate(_arrEngWorkLocation)

            ' Only cpBypass skips metadata validation; cpByPassRegex and cpNothing still call
            ' validateMetadata, which receives the setting.
            If BypassMetadataCheck <> Albezo.Base.UIBase.CPMetadataCheck.cpBypass Then
                oLogs = validateMetadata()
                If oLogs.Count > 0 Then
                    Dim i As Short
                    For i = 0 To oLogs.Count - 1
                        ioEx.AddLog(oLogs.Item(i))
                    Next
                    ' Each failed field is first copied into the log, then a single -89 error
                    ' states how many failed.
                    ioEx.SetError(-89, oLogs.Count & " items failed.")
                End If
            End If

            If (Not _arrEngWorkLocation Is Nothing) AndAlso (_arrEngWorkLocation.Length > 0) Then

                For rowNo = 0 To _arrEngWorkLocation.Length - 1
                    exist = False
                    With _arrEngWorkLocation(rowNo)
                        value = .worklocationgroupid + .worklocationid
                        selected = .selected
                    End With

                    ' Linear search of the snapshot: a request can only change the state of a
                    ' location the engagement already has, and anything not found is rejected
                    ' below with its 1-based position.
                    For rowNo2 = 0 To _objOriginal._arrEngWorkLocation.Length - 1
                        With _objOriginal._arrEngWorkLocation(rowNo2)
                            If (.worklocationgroupid + .worklocationid = value) Then
                                ' Example: stored unselected and submitted selected marks the
                                ' entry changed; if both are selected, the entry is not written.
                                If selected <> .selected Then
                                    _arrEngWorkLocation(rowNo).changed = True
                                End If
                                ' With on an array element works on the element itself, so exist
                                ' is stored in the snapshot's array, where
                                ' checkDefaultWorkLocation reads it.
                                .exist = True
                                exist = True
                                Exit For
                            End If
                        End With
                    Next

                    If exist = False Then
                        ioEx.SetError(-7, "The work location group or/and work location of entry " & CStr(rowNo + 1) & " in sxmlWorkLocations does not exist.")
                    End If
                Next
            End If

            If Not checkDefaultWorkLocation() Then bValid = False

            validateMe = bValid
        Catch ex As Exception
            validateMe = False
            ioEx.CopyError(ex)
        Finally
            If (ioEx.HasError) Then
                validateMe = False
                mCPEx.CopyError(ioEx)
                ioEx.WriteLogs()
            End If
            ioEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks ApiMetadata to check this instance's mCPVars for the list action, scoped by the
    ''' engagement id and compared against the snapshot's mCPVars, and returns the failures as logs.
    ''' If Validate throws, the exception is recorded and the empty log collection created above is
    ''' returned.
    ''' </summary>
    Private Function validateMetadata() As CPLogs
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim logs As New CPLogs
        Dim objMetadata As New ApiMetadata
        objMetadata.CPConnection = mCPCon

        Try
            logs = objMetadata.Validate(CPEntity.EngWorkLocation, mCPVars, BypassMetadataCheck, CPObjectAction.cpList, Engagement.Id, _objOriginal.mCPVars)

            If (Not ioEx.HasError) Then
                If logs.Count() = 0 Then
                    ioEx.SetLogs(CPLogLevelType.cpLOGMIN, "Validate Metadata successfully.")
                Else
                    ioEx.SetLogs(CPLogLevelType.cpLOGMIN, logs.Count(), "Total of invalid fields:")
                End If
            End If

        Catch ex As Exception
            ioEx.CopyError(ex, False)
        Finally
            objMetadata = Nothing
            If (ioEx.HasError()) Then
                mCPEx.CopyError(ioEx)
            End If
            ioEx.WriteLogs()
            ioEx = Nothing
        End Try

        Return logs
    End Function

    ''' <summary>
    ''' Maps the action text to CPObjectAction. Numeric codes 1, 2, 3 and 9 give add, update, delete
    ''' and list; other text is matched case-insensitively against the enum names, so "CPUPDATE"
    ''' gives cpUpdate. An unknown value records -845, and since no Return is reached the function
    ''' returns the enum's default value 0, which SetPropertiesByXML tests for.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim sMessagePrefix As String = "[Engagement Products]."
        Dim oExTemp As ApiException = mCPEx.Clone
        oExTemp.SetSource(New Diagnostics.StackFrame)

        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.cpAdd
                Case "2"
                    Return CPObjectAction.cpUpdate
                Case "3"
                    Return CPObjectAction.cpDelete
                Case "9"
                    Return CPObjectAction.cpList
                Case Else
                    oExTemp.SetError(-845, sMessagePrefix)
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower()
                Case CPObjectAction.cpAdd.ToString.ToLower
                    Return CPObjectAction.cpAdd
                Case CPObjectAction.cpUpdate.ToString.ToLower
                    Return CPObjectAction.cpUpdate
                Case CPObjectAction.cpDelete.ToString.ToLower
                    Return CPObjectAction.cpDelete
                Case CPObjectAction.cpList.ToString.ToLower
                    Return CPObjectAction.cpList
                Case Else
                    oExTemp.SetError(-845, sMessagePrefix)
            End Select
        End If
        ' Reached only when nothing matched, so this copies the -845 error.
        mCPEx.CopyError(oExTemp)

    End Function

    ''' <summary>
    ''' Fills the instance from request XML in order: optional re-initialisation, the mandatory
    ''' action, the engagement id, other elements through xmlNodeToEntity, the metadata bypass
    ''' setting, and the raw work location list. Returns 0 when it reaches the end, or -9 when it
    ''' exits early or throws; errors go to mCPEx.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim oExTemp As ApiException = mCPEx.Clone
        Dim oStackFrame As New Diagnostics.StackFrame
        Dim sEngagementId As String = String.Empty
        Dim ReturnResult As Integer = -9

        Dim oXEle As XElement

        Try
            oExTemp.SetSource(oStackFrame)
            'need to clear the string stackFrame
            oStackFrame = Nothing

            'Protection for blank XML.
            If sXML.LastIndexOf("/root") > 0 Then
                ' When a closing root tag is present, both root tags are stripped, so
                ' XElement.Parse reads the single element left inside.
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            oXEle = XElement.Parse(COMUtility.CleanXMLString(sXML))


            If Not bNotInitialize Then
                'Need to call it before any of element in sxml, because of validation the value with metadata.
                initial()
            End If

            '15.0 changes - action mandatory check
            If (oXEle.Element("action") Is Nothing) Then
                oExTemp.SetError(-844, "[Engagement Work Locations].", True)
            Else
                Dim sAction As String = String.Empty
                Dim bIsInputNumeric As Boolean = True
                sAction = oXEle.Element("action").Value
                If Not IsNumeric(sAction) Then bIsInputNumeric = False
                _Action = ConvertAction(sAction, bIsInputNumeric)
                ' An unknown action leaves _Action at 0, which ends processing with -9 as the
                ' result.
                If _Action = 0 Then Exit Try
            End If

            If Not oXEle.Element("engagement") Is Nothing AndAlso
                Not oXEle.Element("engagement").Element("id") Is Nothing Then
                sEngagementId = oXEle.Element("engagement").Element("id").Value
                If Trim(sEngagementId).Length = 0 Then
                    ' For update or delete, a blank id falls back to the engagement already on
                    ' this instance; for other actions it stays blank and Engagement is left
                    ' untouched.
                    If _Action = CPObjectAction.cpUpdate OrElse
                       _Action = CPObjectAction.cpDelete Then
                        sEngagementId = Engagement.Id
                    End If
                End If

                If sEngagementId.Length > 0 Then
                    ' An id that fails IsValidId stops processing with -9 before any other element
                    ' is applied.
                    If IsValidId(sEngagementId) Then
                        Engagement.Id = sEngagementId
                    Else
                        oExTemp.SetError(-9, "Invalid EngagementId.", False)
                        ReturnResult = -9
                        Exit Try
                    End If
                End If
            End If

            ' xmlNodeToEntity maps elements to properties, working on an XmlNode read from the
            ' parsed XElement; the following lines then set the bypass setting and the list
            ' explicitly.
            xmlNodeToEntity(New System.Xml.XmlDocument().ReadNode(oXEle.CreateReader()), False)

            If Not oXEle.Element("bypassmetadatacheck") Is Nothing Then
                Dim sBypass As String = String.Empty
                Dim bIsInputNumeric As Boolean = True
                sBypass = oXEle.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sBypass) Then bIsInputNumeric = False
                ' A missing element resets the setting to cpNothing, so a value from an earlier
                ' request does not carry over.
                BypassMetadataCheck = BypassMetadataCheckConvert(sBypass, bIsInputNumeric)
            Else
                BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.cpNothing
            End If

            ' 15.1 Changes
            If (Not oXEle.Element("sxmlworklocations") Is Nothing) Then
                ' ToString keeps the <sxmlworklocations> element itself around the entries;
                ' xmlToArray searches descendants, so the wrapper does no harm.
                sxmlWorkLocations = oXEle.Element("sxmlworklocations").ToString()
            End If

            If _Action = CPObjectAction.cpUpdate OrElse
                  _Action = CPObjectAction.cpDelete Then
                ' Second fallback for update and delete: if Engagement still has no id, the value
                ' read from the request is used.
                If Len(Engagement.Id) = 0 Then Engagement.Id = sEngagementId
            End If

            ReturnResult = 0
        Catch ex As Exception
            oExTemp.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oExTemp, False)
            mCPEx.WriteLogs(False)
            oExTemp.Dispose()
            oXEle = Nothing
        End Try

        Return ReturnResult
    End Function

    ''' <summary>
    ''' Resolves a work location group id from its user-defined id and/or name through CheckCommand,
    ''' returning the id or an empty string on any failure. The lookup returns either an id or a
    ''' code: "-10" becomes error -10 with a not-found message, "-11" becomes -11, and any other
    ''' invalid value becomes -7. Sets _Action to 0 as a side effect.
    ''' </summary>
    Private Function getWorkLocationGroupId(ByVal sUserDefinedId As String, ByVal sName As String) As String
        Dim ioStackFrame As New Diagnostics.StackFrame
        Dim ioEx As ApiException = mCPEx.Clone
        Dim sWorkLocationGroupId As String = String.Empty
        Try
            ioEx.SetSource(ioStackFrame)
            ioStackFrame = Nothing
            'Since this is internal, then reset the action
            _Action = 0

            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, sUserDefinedId, "sUserDefinedId: ")
            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, sName, "sName: ")

            ' Both inputs empty records -7, but the lookup below is still made.
            If Len(sUserDefinedId) = 0 AndAlso Len(sName) = 0 Then
                ioEx.SetError(-7, "", False)
            End If

            InitializeGlobalContext()
            validateConnection()
            ' Context and connection are prepared on every call, since xmlToArray can call this
            ' once per entry.
            sWorkLocationGroupId = CheckCommand.GetWorkLocationGroupId(sUserDefinedId, sName).ReturnString

            If Not IsValidId(sWorkLocationGroupId) Then

                If sWorkLocationGroupId = "-10" Then
                    sWorkLocationGroupId = String.Empty
                    ioEx.SetError(-10, "The worklocation group cannot be found.", False)
                ElseIf sWorkLocationGroupId = "-11" Then
                    sWorkLocationGroupId = String.Empty
                    ioEx.SetError(-11, "", False)
                Else
                    sWorkLocationGroupId = String.Empty
                    ioEx.SetError(-7, "", False)
                End If
                Exit Try
            End If
        Catch ex As Exception
            sWorkLocationGroupId = String.Empty
            ioEx.CopyError(ex)
        Finally
            mCPEx.CopyError(ioEx)
            mCPEx.WriteLogs()
            ioEx = Nothing
        End Try

        Return sWorkLocationGroupId
    End Function

    ''' <summary>
    ''' Same pattern as getWorkLocationGroupId, but scoped to a group whose id is turned into a Guid
    ''' for the lookup. Returns the location id or an empty string. "-10" maps to a not-found error,
    ''' "-11" to -11, and other invalid results to -7. Also sets _Action to 0.
    ''' </summary>
    Private Function getWorkLocationId(ByVal sUserDefinedId As String, ByVal sName As String,
                                       ByVal sWorkLocationGroupId As String) As String
        Dim ioStackFrame As New Diagnostics.StackFrame
        Dim ioEx As ApiException = mCPEx.Clone
        Dim dsWorkLocationId As New DataSet
        Dim sWorkLocationId As String = String.Empty
        Dim sWorkLocationName As String = String.Empty

        Try
            ioEx.SetSource(ioStackFrame)
            ioStackFrame = Nothing
            'Since this is internal, then reset the action
            _Action = 0

            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, sUserDefinedId, "sUserDefinedId: ")
            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, sName, "sName: ")
            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, sWorkLocationGroupId, "sWorkLocationGroupId: ")

            If Not IsValidId(sWorkLocationGroupId) Then ioEx.SetError(-7, "", False)
            If Len(sUserDefinedId) = 0 AndAlso Len(sName) = 0 Then ioEx.SetError(-7, "", False)
            InitializeGlobalContext()
            validateConnection()
            sWorkLocationId = CheckCommand.GetWorkLocationId(sUserDefinedId, sName, New Guid(sWorkLocationGroupId)).ReturnString

            ' Any result that is not a valid id is cleared, so xmlToArray sees an empty string and
            ' drops the entry.
            If Not IsValidId(sWorkLocationId) Then

                If sWorkLocationId = "-10" Then
                    sWorkLocationId = String.Empty
                    ioEx.SetError(-10, "The worklocation cannot be found.", False)
                ElseIf sWorkLocationId = "-11" Then
                    sWorkLocationId = String.Empty
                    ioEx.SetError(-11, "", False)
                Else
                    sWorkLocationId = String.Empty
                    ioEx.SetError(-7, "", False)
                End If
                Exit Try
            End If

        Catch ex As Exception
            sWorkLocationId = String.Empty
            ioEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(ioEx)
            mCPEx.WriteLogs()
            ioEx = Nothing
            If Not dsWorkLocationId Is Nothing Then dsWorkLocationId = Nothing
        End Try

        Return sWorkLocationId
    End Function

    ''' <summary>
    ''' Maps the request value to a metadata check mode. Numeric 1 gives cpBypass and 2 gives
    ''' cpByPassRegex. Text is matched case-insensitively against "cpbypass" and the lower-case name
    ''' of cpByPassRegex. Every other value, including 0, gives cpNothing, and no error is raised
    ''' for unrecognised input.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object,
                                                ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return Albezo.Base.UIBase.CPMetadataCheck.cpBypass
                Case "2"
                    Return Albezo.Base.UIBase.CPMetadataCheck.cpByPassRegex
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.cpNothing
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case "cpbypass"
                    Return Albezo.Base.UIBase.CPMetadataCheck.cpBypass
                Case Albezo.Base.UIBase.CPMetadataCheck.cpByPassRegex.ToString.ToLower
                    Return Albezo.Base.UIBase.CPMetadataCheck.cpByPassRegex
                Case Else
                    Return Albezo.Base.UIBase.CPMetadataCheck.cpNothing
            End Select
        End If
    End Function
#End Region

    ''' <summary>
    ''' Prepares the engagement's taxation item for saving. It loads a snapshot of the stored
    ''' settings and list, fills settings the request left unassigned from it, parses and validates
    ''' the submitted list, builds a &lt;taxs&gt; XML with one tax element per changed entry, and
    ''' copies everything to the entity. Returns 0 on success, -14 when validation fails, and -1 on
    ''' an exception. A failed snapshot load records its code but does not stop the method.
    ''' </summary>
    Friend Function PopulateWorkLocation(ByRef mEngagementTaxation As Albezo.BusinessServices.Engagement.EngagementTaxationEntity) As Integer
        Dim ioEx As ApiException = mCPEx.Clone()
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim ReturnResult As Integer = -1
        Dim rowNo As Integer

        Dim xmldoc As New XmlDocument

        Try
            'Perform GetById
            _objOriginal = New ApiEngWorkLocation
            ' The snapshot shares this instance's connection and engagement id; the internal flag
            ' makes its GetById fill _arrEngWorkLocation instead of XML.
            _objOriginal.CPConnection = mCPCon
            _objOriginal.Engagement.Id = Engagement.Id
            _objOriginal._InternalCallFromSave = True
            ReturnResult = _objOriginal.GetById()

            If Not ReturnResult = 0 Then
                ioEx.SetError(ReturnResult)
            End If

            ' Settings whose mCPVars entry reports no assigned value take the stored values, so a
            ' request that omits them keeps what is saved.
            If Me.mCPVars("DefaultWorkLocationGroup").ValueAssigned = False Then
                Me.DefaultWorkLocationGroup = _objOriginal.DefaultWorkLocationGroup
            End If

            If Me.mCPVars("DefaultWorkLocation").ValueAssigned = False Then
                Me.DefaultWorkLocation = _objOriginal.DefaultWorkLocation
            End If

            If Me.mCPVars("AllowRTLocOverride").ValueAssigned = False Then
                Me.AllowRTLocOverride = _objOriginal.AllowRTLocOverride
            End If

            ' A blank list leaves _arrEngWorkLocation Nothing, so no tax elements are written and
            ' only the settings change.
            If Trim(sxmlWorkLocations).Length <> 0 Then
                _arrEngWorkLocation = xmlToArray(sxmlWorkLocations)
            End If

            If Not validateMe() Then
                mCPEx.SetError(-14)
                ReturnResult = -14
                Exit Try
            End If

            'Handle data insert
            xmldoc.LoadXml("<taxs></taxs>")

            If ((Not _arrEngWorkLocation Is Nothing) AndAlso (_arrEngWorkLocation.Length > 0)) Then
                Dim root As XmlElement = xmldoc.DocumentElement
                Dim oldnode As XmlNode = xmldoc.CreateElement("tax")
                Dim xmlTempNode As XmlElement

                For rowNo = 0 To _arrEngWorkLocation.Length - 1
                    With _arrEngWorkLocation(rowNo)
                        ' Unchanged entries are skipped, so resubmitting the stored state produces
                        ' an empty <taxs> and LocationChanged False.
                        If .changed Then
                            xmlTempNode = CType(oldnode.Clone(), XmlElement)
                            ' Example: with the snapshot's AllLocations False, an entry switched
                            ' on gives <tax type="li" parentid=group id codeid=location id/> and
                            ' one switched off gives type "ld"; with AllLocations True, every
                            ' changed entry gets type "l".
                            If _objOriginal.AllLocations Then
                                xmlTempNode.SetAttribute("type", "l")
                            ElseIf .selected Then
                                xmlTempNode.SetAttribute("type", "li")
                            Else
                                xmlTempNode.SetAttribute("type", "ld")
                            End If
                            xmlTempNode.SetAttribute("parentid", .worklocationgroupid)
                            xmlTempNode.SetAttribute("codeid", .worklocationid)
                            root.AppendChild(xmlTempNode)
                        End If
                    End With
                Next
            End If

            Dim bLocationChanged As Boolean = False
            If xmldoc.SelectNodes("//tax").Count > 0 Then
                bLocationChanged = True
            End If

            Dim allLocation As AllLoc
            If _objOriginal.AllLocations = True Then
                allLocation = AllLoc.cpAPPLYWORKLOCATIONS
            Else
                allLocation = AllLoc.cpNOAPPLYWORKLOCATIONS
            End If

            With mEngagementTaxation
                .ExternalClient = True
                ' The entity's own metadata check is bypassed here, after validateMe has already
                ' run its checks.
                .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
                .AllLocOver = AllowRTLocOverride

                ' An empty id is sent as a null identity field; any other id must be a valid Guid
                ' string, or the constructor throws and the method returns -1.
                If String.Compare(DefaultWorkLocationGroup.Id, String.Empty) = 0 Then
                    .DefaultLocationGroup = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(Nothing)
                Else
                    .DefaultLocationGroup = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(DefaultWorkLocationGroup.Id))
                End If

                If String.Compare(DefaultWorkLocation.Id, String.Empty) = 0 Then
                    .DefaultLocation = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(Nothing)
                Else
                    .DefaultLocation = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(DefaultWorkLocation.Id))
                End If

                .LocationChanged = bLocationChanged
                .AllLocs = allLocation
                .LocXml = xmldoc.InnerXml
            End With
            ReturnResult = 0
        Catch ex As Exception
            ReturnResult = -1
            ioEx.CopyError(ex)
        Finally
            mCPEx.CopyError(ioEx)
            ioEx.WriteLogs()
            ioEx = Nothing
        End Try

        Return ReturnResult
    End Function
#End Region

#Region "Initialize/Constructor"
    ''' <summary>
    ''' mCPEx is created before initial, because initial calls mCPEx.SetSource.
    ''' </summary>
    Public Sub New()
        mCPEx = New ApiException
        initial()
    End Sub
#End Region

#Region "Methods: Non CPBusinessBase"
    ''' <summary>
    ''' Returns the list template and clears _mAction; it reads nothing from the engagement.
    ''' </summary>
    Public Function GetXMLStructure() As String
        _mAction = 0
        Return _sxmlWorkLocationsTemplate
    End Function

    ''' <summary>
    ''' Loads an engagement's work location settings and list; a non-empty id argument replaces
    ''' Engagement.Id. Settings come from the engagement and its taxation item, then rows of type
    ''' "l" are fetched: on the internal snapshot they fill _arrEngWorkLocation, otherwise
    ''' sxmlWorkLocations. Returns 0 when rows exist, -9 when the table is empty, and -1 for a null
    ''' dataset or any exception.
    ''' </summary>
    Public Function GetById(Optional ByVal sEngagementId As String = "") As Integer
        Dim oExTemp As ApiException = mCPEx.Clone
        oExTemp.SetSource(New Diagnostics.StackFrame)
        Dim oEngagement As Albezo.BusinessServices.Engagement.EngagementEntity = Nothing
        Dim dsWorkLocation As New DataSet

        Try
            GetById = -1
            mCPEx.SetLogs(CPLogLevelType.cpLOGFULL, sEngagementId, "sEngagementId:")

            If (sEngagementId.Length > 0) Then
                Engagement.Id = sEngagementId
            End If

            If Not IsValidId(Engagement.Id) Then oExTemp.SetError(-7, "[Engagement.Id]")
            InitializeGlobalContext()

            validateConnection()

            If (oEngagement Is Nothing) Then
                oEngagement = EngagementEntity.GetEngagement(New System.Guid(Engagement.Id), True)
            End If

            ' Engagement is replaced by a new Identity carrying the stored id, name and alternate
            ' name.
            Engagement = New Albezo.CommonServices.DataTypes.Identity(oEngagement.EngagementId.ToString, oEngagement.Name, oEngagement.AlternateName)
            AllLocations = DBNull2Nothing(oEngagement.AllLocations)
            ' Defaults and signatures are set only when the stored value is not null; otherwise
            ' the previous values, normally the empty identities from initial, remain.
            If DBNull2Nothing(oEngagement.EngagementTaxation.DefaultLocationGroup) IsNot Nothing Then DefaultWorkLocationGroup = New Albezo.CommonServices.DataTypes.Identity(oEngagement.EngagementTaxation.DefaultLocationGroup.ToString, oEngagement.EngagementTaxation.DefaultLocationGroup.Name)
            If DBNull2Nothing(oEngagement.EngagementTaxation.DefaultLocation) IsNot Nothing Then DefaultWorkLocation = New Albezo.CommonServices.DataTypes.Identity(oEngagement.EngagementTaxation.DefaultLocation.ToString, oEngagement.EngagementTaxation.DefaultLocation.Name)
            AllowRTLocOverride = DBNull2Nothing(oEngagement.EngagementTaxation.AllLocOver)

            If DBNull2Nothing(oEngagement.CreatedBy) IsNot Nothing Then CreatedBy = New Albezo.CommonServices.DataTypes.Signature(oEngagement.CreatedBy.ToString, oEngagement.CreatedBy.Name, oEngagement.CreatedBy.AlternateName, DBNull2Nothing(oEngagement.CreatedOn.Date))
            If DBNull2Nothing(oEngagement.UpdatedBy) IsNot Nothing Then UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(oEngagement.UpdatedBy.ToString, oEngagement.UpdatedBy.Name, oEngagement.UpdatedBy.AlternateName, DBNull2Nothing(oEngagement.UpdatedOn.Date))

            dsWorkLocation = New DataSet
            dsWorkLocation = EngagementEntity.GetEngagementTaxations(Engagement.Id, "l")

            If Not dsWorkLocation Is Nothing Then

                If dsWorkLocation.Tables.Count > 0 AndAlso dsWorkLocation.Tables(0).Rows.Count > 0 Then
                    If _InternalCallFromSave = True Then
                        _arrEngWorkLocation = datasetToArray(dsWorkLocation)
                    Else
                        sxmlWorkLocations = datasetToXML(dsWorkLocation)
                    End If

                    GetById = 0
                Else
                    ' An engagement without location rows returns -9; PopulateWorkLocation records
                    ' that code on its error object and carries on.
                    GetById = -9
                End If
            End If

        Catch ex As Exception
            oExTemp.CopyError(ex)
        Finally
            mCPEx.CopyError(oExTemp)
            oExTemp.WriteLogs()
            oExTemp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves the work location settings of the engagement in Engagement.Id. It checks the id, locks
    ''' and loads the engagement, lets PopulateWorkLocation fill its taxation item (creating one if
    ''' missing), and saves when the entity reports it is savable. Results are 0 on success, -7 for
    ''' a bad id, -832 when another user holds the lock, -10 when the engagement is not found, -14
    ''' on validation failure, and -1 on other failures.
    ''' </summary>
    Public Function Save() As Integer
        Dim ioEx As ApiException = mCPEx.Clone
        ioEx.SetSource(New Diagnostics.StackFrame)
        Dim ReturnResult As Integer = -1
        Dim ioXmlDoc As New XmlDocument
        Dim mEngagment As EngagementEntity = Nothing
        Dim oApiEngagement As ApiEngagement = Nothing
        Dim sLockUserStatus As String = String.Empty

        Try
            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, Engagement.Id, "EngagementId:")
            ioEx.SetLogs(CPLogLevelType.cpLOGFULL, sxmlWorkLocations, "sxmlWorkLocations:")

            'retrieve key value from mcpvar
            If Not IsValidId(Engagement.Id) Then
                ReturnResult = -7
                ioEx.SetError(-7, "[EngagementId]")
            End If

            InitializeGlobalContext()
            validateConnection()

            'lock engagment
            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = mCPCon
            sLockUserStatus = oApiEngagement.LockEngagement(Engagement.Id, True)

            ' A non-empty status naming someone other than the login user means another user holds
            ' the lock; the status text goes into the -832 error.
            If (Trim(sLockUserStatus).Length > 0) _
                AndAlso (Not sLockUserStatus = mCPCon.LoginUser.Name) Then
                ReturnResult = -832
                ioEx.SetError(ReturnResult, sLockUserStatus)
                Exit Try
            End If

            Try
                ' Only a not-found data portal error is handled here; any other exception goes to
                ' the outer Catch.
                mEngagment = EngagementEntity.GetEngagement(New System.Guid(Engagement.Id), True)
            Catch foc As Csla.DataPortalException When TypeOf foc.BusinessException Is RecordNotFoundException
                'clear bacause record not found means datase not modified
                ReturnResult = -10
                ioEx.SetError(ReturnResult, "[" & Engagement.Id & "]")

            End Try

            If (Not mEngagment Is Nothing) Then
                'v12.2 change
                'find if default taxation exist - create new item if not exist
                If (mEngagment.EngagementTaxation Is Nothing) Then mEngagment.EngagementTaxation = mEngagment.NewEngagementTaxationItem
                ' PopulateWorkLocation's result gates the save below: any value other than 0 skips
                ' it.
                ReturnResult = PopulateWorkLocation(mEngagment.EngagementTaxation)
            End If

            If Not mEngagment Is Nothing AndAlso ReturnResult = 0 Then
                If (mEngagment.IsSavable()) Then
                    Try
                        mEngagment.Save()
                        ReturnResult = 0
                        mCPEx.SetLogs(CPLogLevelType.cpLOGNORMAL, "Engagement Work locations are successfully updated.")
                    Catch e As Exception
                        ReturnResult = -1
                        ioEx.CopyError(e)
                    End Try
                Else
                    ' When the entity is not savable, the name and description of every broken
                    ' rule are listed in the -1 error text.
                    ReturnResult = -1
                    Dim sb As StringBuilder = New StringBuilder()
                    sb.AppendFormat("Save Engagement Work locations failed:")
                    sb.AppendLine()
                    For Each br As Csla.Rules.BrokenRule In mEngagment.GetAllBrokenRules()
                        sb.AppendFormat("RuleName: {0} Description: {1}", br.RuleName, br.Description)
                        sb.AppendLine()
                    Next
                    ioEx.SetError(ReturnResult, sb.ToString())
                End If
            End If

        Catch ex As Exception
            ioEx.CopyError(ex)
        Finally
            ' Runs on every exit once the ApiEngagement exists, including the early exit after a
            ' lock conflict, and calls LockEngagement with False.
            If Not oApiEngagement Is Nothing Then
                'unlock engagement
                sLockUserStatus = oApiEngagement.LockEngagement(Engagement.Id, False)
                oApiEngagement = Nothing
            End If
            mCPEx.CopyError(ioEx)
            ioEx.WriteLogs()
            ioEx = Nothing
        End Try

        Return ReturnResult
    End Function

#End Region

#Region "Deserialization stuff "
    ''' <summary>
    ''' After deserialisation, null signatures and a null list string are replaced with empty
    ''' values, so later code can use them without null checks.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        If (Me.CreatedBy Is Nothing) Then Me.CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        If (Me.UpdatedBy Is Nothing) Then Me.UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        If (Me.sxmlWorkLocations Is Nothing) Then Me.sxmlWorkLocations = String.Empty
    End Sub
#End Region

End Class

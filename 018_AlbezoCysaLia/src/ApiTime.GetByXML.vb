Option Strict Off
Option Explicit On

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessServices
Imports system.enterpriseservices
Imports System.Xml

Partial Public Class ApiTime
    Inherits Albezo.CysaLia.APIEntityBase
    Implements Albezo.Base.BusinessBase.ITimeBase

    ''' <summary>
    ''' Given XML that contains a Time ID this gets a fully populated Time from the database
    '''  into an XML string.
    ''' </summary>
    ''' <param name="sXML">Input parameter XML.</param>
    ''' <param name="sTimeId">Input parameter Time Id.</param>
    ''' <returns>XML string document</returns>
    '''
    ''' <remarks>
    ''' Sample XML
    ''' <?xml version="1.0"?>
    ''' <time>   
    '''     <timeid>Time id</timeid>
    '''     <createdbyid>ClientAPIuser</createdbyid>
    '''     <createdon>4/20/2006 11:17:19 PM</createdon>
    '''     <updatedbyid>ClientAPIuser</updatedbyid>
    '''     <updatedon>5/4/2006 2:46:34 PM</updatedon>
    '''     <timeid>Time id</timeid> 
    '''     <customer alternatename="" id="" name=""/>
    '''     <engagement alternatename="Sample name used for searching" id="Guid of an Engagement" name="Sample engagement name"/>
    '''     <project alternatename="#alternate name#" id="IT initiative dev" name="Information Technology Initiative"/>
    '''     <resource alternatename="" id="" name=""/>
    '''     <billable>1</billable>
    '''     <fedaudit>0</fedaudit>
    '''     <bookedbyresource alternatename="" id="" name=""/>
    '''     <adjustedovertimehours>0</adjustedovertimehours>
    '''     <adjustedregularhours>0</adjustedregularhours>
    '''     <adjustmentstatus>0</adjustmentstatus>
    '''     <adjustmenttimeparent/>
    '''     <adjustmenttimestatus/>
    '''     <description>Sample description</description>
    '''     <historycomments/>
    '''     <overtimehours>0</overtimehours>
    '''     <regularhours>12</regularhours>
    '''     <starttime>0</starttime>
    '''     <task alternatename="" id="" name=""/>
    '''     <timecode1 id="" name=""/>
    '''     <timecode2 id="" name=""/>
    '''     <timecode3 id="" name=""/>
    '''     <timedate>1/1/2006</timedate>
    '''     <editable></editable>
    '''     <workcodecategory alternatename="" id="" name=""/>
    '''     <workcode alternatename="" id="" name=""/>
    '''     <worklocationgroup alternatename="" id="" name=""/>
    '''     <worklocation alternatename="" id="" name=""/>
    ''' </time>
    ''' </remarks>
    Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sTimeId As String = "") As String Implements Albezo.Base.BusinessBase.ITimeBase.GetByXML
        ' Created at entry so SetSource records this method as the error source.
        Dim oStackFrame As New StackFrame
        Dim oXml As New XmlDocument
        Dim oXnl As XmlNodeList = Nothing
        ' Working on a clone keeps this call's errors separate until the Finally block merges them
        ' into mCPEx.
        Dim oEx As ApiException = mCPEx.Clone
        Dim oTime As New ApiTime
        Dim lError As Integer = 0
        Dim sTime As String = String.Empty
        ' The result starts as the caller's own input, captured before any default template is
        ' substituted. Every path that does not reach the fill loop returns that input unchanged,
        ' including an empty string when no XML was passed.
        Dim sReturnXml As String = sXML
        Try
            oEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            'If no XML input then use the default XML structure instead.
            If sXML = String.Empty Then
                ' The default template is used only for filling. sReturnXml still holds the empty
                ' input, so a call that fails after this point returns an empty string.
                sXML = GetXMLStructure()
            End If

            'Clean up the input xml before setting it to the testable xml object.
            oXml.LoadXml(COMUtility.CleanXMLString(sXML))

            'Check that the ID given is a valid ID pattern
            If sTimeId = String.Empty Then
                ' Takes the first timeid anywhere in the document; the sample template has two and
                ' only the first counts. InnerXml keeps any markup inside the element. A template
                ' with no timeid makes SelectSingleNode return Nothing, and the resulting
                ' exception lands in the Catch below.
                sTime = oXml.SelectSingleNode("//timeid").InnerXml
            Else
                sTime = sTimeId
                If COMUtility.IsValidId(sTimeId, False) = False Then
                    lError = -7
                    oEx.SetWarnings(lError, "Invalid or missing parameter: sTimeId")
                    Exit Try
                End If
            End If
            If sTime.Length = 0 Then
                sTime = Me.TimeId
            End If
            ' VB compares a Nothing sTimeId as equal to String.Empty, so sTime cannot be Nothing
            ' before the fallback. Only Me.TimeId can bring in Nothing, hence the explicit check.
            If (sTime Is Nothing) OrElse sTime.Length = 0 Then
                ' A missing id is reported as a warning, not an error. Exit Try skips the lookup,
                ' so the input XML comes back untouched.
                lError = -7
                oEx.SetWarnings(lError, "Invalid or missing parameter: sTimeId")
                Exit Try
            End If

            'Get and set Time data.
            With oTime
                .CPConnection = mCPCon
                ' The lookup fills a separate ApiTime on the shared connection, so this instance's
                ' own fields are never changed here. Any non-zero result skips the fill and is
                ' logged as an error instead.
                lError = .GetById(sTime)

                'If we get a good success getting the Time and update the XML data passed in.
                If lError = 0 Then
                    'If There are no child nodes present in the xml input @ header level.
                    If Not oXml.SelectSingleNode("//time").HasChildNodes Then
                        'Do nothing
                    Else
                        ' The output is rebuilt from the document only in this branch. A time
                        ' element with no children returns the input exactly as given.
                        Dim oChildNodes As XmlNode
                        ' Only the InnerText of each child is replaced, never the child itself, so
                        ' the collection being walked keeps its members during the loop.
                        For Each oChildNodes In oXml.SelectSingleNode("//time").ChildNodes
                            ' If the element is set by the user, it may have child nodes (such as an ID and name).
                            ' Structure an Xml nodes collection to populate an Object's data, retaining the User's input xml order.
                            ' This allows the User to edit relations between parent/child and child/child elements, which requires data to be set.
                            If oChildNodes.HasChildNodes Then
                                ' Reset for leaf elements so a relation case never reuses the list
                                ' left over from an earlier element.
                                oXnl = oChildNodes.ChildNodes
                            Else
                                oXnl = Nothing
                            End If
                            ' Element names match case-sensitively here, while the id, name and
                            ' alternatename children below are matched after ToLower. Elements not
                            ' listed keep their template text. A repeated element is filled again
                            ' each time it appears.
                            Select Case oChildNodes.Name
                                Case "createdbyid"
                                    ' Written without any check, so an empty creator id clears the
                                    ' template text.
                                    oChildNodes.InnerText = .CreatedBy.ActionPerson.Id
                                Case "createdon"
                                    ' Dates are written only when later than DateTime.MinValue, so
                                    ' an unset date leaves the template text. With Option Strict
                                    ' Off the Date becomes text by implicit conversion, which
                                    ' follows the current culture. Under en-US that gives
                                    ' 4/20/2006 11:17:19 PM, and a midnight value drops the time,
                                    ' giving 1/1/2006.
                                    If IsDate(.CreatedOn) Then
                                        If .CreatedOn > System.DateTime.MinValue Then
                                            oChildNodes.InnerText = .CreatedOn
                                        End If
                                    End If
                                Case "updatedbyid"
                                    ' Unlike createdbyid, the updater's id is written only when
                                    ' IsValidId accepts it.
                                    If COMUtility.IsValidId(.UpdatedBy.ActionPerson.Id, False) = True Then
                                        oChildNodes.InnerText = .UpdatedBy.ActionPerson.Id
                                    End If
                                Case "updatedon"
                                    If IsDate(.UpdatedOn) Then
                                        If .UpdatedOn > System.DateTime.MinValue Then
                                            oChildNodes.InnerText = .UpdatedOn
                                        End If
                                    End If
                                Case "timeid"
                                    ' Only add this one if it has a value.
                                    If .TimeId <> String.Empty Then
                                        oChildNodes.InnerText = .TimeId
                                    End If
                                Case "customer"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        ' For relation elements, only child elements named id,
                                        ' name or alternatename are filled. Attributes such as
                                        ' id="" on the element itself are not read or written.
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    ' The id is written only when IsValidId accepts the
                                                    ' related record's Id; otherwise the template's text
                                                    ' stays.
                                                    If COMUtility.IsValidId(.Customer.Id, True) = True Then
                                                        oXn.InnerText = .Customer.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .Customer.Name <> String.Empty Then
                                                        oXn.InnerText = .Customer.Name
                                                    End If
                                                Case "alternatename"
                                                    ' Only add this one if it has a value.
                                                    If .Customer.AlternateName <> String.Empty Then
                                                        oXn.InnerText = .Customer.AlternateName
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "engagement"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.Engagement.Id, True) = True Then
                                                        oXn.InnerText = .Engagement.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .Engagement.Name <> String.Empty Then
                                                        oXn.InnerText = .Engagement.Name
                                                    End If
                                                Case "alternatename"
                                                    ' Only add this one if it has a value.
                                                    If .Engagement.AlternateName <> String.Empty Then
                                                        oXn.InnerText = .Engagement.AlternateName
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "project"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.Project.Id, True) = True Then
                                                        oXn.InnerText = .Project.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .Project.Name <> String.Empty Then
                                                        oXn.InnerText = .Project.Name
                                                    End If
                                                Case "alternatename"
                                                    ' Only add this one if it has a value.
                                                    If .Project.AlternateName <> String.Empty Then
                                                        oXn.InnerText = .Project.AlternateName
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "resource"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.Resource.Id, True) = True Then
                                                        oXn.InnerText = .Resource.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .Resource.Name <> String.Empty Then
                                                        oXn.InnerText = .Resource.Name
                                                    End If
                                                Case "alternatename"
                                                    ' Only add this one if it has a value.
                                                    If .Resource.AlternateName <> String.Empty Then
                                                        oXn.InnerText = .Resource.AlternateName
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "billable"
                                    ' Flags, hours and status values are written unconditionally
                                    ' through implicit string conversion, so they always replace
                                    ' whatever the template held.
                                    oChildNodes.InnerText = .Billable
                                Case "fedaudit"
                                    oChildNodes.InnerText = .FedAudit
                                Case "bookedbyresource"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.BookedByResource.Id, True) = True Then
                                                        oXn.InnerText = .BookedByResource.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .BookedByResource.Name <> String.Empty Then
                                                        oXn.InnerText = .BookedByResource.Name
                                                    End If
                                                Case "alternatename"
                                                    ' Only add this one if it has a value.
                                                    If .BookedByResource.AlternateName <> String.Empty Then
                                                        oXn.InnerText = .BookedByResource.AlternateName
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "adjustedovertimehours"
                                    oChildNodes.InnerText = .AdjustedOvertimeHours
                                Case "adjustedregularhours"
                                    oChildNodes.InnerText = .AdjustedRegularHours
                                Case "adjustmentstatus"
                                    oChildNodes.InnerText = .AdjustmentStatus
                                Case "adjustmenttimeparent"
                                    ' Written even when empty, which clears any template text.
                                    ' Description, by contrast, keeps the template's text when the
                                    ' entry has none.
                                    oChildNodes.InnerText = .AdjustmentTimeParent
                                Case "adjustmenttimestatus"
                                    oChildNodes.InnerText = .AdjustmentTimeStatus
                                Case "description"
                                    ' Only add this one if it has a value.
                                    If .Description <> String.Empty Then
                                        oChildNodes.InnerText = .Description
                                    End If
                                Case "historycomments"
                                    oChildNodes.InnerText = .HistoryComments
                                Case "overtimehours"
                                    oChildNodes.InnerText = .OvertimeHours
                                Case "regularhours"
                                    oChildNodes.InnerText = .RegularHours
                                Case "starttime"
                                    oChildNodes.InnerText = .StartTime
                                Case "task"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.Task.Id, True) = True Then
                                                        oXn.InnerText = .Task.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .Task.Name <> String.Empty Then
                                                        oXn.InnerText = .Task.Name
                                                    End If
                                                Case "alternatename"
                                                    ' Only add this one if it has a value.
                                                    If .Task.AlternateName <> String.Empty Then
                                                        oXn.InnerText = .Task.AlternateName
                                                    End If
                                            End Select
                                        Next
                                    End If
                                ' Time codes, work codes and work locations fill only id and name.
                                ' An alternatename child under them keeps its template text.
                                Case "timecode1"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.TimeCode1.Id, True) = True Then
                                                        oXn.InnerText = .TimeCode1.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .TimeCode1.Name <> String.Empty Then
                                                        oXn.InnerText = .TimeCode1.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "timecode2"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.TimeCode2.Id, True) = True Then
                                                        oXn.InnerText = .TimeCode2.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .TimeCode2.Name <> String.Empty Then
                                                        oXn.InnerText = .TimeCode2.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "timecode3"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.TimeCode3.Id, True) = True Then
                                                        oXn.InnerText = .TimeCode3.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .TimeCode3.Name <> String.Empty Then
                                                        oXn.InnerText = .TimeCode3.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "timedate"
                                    ' Unlike createdon and updatedon, there is no MinValue check
                                    ' here, so any value IsDate accepts is written.
                                    If IsDate(.TimeDate) Then
                                        oChildNodes.InnerText = .TimeDate
                                    End If
                                Case "editable"
                                    oChildNodes.InnerText = .Editable
                                Case "workcodecategory"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.WorkCodeCategory.Id, True) = True Then
                                                        oXn.InnerText = .WorkCodeCategory.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .WorkCodeCategory.Name <> String.Empty Then
                                                        oXn.InnerText = .WorkCodeCategory.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "workcode"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.WorkCode.Id, True) = True Then
                                                        oXn.InnerText = .WorkCode.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .WorkCode.Name <> String.Empty Then
                                                        oXn.InnerText = .WorkCode.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "worklocationgroup"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.WorkLocationGroup.Id, True) = True Then
                                                        oXn.InnerText = .WorkLocationGroup.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .WorkLocationGroup.Name <> String.Empty Then
                                                        oXn.InnerText = .WorkLocationGroup.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                                Case "worklocation"
                                    ' Loop through oXnl XmlNodeList and set Xml data only to the User's input data.
                                    If Not oXnl Is Nothing AndAlso oXnl.Count > 0 Then
                                        Dim oXn As XmlNode
                                        For Each oXn In oXnl
                                            ' Only set xml for ID or name element.
                                            Select Case oXn.Name.ToLower
                                                Case "id"
                                                    If COMUtility.IsValidId(.WorkLocation.Id, True) = True Then
                                                        oXn.InnerText = .WorkLocation.Id
                                                    End If
                                                Case "name"
                                                    ' Only add this one if it has a value.
                                                    If .WorkLocation.Name <> String.Empty Then
                                                        oXn.InnerText = .WorkLocation.Name
                                                    End If
                                            End Select
                                        Next
                                    End If
                            End Select
                        Next
                        ' Output retrieved Time data as XML.
                        sReturnXml = oXml.InnerXml
                    End If
                Else
                    oEx.SetError(lError, "GetByXML: Error retrieving Time data.", True, "")
                End If
            End With
        Catch ex As Exception
            ' Nothing is rethrown. Malformed XML, a template without a timeid or time element, or
            ' any failure inside the fill loop is recorded here, and the caller still gets
            ' sReturnXml.
            oEx.CopyError(ex, True)
        Finally
            ' Errors were gathered on the clone. They are copied back into mCPEx before WriteLogs
            ' so this call's problems reach the log, and oEx is disposed only after that copy.
            ' This block also runs after Exit Try.
            Me.mCPEx.CopyError(oEx, False)
            Me.mCPEx.WriteLogs(False)
            oEx.Dispose()
            oXml = Nothing
            oTime = Nothing
        End Try
        Return sReturnXml
    End Function

End Class

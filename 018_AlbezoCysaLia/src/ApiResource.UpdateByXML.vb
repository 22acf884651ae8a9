' Updates and creates resource records from XML, returns the XML template, and finds a resource id
' by a user-defined text field. UpdateByXML and CreateByXML parse the cleaned XML, fill a separate
' ApiResource from the resource element through SetPropertiesByXML, then call Update or Add and
' return its integer status. Each public method logs into a clone of the shared mCPEx. In Finally
' it merges that clone back into mCPEx and writes the logs, so callers read error details from
' mCPEx after the call. After deserialization, missing Address and Payroll sub-objects are
' recreated.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices.Resource
Imports System.IO.Compression
Imports Albezo.CommonServices
Imports Albezo.BusinessServices
Imports System.Xml.Serialization
Imports Albezo.Base.Validation

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IResourceBase

#Region "Private variables"

    Private Const _BASEDATE As Date = #1/1/1753#

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' The id is taken from sResourceId first, then the resourceid element, then this instance's
    ''' ResourceId, and last from a lookup by names and an entity field. The return stays -9 when an
    ''' exception occurs before any status is assigned.
    ''' </summary>
    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sResourceId As String = "") As Integer

        ' Errors and logs are kept on a clone and merged into mCPEx in Finally, so mCPEx gets them
        ' once on every exit path.
        Dim CPLocalEx As ApiException = mCPEx.Clone
        Dim oXMLDoc As System.Xml.XmlDocument
        Dim oRes As New ApiResource

        Dim sResID As String = String.Empty
        Dim iRtn As Integer = -9

        Dim sUserDefResId As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sMiddleName As String = String.Empty
        Dim sLastName As String = String.Empty

        Dim seEntity As String = String.Empty
        Dim scUDFValue As String = String.Empty

        Try

            CPLocalEx.SetSource(New System.Diagnostics.StackFrame)
            _Action = CPObjectAction.Edit
            CPLocalEx.SetLogs(CPLogLevelType.Debug, "sXML", "")
            CPLocalEx.SetLogs(CPLogLevelType.Debug, "sResourceId", "")
            CPLocalEx.SetLogs(CPLogLevelType.InternalInfo1, "Begin ApiResource.UpdateByXML", "UpdateByXML")

            oXMLDoc = New System.Xml.XmlDocument
            oXMLDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            If sResourceId = String.Empty Then
                If Not oXMLDoc.SelectSingleNode("//resource/resourceid") Is Nothing Then
                    ' InnerXml is used, so escaped characters such as ampersands stay in entity
                    ' form in the id.
                    sResID = oXMLDoc.SelectSingleNode("//resource/resourceid").InnerXml
                End If
            Else
                sResID = sResourceId
            End If

            ' The loaded instance's ResourceId is used only when neither the argument nor the XML
            ' gave an id.
            If sResID.Length = 0 Then
                If Me.ResourceId IsNot Nothing AndAlso Me.ResourceId.Length <> 0 Then
                    sResID = Me.ResourceId
                End If
            End If

            If sResID.Length > 0 Then 'id was passed in or already loaded
                ' An id that fails validation sets -7 on the local exception and the return value.
                If COMUtility.IsValidId(sResID, True) = False Then
                    iRtn = -7
                    CPLocalEx.SetError(iRtn, "The resource id is missing or not correct", True, "")
                End If
            Else 'fields are given, it means the Id is unknown, will try to get it from the given sourcefield/value
                ' With no id known, every name field is read trimmed. Absent elements stay empty
                ' strings, so the lookup gets empty values rather than Nothing.
                If Not oXMLDoc.SelectSingleNode("//resource/userdefinedresourceid") Is Nothing Then
                    sUserDefResId = Trim(oXMLDoc.SelectSingleNode("//resource/userdefinedresourceid").InnerXml)
                End If

                If Not oXMLDoc.SelectSingleNode("//resource/firstname") Is Nothing Then
                    sFirstName = Trim(oXMLDoc.SelectSingleNode("//resource/firstname").InnerXml)
                End If

                If Not oXMLDoc.SelectSingleNode("//resource/middlename") Is Nothing Then
                    sMiddleName = Trim(oXMLDoc.SelectSingleNode("//resource/middlename").InnerXml)
                End If

                If Not oXMLDoc.SelectSingleNode("//resource/lastname") Is Nothing Then
                    sLastName = Trim(oXMLDoc.SelectSingleNode("//resource/lastname").InnerXml)
                End If

                If Not oXMLDoc.SelectSingleNode("//additionalinfo/pkfields/entity") Is Nothing Then
                    seEntity = oXMLDoc.SelectSingleNode("//additionalinfo/pkfields/entity").InnerText
                End If

                ' The entity name is recased to match the UDF field name, e.g. "EMPLOYEEID"
                ' becomes "Employeeid", which is then matched against the name attribute of a
                ' cptext item.
                If Len(seEntity) > 0 Then
                    seEntity = seEntity.ToLower
                    seEntity = seEntity.Substring(0, 1).ToUpper & seEntity.Substring(1)

                    Dim oXMLnode As XmlNode = oXMLDoc.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" & seEntity & "']")

                    If Not oXMLnode Is Nothing Then
                        scUDFValue = oXMLnode.Attributes("value").Value
                    End If

                End If

                ' An empty result is handled just below only when mCPEx also has an error.
                sResID = getResourceId(sUserDefResId, sFirstName, sMiddleName, sLastName, seEntity, scUDFValue)

                ' Exit Try jumps straight to Finally, so the method returns the lookup's error
                ' number and skips the load and update.
                If mCPEx.HasError And Len(sResID) = 0 Then
                    iRtn = mCPEx.Number
                    CPLocalEx.CopyError(mCPEx, True)
                    Exit Try
                End If

            End If

            ' oRes shares this instance's connection. The update runs on oRes, not on Me.
            oRes.CPConnection = mCPCon

            ' Only a negative ApiException number becomes the return code. Any other keeps the
            ' earlier value, e.g. -9 or -7, so the else branch below still reports a failure.
            Try
                iRtn = oRes.GetById(sResID)
            Catch gex As ApiException
                If gex.Number < 0 Then
                    iRtn = gex.Number
                End If
            End Try

            If iRtn = 0 Then
                ' A resource element with no children leaves iRtn at 0 with nothing updated and no
                ' success log.
                If oXMLDoc.SelectSingleNode("//resource").HasChildNodes Then
                    oRes._Action = CPObjectAction.Edit
                    iRtn = oRes.SetPropertiesByXML(oXMLDoc.SelectSingleNode("//resource").OuterXml, True)

                    ' Update runs only when every property was applied. A property failure reaches
                    ' the check below too, so two errors are recorded.
                    If iRtn = 0 Then
                        iRtn = oRes.Update
                    Else
                        CPLocalEx.SetError(iRtn, "Error in UpdateByXML.", True, "")
                    End If

                    If iRtn <> 0 Then
                        CPLocalEx.SetError(iRtn, "Error in ApiResource.UpdateByXML for resource: " & oRes.Name, True, "")
                    Else
                        ' Write success status to log
                        CPLocalEx.SetLogs(CPLogLevelType.InternalInfo1, "Successful updating resource: " & oRes.Name, "Update Resource")
                    End If

                End If
            Else
                CPLocalEx.SetError(iRtn, "GetByXML: Error retrieving resource data.", True, "")
            End If


        Catch ex As System.Exception
            ' An unexpected exception keeps the last status in iRtn and records the exception on
            ' the local clone.
            CPLocalEx.CopyError(ex, True)
        Finally
            ' Runs on every exit, including Exit Try, so logs are written even when the method
            ' fails.
            mCPEx.CopyError(CPLocalEx, False)
            mCPEx.WriteLogs(False)
            CPLocalEx.Dispose()

            oXMLDoc = Nothing
            oRes = Nothing
        End Try

        Return iRtn

    End Function

    ''' <summary>
    ''' The action flag is set to GetStructure before the template string is returned.
    ''' </summary>
    Public Function GetXMLStructure() As String
        _Action = CPObjectAction.GetStructure
        Return _ResourceXMLTemplate
    End Function

    ''' <summary>
    ''' sId is passed ByRef into Add so the caller receives the new resource's id. The status is 0
    ''' only when properties are set and Add returns 0.
    ''' </summary>
    Public Function CreateByXML(ByVal sXML As String,
                                Optional ByRef sId As String = "") As Integer

        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim CPLocalEx As ApiException = mCPEx.Clone
        Dim item As New ApiResource
        Dim sNodeName As String = String.Empty
        Dim ret As Integer = -9


        Try
            ' Pick up current procedure name for exception handling
            CPLocalEx.SetSource(New System.Diagnostics.StackFrame)
            _Action = CPObjectAction.Add

            CPLocalEx.SetLogs(CPLogLevelType.Debug, "sXML", "")
            CPLocalEx.SetLogs(CPLogLevelType.InternalInfo1, "Begin ApiResource.CreateByXML", "CreateByXML")

            oXMLDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            ' The new item uses this instance's connection. Add is called on item, not on Me.
            item.CPConnection = mCPCon

            ' When the resource element has no children, ret stays -9 and no error message is
            ' recorded.
            If oXMLDoc.SelectSingleNode("//resource").HasChildNodes Then
                ret = item.SetPropertiesByXML(oXMLDoc.SelectSingleNode("//resource").OuterXml, True)
                If ret = 0 Then
                    ret = item.Add(sId)
                Else
                    ' The status is also non-zero here, so the check below records a second error
                    ' naming the resource.
                    CPLocalEx.SetError(ret, "Error in CreateByXML.", True, "")
                End If

                If ret <> 0 Then
                    CPLocalEx.SetError(ret, "Error in ApiResource.CreateByXML for resource: " & item.Name, True, "")
                Else
                    ' Write success status to log
                    CPLocalEx.SetLogs(CPLogLevelType.InternalInfo1, "Successful creating resource: " & item.Name, "Create Resource")
                End If

            End If

        Catch ex As System.Exception
            CPLocalEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(CPLocalEx, False)
            mCPEx.WriteLogs(False)
            CPLocalEx.Dispose()

            oXMLDoc = Nothing
            item = Nothing
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Calls ApiLookup for the Resource entity and returns an empty string whenever the lookup or
    ''' this method records an error.
    ''' </summary>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim CPLocalEx As ApiException = mCPEx.Clone
        Dim o As New ApiLookup
        Dim ds As New DataSet
        Dim id As String = String.Empty
        Try

            CPLocalEx.SetSource(New System.Diagnostics.StackFrame)
            CPLocalEx.SetLogs(CPLogLevelType.Debug, sUDFField, "sUDFField: ")
            CPLocalEx.SetLogs(CPLogLevelType.Debug, sUDFValue, "sUDFValue: ")

            ' Or evaluates both lengths. An empty field name or value sets error -7 on the local
            ' clone.
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                CPLocalEx.SetError(-7, "", True, "")
            End If

            o.CPConnection = mCPCon

            id = o.GetIdByUDFText(CPEntity.Resource, sUDFField, sUDFValue)

            ' The lookup reports failures through its own CPException rather than its return
            ' value, so the id is cleared and the error copied here.
            If o.CPException.HasError Then
                CPLocalEx.CopyError(o.CPException, False)
                id = ""
            End If

        Catch ex As Exception
            ' Any exception also yields an empty id, so callers can test the result for an empty
            ' string.
            id = ""
            CPLocalEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(CPLocalEx, False)
            mCPEx.WriteLogs(False)
            CPLocalEx.Dispose()
            o = Nothing
        End Try

        Return id

    End Function

    ''' <summary>
    ''' Runs after deserialization. A serialized object may lack Address or Payroll, so new ones are
    ''' created and bound to _oResource, like those of a normal instance.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        If Address Is Nothing Then
            Address = New ApiResourceAddress
            Address.SetCOMResource(_oResource)
        End If

        If Payroll Is Nothing Then
            Payroll = New ApiResourcePayroll
            Payroll.SetCOMResource(_oResource)
        End If
    End Sub

    ''' <summary>
    ''' The numbers 820 through 841 are the message codes themselves, so changing a value changes
    ''' the code that goes with that condition.
    ''' </summary>
    Public Enum ResourceCheckMessages
        EngagementManager = 820
        ProjectManager = 821
        HelpDeskManager = 822
        EngagementTimeApprover = 823
        EngagementAltTimeApprover = 824
        EngagementExpenseApprover = 825
        EngagementAltExpenseApprover = 826
        ProjectTimeApprover = 827
        ProjectAltTimeApprover = 828
        ResourceTimeApprover = 829
        ResourceExpenseApprover = 830
        ThresholdExpenseApprover = 831
        NonProjectTimeApprover = 832
        NonProjectAltTimeApprover = 833
        InvSecondLevelApprover = 834
        BOSecondLevelApprover = 835
        SalesRep = 836
        HasIPIMetricAssigned = 837
        HasExistingUnAssignment = 838
        IsInactiveOrDeleted = 839
        CannotUnassign = 840
        ReportsTo = 841
    End Enum

#End Region

End Class

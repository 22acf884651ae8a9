' Updates an existing project from an XML payload and fills null fields after deserialization.
' UpdateByXML lowercases every element name so the lowercase XPath queries can match, then
' resolves the project id from the argument, a projectid element, the instance's own ProjectId, or
' a lookup by name and a user-defined field. It loads that project into a separate ApiProject,
' applies the project element with SetPropertiesByXML2, calls Update and returns the integer
' result code. Errors collect in a clone of mCPEx, which the Finally block copies back before the
' logs are written. The deserialization hook replaces Nothing strings and signatures with empty
' values.
Imports Albezo.Controls.Validation
Imports Albezo.Controls.Validation.Criterias
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports System.Xml
Imports System.Runtime.Serialization
Imports System.Dynamic
Imports System.Linq
Imports System.Xml.Linq

Imports Albezo.Base.BusinessBase.DirectoryServices
Imports Albezo.Base.BusinessBase.Security
Imports System.ComponentModel

Partial Public Class ApiProject
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IProjectBase
    Implements Albezo.Base.BusinessBase.IProjectWorkCodeLocation
    Function UpdateByXML(ByVal xml As String, Optional ByVal xmlProjectId As String = "") As Integer

        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim objApiEx As ApiException = mCPEx.Clone
        Dim projectObject As New ApiProject
        Dim projId As String = String.Empty
        ' errNum is the function's return value, set in Finally, so a failure before any later
        ' assignment, such as a parse exception, returns -9.
        Dim errNum As Integer = -9
        Dim userDefinedId As String = String.Empty
        Dim udfEntity As String = String.Empty
        Dim udfValue As String = String.Empty

        Try
            objApiEx.SetSource(New StackFrame())
            _Action = CPObjectAction.Update
            xml = COMUtility.CleanXMLString(xml)

            Dim n = XDocument.Parse(xml)

            ' Only element names are lowercased; attribute names such as name and value keep the
            ' caller's casing, so they must already be lowercase to match the queries below.
            n.DescendantNodes.OfType(Of XElement).ToList().ForEach(Sub(x) x.Name = x.Name.ToString.ToLower)

            ' The lowercased XDocument is serialized again and loaded into the XmlDocument, which
            ' the XPath lookups use.
            xml = n.ToString
            objApiEx.SetLogs(CPLogLevelType.Debug, xml, "xml: ")
            objApiEx.SetLogs(CPLogLevelType.Debug, projId, "projectId: ")
            objApiEx.SetLogs(CPLogLevelType.Entry, "Begin ApiProject.UpdateByXML", "UpdateByXML")
            objXMLDoc.LoadXml(xml)


            ' An explicit xmlProjectId takes precedence over a projectid element, and the
            ' instance's ProjectId is used only when both are empty.
            If String.IsNullOrEmpty(xmlProjectId) Then
                If Not objXMLDoc.SelectSingleNode("//projectid") Is Nothing Then
                    projId = objXMLDoc.SelectSingleNode("//projectid").InnerXml
                End If
            Else
                projId = xmlProjectId
            End If

            If String.IsNullOrEmpty(projId) AndAlso Me.ProjectId IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.ProjectId) Then
                projId = Me.ProjectId
            End If

            If Not String.IsNullOrEmpty(projId) Then
                If Not COMUtility.IsValidId(projId, True) Then
                    ' -7 marks an id that fails COMUtility.IsValidId.
                    errNum = -7
                    objApiEx.SetError(errNum, "The project id is missing or not correct", True, "")
                End If
            Else

                If Not objXMLDoc.SelectSingleNode("//project/name") Is Nothing Then
                    userDefinedId = Trim(objXMLDoc.SelectSingleNode("//project/name").InnerText())
                End If

                If Not objXMLDoc.SelectSingleNode("//additionalinfo/pkfields/entity") Is Nothing Then
                    udfEntity = objXMLDoc.SelectSingleNode("//additionalinfo/pkfields/entity").InnerText()

                End If

                If Not String.IsNullOrEmpty(udfEntity) Then
                    udfEntity = udfEntity.ToLower
                    ' The entity is recased to match the cptext name attribute exactly; for
                    ' example "PROJECTCODE" becomes "Projectcode". A one-character entity works
                    ' because Substring(1) then returns an empty string.
                    udfEntity = udfEntity.Substring(0, 1).ToUpper & udfEntity.Substring(1)
                    Dim projectXMLNode As XmlNode = objXMLDoc.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" & udfEntity & "']")
                    If Not projectXMLNode Is Nothing Then
                        udfValue = projectXMLNode.Attributes("value").Value
                    End If

                End If

                ' With no id available, the project is looked up by its trimmed name and the
                ' optional UDF entity and value. If that lookup reports an error and returns no
                ' id, the function exits, and Finally still returns mCPEx's error number.
                projId = GetProjectId(userDefinedId, udfEntity, udfValue)
                If mCPEx.HasError() AndAlso Len(projId) = 0 Then
                    errNum = mCPEx.Number
                    objApiEx.CopyError(mCPEx, True)
                    Exit Function
                End If

            End If

            'Check whether the project exists.
            If Not Exists(projId) Then
                ' GetById still runs below, and its result replaces this value in errNum.
                errNum = -10
                objApiEx.SetError(errNum, "Project: " & projId & " does not exist", True, "")
            End If

            projectObject.CPConnection = Me.mCPCon
            ' A result of zero means the project loaded; any other value is treated as an error
            ' code.
            errNum = projectObject.GetById(projId)

            If errNum = 0 Then

                ' Only the project element's OuterXml is applied. If that element has no children,
                ' nothing is updated and errNum stays 0 from GetById.
                If objXMLDoc.SelectSingleNode("//project").HasChildNodes() Then

                    projectObject._Action = CPObjectAction.Update
                    errNum = projectObject.SetPropertiesByXML2(objXMLDoc.SelectSingleNode("//project").OuterXml, True)
                    If errNum = 0 Then
                        errNum = projectObject.Update()
                    Else
                        objApiEx.SetError(errNum, "Error in UpdateByXML.", True, "")
                    End If

                    ' This check also runs after a failed property load, so that case records a
                    ' second, more specific error naming the project.
                    If errNum <> 0 Then
                        objApiEx.SetError(errNum, "Error in ApiProject.UpdateByXML for project: " & projectObject.Name, True, "")
                    Else
                        objApiEx.SetLogs(CPLogLevelType.Entry, "Successful updating project: " & projectObject.Name, "Update Project")
                    End If
                End If
            Else
                objApiEx.SetError(errNum, "GetById: Error retrieving project data.", True, "")
            End If

        Catch ex As Exception
            objApiEx.CopyError(ex, True)

        Finally
            ' Every path sets the return value here, including the early Exit Function and caught
            ' exceptions. The clone's errors are copied into mCPEx before WriteLogs runs, and only
            ' then is the clone disposed.
            UpdateByXML = errNum
            mCPEx.CopyError(objApiEx, False)
            mCPEx.WriteLogs(False)
            objApiEx.Dispose()
            objXMLDoc = Nothing
            projectObject = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs after the object is deserialized. Fields left Nothing are replaced with empty strings
    ''' or new Signature objects, so later code can read them without null checks.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(context As StreamingContext)

        If CreatedBy Is Nothing Then
            CreatedBy = New Signature
        End If

        If UpdatedBy Is Nothing Then
            UpdatedBy = New Signature
        End If

        If AlternateName Is Nothing Then
            AlternateName = String.Empty
        End If

        If Description Is Nothing Then
            Description = String.Empty
        End If

        If Currency Is Nothing Then
            Currency = String.Empty
        End If

        If Name Is Nothing Then
            Name = String.Empty
        End If

        If ProjectId Is Nothing Then
            ProjectId = String.Empty
        End If

        If ProjectStatus Is Nothing Then
            ProjectStatus = String.Empty
        End If

        If ProjectType Is Nothing Then
            ProjectType = String.Empty
        End If

        If ProposedPhase Is Nothing Then
            ProposedPhase = String.Empty
        End If

        If sxmlUDF Is Nothing Then
            sxmlUDF = String.Empty
        End If

        If UserDefinedProjectId Is Nothing Then
            UserDefinedProjectId = String.Empty
        End If

        If ProjectBillingOfficeId Is Nothing Then
            ProjectBillingOfficeId = String.Empty
        End If

    End Sub

End Class

' Saves the diagram layout of a workflow state definition, prepares lookup queries for filter
' fields, and deactivates groups of state definitions. UpdateLayoutShapes walks the shape elements
' of a layout XML document. For each one it moves the matching WorkflowShapeLayout row, or inserts
' a row when none matched, using the caller's DBAccess and
' structStateDefinition.StateDefinitionId. GetFullList, SetFilterFieldList and ResetDropDownList
' share strFieldValueQuery and structDropDownList, which hold the query and settings for a filter
' value drop-down. compareOBS orders pipe-delimited strings by their fifth field.
Imports Albezo.BusinessServices
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Xml
Imports System.Web
Imports Albezo.CommonServices.Serialization
Imports Albezo.Common.BusinessRules
Imports Albezo.Core

Namespace Workflow.State
    Partial Public Class StateDefinition
        Inherits Albezo.Core.BusinessBase

        ''' <summary>
        ''' Holds the column values of one state definition; UpdateLayoutShapes reads
        ''' StateDefinitionId from structStateDefinition to key every layout row it writes.
        ''' </summary>
        Public Structure StateDefinition_struct
            Public GroupId As String
            Public StateDefinitionId As String
            Public Entity As String
            Public Name As String
            Public Description As String
            Public Field As String
            Public Revision As String
            Public ResourceId As String
            Public Active As Boolean
            Public Editable As Boolean
        End Structure

        ''' <summary>
        ''' Works as an upsert per shape, with an UPDATE first and an INSERT only when the UPDATE
        ''' touched no rows. It uses the caller's connection and does not release it, so the caller
        ''' owns oDbAccess and any transaction on it.
        ''' </summary>
        Private Sub UpdateLayoutShapes(ByVal oXMLDoc As XmlDocument, ByRef oDbAccess As CommonServices.DataAccess.DBAccess)

            Dim strSQLCommand As String = String.Empty
            Dim alParameters As ArrayList = Nothing

            Try
                Dim xmlNode As XmlNode
                ' If the document has no "shapes" element, Item returns Nothing and this line
                ' throws. If the element has no children, FirstChild is Nothing and the loop never
                ' runs.
                xmlNode = oXMLDoc.DocumentElement.Item("shapes").FirstChild

                While Not xmlNode Is Nothing

                    'update current location if shape exists
                    strSQLCommand = "UPDATE WorkflowShapeLayout SET posX=?, posY=? WHERE ShapeId=? and DefinitionId=?"

                    alParameters = New ArrayList()

                    ' Parameters are added in the same order as the ? placeholders in the command
                    ' text, so reordering either one mismatches the values.
                    alParameters.Add(New CPDBParameter("@posX", DbType.Int32, xmlNode.Attributes("posX").Value))
                    alParameters.Add(New CPDBParameter("@posY", DbType.Int32, xmlNode.Attributes("posY").Value))
                    alParameters.Add(New CPDBParameter("@ShapeId", DbType.Guid, Utility.GetGUID(xmlNode.Attributes("id").Value)))
                    alParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(Me.structStateDefinition.StateDefinitionId)))
                    Dim iRowCount As Integer = oDbAccess.ExecuteNonQuery(strSQLCommand, alParameters, CommandType.Text, 0)

                    ' A count of zero means no row has this ShapeId under this definition, so the
                    ' shape is new.
                    If iRowCount = 0 Then 'not exists

                        'save new shapes
                        strSQLCommand = "INSERT INTO WorkflowShapeLayout (ShapeId, DefinitionId, PosX, PosY, ShapeCode, Deleted) VALUES (?,?,?,?,?,0)"

                        alParameters = New ArrayList()

                        alParameters.Add(New CPDBParameter("@ShapeId", DbType.Guid, Utility.GetGUID(xmlNode.Attributes("id").Value)))
                        alParameters.Add(New CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, Utility.GetGUID(structStateDefinition.StateDefinitionId)))
                        alParameters.Add(New CPDBParameter("@posX", DbType.Int32, xmlNode.Attributes("posX").Value))
                        alParameters.Add(New CPDBParameter("@posY", DbType.Int32, xmlNode.Attributes("posY").Value))
                        ' The shape's "type" attribute is stored as ShapeCode. Only inserted rows
                        ' get it, so an existing shape keeps its original code.
                        alParameters.Add(New CPDBParameter("@type", DbType.String, xmlNode.Attributes("type").Value))

                        oDbAccess.ExecuteNonQuery(strSQLCommand, alParameters, CommandType.Text, 0)

                    End If
                    xmlNode = xmlNode.NextSibling
                End While

            Catch exp As Exception
                ' The new exception carries the caught message and the caught exception's
                ' InnerException, not the caught exception itself.
                Throw New Exception(exp.Message, exp.InnerException)
            End Try
        End Sub

        ''' <summary>
        ''' Chooses where filter field values come from. A LookupStatement in CPMetadataExtension
        ''' for this entity and field wins. Otherwise CodeDetail rows are used, filtered by a
        ''' CodeType made from the entity followed by the field.
        ''' </summary>
        Private Sub GetFullList(ByVal sEntity As String, ByVal sFilterFieldId As String)

            Dim strSQLCommand As String = String.Empty
            Dim dbAccess As New DBAccess()
            Dim alParameters As New ArrayList()
            Try

                ' Check if field has lookup statement in CPMetadataExtension
                strSQLCommand = "SELECT LookupStatement FROM CPMetadataExtension  WITH (NOLOCK) WHERE Entity=? and Field=?"
                alParameters.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                alParameters.Add(New CPDBParameter("@Field", DbType.String, sFilterFieldId))
                Dim objLookUpStatement As Object = dbAccess.ExecuteScalar(strSQLCommand, alParameters, CommandType.Text, 0)
                ' ExecuteScalar gives Nothing when no metadata row matches, which selects the
                ' CodeDetail branch.
                If (objLookUpStatement IsNot Nothing) Then
                    structDropDownList.FirstElement = "x-Please select a filter field value"
                    strFieldValueQuery = objLookUpStatement.ToString()
                    structDropDownList.Query = objLookUpStatement.ToString()
                    structDropDownList.DataTextField = "DisplayField"
                    ' A lookup statement is expected to return columns named DisplayField and
                    ' ValueField, which bind to the drop-down's text and value.
                    structDropDownList.DataValueField = "ValueField"
                Else
                    ' With entity "Ticket" and field "Status", the CodeType compared is
                    ' 'TicketStatus'. Single quotes in that combined name are doubled so the value
                    ' stays inside the string literal. This branch leaves structDropDownList
                    ' unchanged.
                    strFieldValueQuery = "select CodeDetail, Description as Name from CodeDetail  WITH (NOLOCK) where Deleted=0 and CodeType='" & Replace(sEntity & sFilterFieldId, "'", "''") & "'"

                End If


            Catch exp As Exception
                Throw New Exception(exp.Message, exp.InnerException)
            Finally
                If dbAccess IsNot Nothing Then
                    dbAccess.ReleaseObjects()
                End If
            End Try
        End Sub

        Private Sub SetFilterFieldList(ByVal sEntity As String, ByVal sFilterFieldId As String, ByVal sFilterFieldList As String)
            Dim alParameters As ArrayList = Nothing

            Try

                ' GetFilterPath runs first with alParameters, and GetFieldSql then builds
                ' strFieldValueQuery from alParameters, so the two calls must stay in this order.
                Me.GetFilterPath(sEntity, sFilterFieldId, sFilterFieldList, alParameters)
                strFieldValueQuery = Me.GetFieldSql(alParameters)

            Catch exp As Exception
                Throw New Exception(exp.Message, exp.InnerException)
            End Try

        End Sub

        ''' <summary>
        ''' Returns every drop-down setting to empty, with AnsiString as the parameter type and zero
        ''' as the count, so no query or binding is left over from a previous field.
        ''' </summary>
        Private Sub ResetDropDownList()
            With structDropDownList
                .Query = String.Empty
                .Parameter = String.Empty
                .ParameterValue = String.Empty
                .ParameterDataType = DbType.AnsiString
                .FirstElement = String.Empty
                .DataTextField = String.Empty
                .DataValueField = String.Empty
                .IsParameterList = False
                .Count = 0
            End With
        End Sub

        ''' <summary>
        ''' Marks every non-deleted definition in the group for this entity and field as inactive
        ''' and stamps updatedon with the database server's time. It opens its own DBAccess and
        ''' releases it in Finally.
        ''' </summary>
        Private Sub UpdateWorkflowstateToInactiveByGroup(ByVal GroupId As String, ByVal Entity As String, ByVal Field As String)
            Dim strSQLCommand As String = String.Empty
            Dim dbAccess As New DBAccess()
            Dim alParameters As New ArrayList
            Try
                strSQLCommand = "update workflowstatedefinition  set active=0 ,updatedon=getdate() where GroupId =?  and entity=? and field=? and deleted=0 "
                alParameters.Add(New CPDBParameter("@GroupId", DbType.Guid, Utility.GetGUID(GroupId)))
                alParameters.Add(New CPDBParameter("@entity", DbType.String, Entity))
                alParameters.Add(New CPDBParameter("@field", DbType.String, Field))
                dbAccess.ExecuteNonQuery(strSQLCommand, alParameters, CommandType.Text, 0)
            Catch exp As Exception
                Throw New Exception(exp.Message, exp.InnerException)
            Finally
                If dbAccess IsNot Nothing Then
                    dbAccess.ReleaseObjects()
                End If

            End Try
        End Sub
    End Class


    Namespace Shape
        Friend Class StateShape
            Public Sub New()

            End Sub
        End Class
        Friend Class TransitionShape
            Public Sub New()

            End Sub
        End Class
    End Namespace


    Friend Class compareOBS
        Implements IComparer

        ''' <summary>
        ''' Both arguments are split late-bound on "|", so each needs at least five fields or
        ''' indexing throws. The fifth parts are compared as strings, not numbers, so "10" sorts
        ''' before "2".
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim x1 As Object = x.split("|")
            Dim y1 As Object = y.split("|")

            If x1(4) < y1(4) Then
                Compare = -1
            ElseIf x1(4) > y1(4) Then
                Compare = 1
            Else
                Compare = 0
            End If

        End Function 'Compare 

    End Class

End Namespace

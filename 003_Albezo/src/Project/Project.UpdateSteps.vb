' Writes a project's changes to the database through a set of private save steps of the Project
' class, each running its statements with ExecuteWithTran on the DBAccess the caller passes in.
' All steps but SaveProductAssociate catch their own exceptions, set the shared miReplyStatus to
' -1 and return a message prefixed with the step name, or an empty string on success, so the
' caller collects the messages and decides what to do next. SaveProductAssociate instead rethrows
' with its own prefix and otherwise returns 1. Values come from the class's fields, such as
' msProjectId, msCreatedBy, miCommandTimeout and the column entries in oHashProject, so those must
' be filled before a step runs. The two steps that read current rows first do so on a second
' DBAccess built from msConnectionString and release it in their Finally blocks.
Imports System.Collections
Imports System.Data
Imports System.Text

Imports System
Imports System.Xml
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CommonServices.DataAccess
Imports System.Linq
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices
Imports Albezo.Core

Namespace Project
	Partial Public Class Project

#Region " Members " 'add your declarations here this region will always be shown first when collapsed

#End Region

        Private Function UpdateProjectBillingOfficeId(ByVal bNew As Boolean, ByRef oDbAccess As DBAccess) As String
            ' Starts False and is set only when an existing row holds an office id different from
            ' msProjectBillingOfficeId; it alone triggers the Action 0 call.
            Dim bSetMain As Boolean
            Dim sSQLSelect As String = String.Empty
            Dim oRead As IDataReader = Nothing
            Dim oDBAccessTemp As DBAccess = Nothing
            Dim oCommandPrameters As New ArrayList
            Dim sError As String = String.Empty

            Try
                'If the user updated the project without it being set, fiscal office values will not be passed in and msProjectBillingOfficeId will be empty. 
                'The insert (aka create new project) it will end up as empty and there will be no fiscal office value. If it's empty and updating and there is a fiscal office
                'in the GLCore, delete that row to correct the data.
                If msProjectBillingOfficeId.Equals(System.Guid.Empty) And bNew = False Then

                    ' Example: an existing project saved with an empty office id sends just
                    ' @ProjectId and @Action 2. A new project with an empty id goes to the Else
                    ' branch instead, and because the insert there needs a non-empty id, nothing
                    ' is written at all.
                    oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                    oCommandPrameters.Add(New CPDBParameter("@Action", DbType.Byte, 2))
                    oDbAccess.ExecuteWithTran("UpdateProjectFiscalOffice", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)

                    ' The same list is reused for every call in this method, so it is cleared
                    ' after each one to keep the next call's parameters from mixing with these.
                    oCommandPrameters.Clear()
                Else

                    If bNew = False Then

                        'GET CURRENT BILLING OFFICE ID

                        If (msConnectionString.Length > 1) Then
                            ' A connection string longer than one character selects the explicit
                            ' string and provider; anything shorter falls back to the default
                            ' DBAccess constructor.
                            oDBAccessTemp = New DBAccess(msConnectionString, msProvider)
                        Else
                            oDBAccessTemp = New DBAccess()
                        End If
                        ' The current value is read on this second connection rather than on
                        ' oDbAccess, and NOLOCK lets the read go ahead without waiting on locks
                        ' held by other writers.
                        sSQLSelect = "SELECT FPBillingOfficeId FROM ProjectFiscalOffice  WITH (NOLOCK) WHERE ProjectId = ? "
                        oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))

                        ' With CommandBehavior.CloseConnection, closing the reader also closes the
                        ' temporary connection it opened.
                        oRead = oDBAccessTemp.ExecuteReader(sSQLSelect, oCommandPrameters, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                        oCommandPrameters.Clear()

                        ' Only the first row is looked at, and GetGuid expects FPBillingOfficeId
                        ' to hold a Guid.
                        If oRead.Read() Then

                            If oRead.GetGuid(0).Equals(msProjectBillingOfficeId) = False Then
                                bSetMain = True
                            End If

                        Else
                            ' No row means the project has no fiscal office yet, so it is treated
                            ' as new. Example: an existing project with no row and an office id X
                            ' gets the Action 1 insert below, and no update since bSetMain is
                            ' still False.
                            bNew = True
                        End If

                        ' The reader and the temporary connection are released here, before any
                        ' write goes through oDbAccess.
                        If Not (oRead Is Nothing) Then

                            oRead.Close()
                            oRead.Dispose()
                            oRead = Nothing
                        End If

                        oDBAccessTemp.ReleaseObjects()

                    End If

                    'INSERT NEW BILLING OFFICE ID

                    If bNew And msProjectBillingOfficeId.Equals(System.Guid.Empty) = False Then
                        ' Reached for new projects and for existing ones that had no row; the
                        ' empty-id check in the condition above keeps an empty office id from
                        ' being inserted.
                        oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                        oCommandPrameters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, msProjectBillingOfficeId))
                        oCommandPrameters.Add(New CPDBParameter("@Action", DbType.Byte, 1))
                        oDbAccess.ExecuteWithTran("UpdateProjectFiscalOffice", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)
                        oCommandPrameters.Clear()
                    End If

                    'UPDATE BILLING OFFICE ID

                    If bSetMain Then
                        ' Runs only when the stored office id differed from
                        ' msProjectBillingOfficeId, so saving an unchanged office makes no write.
                        oCommandPrameters.Add(New CPDBParameter("@FPBillingOfficeId", DbType.Guid, msProjectBillingOfficeId))
                        oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                        oCommandPrameters.Add(New CPDBParameter("@Action", DbType.Byte, 0))
                        oDbAccess.ExecuteWithTran("UpdateProjectFiscalOffice", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)
                        oCommandPrameters.Clear()
                    End If
                End If

            Catch ex As Exception
                ' The exception is not rethrown; the message goes back to the caller, and
                ' miReplyStatus marks the save as failed.
                sError = "UpdateProjectBillingOfficeId --> " & ex.Message.ToString()
                miReplyStatus = -1
            Finally

                ' Repeats the cleanup so the reader and temporary connection are released even
                ' when an exception skipped the release in the Try block.
                If Not (oRead Is Nothing) Then

                    oRead.Close()
                    oRead.Dispose()
                    oRead = Nothing
                End If

                If Not (oDBAccessTemp Is Nothing) Then
                    oDBAccessTemp.ReleaseObjects()
                    oDBAccessTemp = Nothing
                End If

                oCommandPrameters = Nothing
            End Try

            UpdateProjectBillingOfficeId = sError
        End Function

        ''' <summary>
        ''' Saves the project taxation information in a xml string. This function builds the parameters and calls the
        ''' stored procedure SaveTaxation, which saves the changes.
        ''' </summary>
        ''' <param name="bNew">Indicates if the project is new.</param>
        ''' <param name="oDbAccess">Data Access object that will access the database.</param>
        ''' <returns>Returns a error string if ther is any error.</returns>
        Private Function UpdateTaxation(ByVal bNew As Boolean, ByRef oDbAccess As DBAccess) As String
            Dim sError As String = String.Empty
            Dim oCommandPrameters As New ArrayList
            Try

                oCommandPrameters.Add(New CPDBParameter("@Engagementid", DbType.Guid, msEngagementId))
                oCommandPrameters.Add(New CPDBParameter("@Projectid", DbType.Guid, msProjectId))
                oCommandPrameters.Add(New CPDBParameter("@new", DbType.Boolean, bNew))
                ' The change flags, the all-location and all-code values and the default location
                ' and code ids all come from moTaxation, whose state must be set before this step
                ' runs.
                oCommandPrameters.Add(New CPDBParameter("@Changeloc", DbType.Boolean, moTaxation.LocationChanged))
                oCommandPrameters.Add(New CPDBParameter("@ChangeWork", DbType.Boolean, moTaxation.CodeChanged))
                oCommandPrameters.Add(New CPDBParameter("@AllLocs", DbType.Int16, moTaxation.AllLocation))
                oCommandPrameters.Add(New CPDBParameter("@AllWorks", DbType.Int16, moTaxation.AllCode))
                oCommandPrameters.Add(New CPDBParameter("@WorkLocGrId", DbType.Guid, moTaxation.DefaultLocationGroup))
                oCommandPrameters.Add(New CPDBParameter("@WorkLocId", DbType.Guid, moTaxation.DefaultLocation))
                oCommandPrameters.Add(New CPDBParameter("@WorkCodeCatId", DbType.Guid, moTaxation.DefaultCodeCategory))
                oCommandPrameters.Add(New CPDBParameter("@WorkCodeId", DbType.Guid, moTaxation.DefaultCode))
                oCommandPrameters.Add(New CPDBParameter("@AllExpLocOver", DbType.Boolean, moTaxation.AllExpLocOver))
                oCommandPrameters.Add(New CPDBParameter("@AllNonProjLoc", DbType.Boolean, moTaxation.AllNonProjLoc))
                ' An empty taxation XML string is sent as DBNull rather than as an empty string.
                If moTaxation.XMLTaxation.Length > 0 Then
                    oCommandPrameters.Add(New CPDBParameter("@XMLString", DbType.String, moTaxation.XMLTaxation))
                Else
                    oCommandPrameters.Add(New CPDBParameter("@XMLString", DbType.String, System.DBNull.Value))
                End If

                oDbAccess.ExecuteWithTran("SaveTaxation", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)

            Catch ex As Exception
                sError = "UpdateTaxation --> " & ex.Message.ToString()
                miReplyStatus = -1
            Finally
                oCommandPrameters = Nothing
            End Try

            UpdateTaxation = sError
        End Function

        ''' <summary>
        ''' Writes the status only for existing projects; for a new one it does nothing and returns
        ''' an empty string, since InsertProject already writes ProjectStatus in its insert.
        ''' msCreatedBy is passed as the updating user.
        ''' </summary>
        Private Function UpdateProjectStatus(ByVal bNew As Boolean, ByRef oDbAccess As DBAccess) As String
            Dim sError As String = String.Empty
            Dim oCommandPrameters As New ArrayList
            Try

                If bNew = False Then
                    oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                    oCommandPrameters.Add(New CPDBParameter("@ProjectStatus", DbType.String, msProjectStatus))
                    oCommandPrameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, msCreatedBy))
                    oDbAccess.ExecuteWithTran("UpdateProjectStatus", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)
                End If

            Catch ex As Exception
                sError = "UpdateProjectStatus --> " & ex.Message.ToString()
                miReplyStatus = -1
            Finally
                oCommandPrameters = Nothing
            End Try

            UpdateProjectStatus = sError
        End Function

        ''' <summary>
        ''' Sends one entity list of the project, picked by a three-letter code, to the
        ''' UpdateProjectEntities procedure. Example: "EDT" sends the Editors XML, and the name
        ''' "Editors" is used only in the error message.
        ''' </summary>
        Private Function UpdateProjectEntities(ByVal EntityType As String, ByRef oDbAccess As DBAccess) As String

            Dim sError As String = String.Empty
            Dim sTempXML As String = String.Empty
            Dim sEntiyType As String = String.Empty
            Dim oCommandPrameters As New ArrayList
            Try
                ' A code not listed here leaves the XML empty, so DBNull is sent, and the error
                ' prefix reads "UpdateProjectEntities ()".
                Select Case EntityType

                    Case "OBJ"
                        sTempXML = Objectives
                        sEntiyType = "Objectives"
                    Case "EDT"
                        sTempXML = Editors
                        sEntiyType = "Editors"
                    Case "VEW"
                        sTempXML = Viewers
                        sEntiyType = "Viewers"
                    Case "EXP"
                        sTempXML = ExpenseResource
                        sEntiyType = "ExpenseResource"
                    Case "MAN"
                        ' "MAN" sends no XML. The next line overwrites the shared msCreatedBy with
                        ' ManagerId, so @CreatedBy here and every later step that reads
                        ' msCreatedBy, such as UpdateProjectStatus, UpdateUDF and
                        ' UpdateProjectValues, will use the manager id; the order of calls
                        ' therefore matters.
                        sEntiyType = "Manager"
                        msCreatedBy = ManagerId
                End Select

                oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                ' The raw code, not the descriptive name, is what the procedure receives.
                oCommandPrameters.Add(New CPDBParameter("@EntityType", DbType.String, EntityType))
                oCommandPrameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, msCreatedBy))

                ' An empty list string is sent as DBNull.
                If sTempXML.Length > 0 Then
                    oCommandPrameters.Add(New CPDBParameter("@XML", DbType.String, sTempXML))
                Else
                    oCommandPrameters.Add(New CPDBParameter("@XML", DbType.String, System.DBNull.Value))
                End If

                oDbAccess.ExecuteWithTran("UpdateProjectEntities", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)

            Catch ex As Exception
                sError = "UpdateProjectEntities (" & sEntiyType & ")--> " & ex.Message.ToString()
                miReplyStatus = -1
            Finally
                oCommandPrameters = Nothing
            End Try
            UpdateProjectEntities = sError
        End Function


        ''' <summary>
        ''' Saves user-defined field values for the entity named by strEntity through one
        ''' UDF_SaveAll call, with msCreatedBy as the updating user. An empty XML string is sent as
        ''' DBNull; a Nothing string throws at Length, and that is caught and returned as the error.
        ''' </summary>
        Private Function UpdateUDF(ByRef oDbAccess As DBAccess, ByVal strEntity As String, ByVal strUDFXML As String) As String
            Dim strError As String = String.Empty
            Dim oCommandPrameters As New ArrayList

            Try

                oCommandPrameters.Add(New CPDBParameter("@EntityAbb", DbType.String, strEntity))
                oCommandPrameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, msCreatedBy))

                If strUDFXML.Length > 0 Then
                    oCommandPrameters.Add(New CPDBParameter("@STRXML", DbType.String, strUDFXML))
                Else
                    oCommandPrameters.Add(New CPDBParameter("@STRXML", DbType.String, System.DBNull.Value))
                End If

                oDbAccess.ExecuteWithTran("UDF_SaveAll", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)

            Catch ex As Exception
                strError = "UpdateUDF --> " & ex.Message.ToString()
                miReplyStatus = -1
            Finally
                oCommandPrameters = Nothing
            End Try
            UpdateUDF = strError

        End Function

        Private Function AddRequestEntity(ByRef oDbAccess As DBAccess) As String
            Dim strError As String = String.Empty
            Dim oCommandPrameters As New ArrayList

            Try

                oCommandPrameters.Add(New CPDBParameter("@RequestId", DbType.Guid, msRequestId))
                oCommandPrameters.Add(New CPDBParameter("@type", DbType.String, "P"))
                oCommandPrameters.Add(New CPDBParameter("@EntityId", DbType.Guid, msProjectId))
                oCommandPrameters.Add(New CPDBParameter("@action", DbType.String, "C"))

                oDbAccess.ExecuteWithTran("AddRequestEntity", oCommandPrameters, CommandType.StoredProcedure, miCommandTimeout)


            Catch ex As Exception
                strError = "AddRequestEntity --> " & ex.Message.ToString()
                miReplyStatus = -1
            Finally
                oCommandPrameters = Nothing
            End Try

            AddRequestEntity = strError

        End Function

		''' <summary>
		''' Create a new project
		''' </summary>
		''' <returns>If failed, it will contains error message. Otherwise, it will be empty string.</returns>
		Private Function InsertProject(ByRef oDbAccess As DBAccess) As String
			Dim sSQL As String = String.Empty

			Dim sError As String = String.Empty
			Dim oCommandPrameters As New ArrayList
			Dim oCPData As Project.CPStructure
			Dim sColumn As New StringBuilder

			Try

				' The column list and the VALUES placeholders are built side by side. The eight
				' fixed columns match the eight "?" marks and the eight parameters added below, in
				' the same order.
				sColumn.Append("INSERT INTO Project (CustomerId, EngagementId,ProjectId, ProjectStatus, CreatedBy, CreatedOn, Updatedby, UpdatedOn")
				sSQL = " VALUES (?,?,?,?,?,?,?,?"

				oCommandPrameters.Add(New CPDBParameter("@CustomerId", DbType.Guid, msCustomerId))
				oCommandPrameters.Add(New CPDBParameter("@EngagementId", DbType.Guid, msEngagementId))
				oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
				oCommandPrameters.Add(New CPDBParameter("@ProjectStatus", DbType.String, msProjectStatus))
				oCommandPrameters.Add(New CPDBParameter("@CreatedBy", DbType.Guid, msCreatedBy))
				' CreatedOn and UpdatedOn each take their own call to Now.
				oCommandPrameters.Add(New CPDBParameter("@CreatedOn", DbType.DateTime, Now))
				oCommandPrameters.Add(New CPDBParameter("@Updatedby", DbType.Guid, msCreatedBy))
				oCommandPrameters.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))

				' Each oHashProject entry adds its column, its "?" and its parameter in the same
				' pass, so the positional placeholders stay aligned whatever order the hashtable
				' enumerates in.
				If oHashProject.Count > 0 Then

					Dim oEnum As IDictionaryEnumerator = oHashProject.GetEnumerator()

					While oEnum.MoveNext()

						oCPData = CType(oEnum.Current.value, Project.CPStructure)
						sColumn.Append(", " & oCPData.CPColumnName)
						sSQL &= ", ?"

						If oCPData.CPDataType <> DbType.Guid Then
							oCommandPrameters.Add(New CPDBParameter("@" & oCPData.CPColumnName, oCPData.CPDataType, oCPData.CPValue))
						Else
							' Guid-typed values are passed through GetCPValue with their column
							' name before binding; other types are bound as stored.
							oCommandPrameters.Add(New CPDBParameter("@" & oCPData.CPColumnName, oCPData.CPDataType, GetCPValue(oCPData.CPColumnName, oCPData.CPValue)))
						End If
					End While

                End If

				sColumn.Append(" )")
				' Example: one extra entry Name gives "INSERT INTO Project (CustomerId, ...,
				' UpdatedOn, Name ) VALUES (?,?,?,?,?,?,?,?, ?)".
				sSQL = sColumn.ToString() & sSQL & ")"

				oDbAccess.ExecuteWithTran(sSQL, oCommandPrameters, System.Data.CommandType.Text, miCommandTimeout)

			Catch ex As Exception
				sError = "InsertProject --> " & ex.Message.ToString()
				miReplyStatus = -1
			Finally
				oCommandPrameters = Nothing
				sColumn = Nothing
			End Try

			Return sError
		End Function

		Private Function UpdateProjectValues(ByRef oDbAccess As DBAccess) As String
			Dim sError As String = String.Empty
			Dim sSQL As String = String.Empty
			Dim sTempSql As String = String.Empty
			Dim oCPData As Project.CPStructure
			' Starts at 0 and counts the entries written, so the first entry gets " SET " and each
			' later one gets a leading comma.
			Dim i As Short
			Dim oCommandPrameters As New ArrayList

			Try

				sSQL = "Update Project "
                If oHashProject.Count > 0 Then
                    Dim oEnum As IDictionaryEnumerator = oHashProject.GetEnumerator()
                    While oEnum.MoveNext()
                        oCPData = CType(oEnum.Current.value, Project.CPStructure)
                        If i = 0 Then
                            sTempSql = " SET " & oCPData.CPColumnName & "=? "
                        Else
                            sTempSql = "," & oCPData.CPColumnName & "=? "
                        End If
                        sSQL = sSQL + sTempSql

                        If oCPData.CPDataType <> DbType.Guid Then
                            oCommandPrameters.Add(New CPDBParameter("@" & oCPData.CPColumnName, oCPData.CPDataType, oCPData.CPValue))
                        Else
                            ' Guid values go through GetCPValue, the same way as in InsertProject.
                            oCommandPrameters.Add(New CPDBParameter("@" & oCPData.CPColumnName, oCPData.CPDataType, GetCPValue(oCPData.CPColumnName, oCPData.CPValue)))
                        End If
                        i = i + 1

                    End While
                End If
                ' With an empty oHashProject the fixed columns start the SET clause themselves.
                ' Example with entries A and B: "Update Project  SET A=? ,B=? ,UpdatedOn=?,
                ' UpdatedBy=?, ProjectStatus=?  WHERE ProjectId= ?".
                If i = 0 Then
                    sTempSql = " SET UpdatedOn=?, UpdatedBy=?, ProjectStatus=?  WHERE ProjectId= ?"
                Else
                    sTempSql = ",UpdatedOn=?, UpdatedBy=?, ProjectStatus=?  WHERE ProjectId= ?"
                End If
                sSQL = sSQL + sTempSql

				' These four parameters follow the hash parameters in the same order as their "?"
				' marks, with ProjectId last for the WHERE clause.
				oCommandPrameters.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
				oCommandPrameters.Add(New CPDBParameter("@Updatedby", DbType.Guid, msCreatedBy))
				oCommandPrameters.Add(New CPDBParameter("@ProjectStatus", DbType.String, msProjectStatus))
				oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))

				oDbAccess.ExecuteWithTran(sSQL, oCommandPrameters, CommandType.Text, miCommandTimeout)
			Catch ex As Exception
				sError = "UpdateProjectValues --> " & ex.Message.ToString()
				miReplyStatus = -1
			Finally
				oCommandPrameters = Nothing
			End Try

			Return sError
		End Function

		''' <summary>
		'''    Product Associates  
		''' </summary>
		Private Function SaveProductAssociate(ByVal ProjectId As Guid, ByVal ProductIds As String, ByRef oDbAccess As DBAccess) As Long

			' Makes the PRJ rows in ProductAssociate match the "|"-separated ProductIds list: the
			' first id is marked primary, missing ids are inserted, changed primary flags are
			' updated, and rows not in the list are deleted. Reads use a separate connection,
			' writes use oDbAccess.
			Dim rs As IDataReader = Nothing
			Dim sSql As String = String.Empty
			Dim sProductIds As String = String.Empty
			Dim arrIds As String() ' array
			Dim i As Integer, lPos As Integer
			Dim primary As Boolean
			Dim oDBAccessTemp As DBAccess = Nothing
			Dim oCommandPrameters As New ArrayList

            Try

                '//BD-539: Connection object has not been release after used
                '//Create a new instance of the database means opening a new connection
                If (msConnectionString.Length > 1) Then
                    oDBAccessTemp = New DBAccess(msConnectionString, msProvider)
                Else
                    oDBAccessTemp = New DBAccess()
                End If

				If ProjectId.ToString.Length > 0 Then

					If Len(ProductIds) > 0 Then

						' Primary rows sort first, so if the project has a primary product its id
						' starts the lookup string built below.
						sSql = "SELECT ProductId, PrimaryItem FROM ProductAssociate  WITH (NOLOCK) WHERE EntityId = ? " & _
									"AND EntityCode='PRJ' ORDER BY PrimaryItem Desc"

						oCommandPrameters.Add(New CPDBParameter("@EntityId", DbType.Guid, ProjectId))

						rs = oDBAccessTemp.ExecuteReader(sSql, oCommandPrameters, System.Data.CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

						While rs.Read

							' Builds a lookup string such as "{A}|{B}|", with the ids uppercased
							' and in braces, that later checks search with InStr.
							sProductIds = sProductIds & "{" & rs.GetValue(0).ToString.ToUpper & "}|"

						End While

                        If (Not rs Is Nothing) Then
                            rs.Close()
                            rs.Dispose()
                            rs = Nothing
                            oCommandPrameters.Clear()
                        End If

                        '//BD-539: Connection object has not been release after used
                        'Need to release oDBAccessTemp connection after finsh using it
                        oDBAccessTemp.ReleaseObjects()

						'get rid of any Productassociates in the database that don't belong to this project
						'anymore

						'build an array of ProductIds to be inserted/Updated
						arrIds = Split(ProductIds, "|")

						' Each element must parse as a Guid; if one fails, the exception is caught
						' below and rethrown with the method's prefix.
						For i = 0 To UBound(arrIds)

							If i = 0 Then
								primary = True
							Else
								primary = False
							End If

							' decide whether need to insert a new row or update an existing one 
							lPos = InStr(sProductIds, arrIds(i))

							' lPos is where the element first appears in the lookup string. Zero
							' means the product is not stored yet. A position of 1 means it was
							' the first id read, which is the primary one when the project has a
							' primary product.
							If lPos = 0 Then ' if lPos = 0, then ProductId from the request doesn't exist in database->insert

								' Inserts by column position, with NewId() for the key, 'PRJ' for
								' the entity code and the project, the product and the primary
								' flag bound in order.
								sSql = "INSERT INTO ProductAssociate VALUES(NewId(),?,'PRJ',?,?) "

								oCommandPrameters.Add(New CPDBParameter("@EntityId", DbType.Guid, ProjectId))
								oCommandPrameters.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(arrIds(i).ToString)))
								oCommandPrameters.Add(New CPDBParameter("@PrimaryItem", DbType.Boolean, primary))
								oDbAccess.ExecuteWithTran(sSql, oCommandPrameters, CommandType.Text, miCommandTimeout)

							ElseIf (lPos = 1 And primary = False) Or (lPos > 1 And primary = True) Then

								' if the input is primary but the db indicated the input should be not primay->update the db and vice versa
								sSql = "UPDATE ProductAssociate SET PrimaryItem=? WHERE EntityId=? AND EntityCode='PRJ' AND ProductId=?"
								' Example: stored "{A}|{B}|" with A primary, input "{B}|{C}". B is
								' first, so it is marked primary, and its lPos is greater than 1,
								' so it is updated to primary. C has lPos 0, so it is inserted as
								' non-primary. A is removed by the delete below.
								oCommandPrameters.Add(New CPDBParameter("@PrimaryItem", DbType.Boolean, primary))
								oCommandPrameters.Add(New CPDBParameter("@EntityId", DbType.Guid, ProjectId))
								oCommandPrameters.Add(New CPDBParameter("@ProductId", DbType.Guid, New Guid(arrIds(i).ToString)))
								oDbAccess.ExecuteWithTran(sSql, oCommandPrameters, CommandType.Text, miCommandTimeout)

							End If

							' Cleared after every element, including when no statement ran, so
							' each loop pass starts with an empty list.
							oCommandPrameters.Clear()

						Next

						' One "?" is added per element and the trailing comma is cut off. Example:
						' two ids give "NOT IN(?,?)".
						sSql = "DELETE FROM ProductAssociate WHERE EntityId = ? AND EntityCode='PRJ' AND ProductId NOT IN("

						For i = 0 To UBound(arrIds)

							sSql = sSql & "?,"

						Next

						sSql = Left(sSql, Len(sSql) - 1)
						sSql = sSql & ")"

						oCommandPrameters.Add(New CPDBParameter("@EntityId", DbType.Guid, ProjectId))

						' Parameter names get an index suffix so each is distinct; values are
						' bound in list order after @EntityId.
						For i = 0 To UBound(arrIds)

							oCommandPrameters.Add(New CPDBParameter("@ProductId" & i.ToString, DbType.Guid, New Guid(arrIds(i).ToString)))

						Next

						oDbAccess.ExecuteWithTran(sSql, oCommandPrameters, CommandType.Text, miCommandTimeout)
						oCommandPrameters.Clear()

					Else
						' if there is no ProductIds stored in the db for the given project/request, then delete all existing productassociates in db
						sSql = "DELETE FROM ProductAssociate WHERE EntityId = ? AND EntityCode='PRJ'"
						' An empty ProductIds value removes every PRJ product link of the project.
						oCommandPrameters.Add(New CPDBParameter("@EntityId", DbType.Guid, ProjectId))
						oDbAccess.ExecuteWithTran(sSql, oCommandPrameters, CommandType.Text, miCommandTimeout)
						oCommandPrameters.Clear()

					End If
				End If

			Catch ex As Exception

				' Unlike the other steps, this one does not set miReplyStatus and does not return
				' the error; it throws to its caller.
				Throw New Exception("SaveProductAssociate -> " & ex.Message)

			Finally

				'//BD-539: Connection object has not been release after used
                If (Not rs Is Nothing) Then
                    rs.Close()
                    rs.Dispose()
                    rs = Nothing
                End If

				'Need to release oDBAccessTemp connection after finsh using it
				If (Not oDBAccessTemp Is Nothing) Then
					oDBAccessTemp.ReleaseObjects()
                    oDBAccessTemp = Nothing
				End If

                oCommandPrameters = Nothing

			End Try

			' Returns 1 whenever no exception is thrown.
			Return 1
		End Function


		''' <summary>
		''' This function updates all sub-projects that match the given OBS and is not deleted
		''' by setting DisplaySubProject field to true.
		''' </summary>
		''' <param name="oDbAccess">The database interface to execute on.</param>
		''' <returns>Returns error string (if not empty). </returns>
		Private Function UpdateDisplaySubProjects(ByRef oDbAccess As DBAccess, ByVal sUpdatedBy As Guid) As String
			' Error
			Dim sError As String = String.Empty
			' Marks as displayed every undeleted project, other than this one, whose OBS text
			' contains this project's id.
			Dim oCommandPrameters As New ArrayList
			Dim sSQL As String = String.Empty

			Try

				sSQL = _
				 "UPDATE Project " & _
				 "SET DisplaySubProject = 1, " & _
				 "UpdatedOn = ?, " & _
				 "UpdatedBy = ?  " & _
				 "WHERE ProjectId IN " & _
				 " (SELECT ProjectId FROM Project  WITH (NOLOCK) WHERE OBS LIKE '%' + ? + '%' " & _
				 " AND ProjectId != ? AND Deleted = 0)"

				oCommandPrameters.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
				oCommandPrameters.Add(New CPDBParameter("@Updatedby", DbType.Guid, sUpdatedBy))
				' The id is bound once as text for the LIKE match and again as a Guid to leave
				' this project itself out. The updating user comes from sUpdatedBy, not from
				' msCreatedBy.
				oCommandPrameters.Add(New CPDBParameter("@ProjectId", DbType.String, msProjectId.ToString()))
				oCommandPrameters.Add(New CPDBParameter("@ProjectId2", DbType.Guid, msProjectId))
				oDbAccess.ExecuteWithTran(sSQL, oCommandPrameters, CommandType.Text, miCommandTimeout)

			Catch ex As Exception
				sError = "UpdateDisplaySubProjects --> " & ex.Message.ToString()
				miReplyStatus = -1
			Finally
				oCommandPrameters = Nothing
			End Try

			Return sError
		End Function

	End Class

End Namespace

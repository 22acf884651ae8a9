Imports System.IO
Imports System.Text
Imports System.Xml
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace ExportImport
    ''' <summary>
    ''' This Class Export the the data based on the information 
    ''' contained in the batch file to File system or SharedFolder(Web)
    ''' </summary>
    ''' <remarks></remarks>
    <Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
    <Runtime.InteropServices.ComVisible(True)>
    <Runtime.InteropServices.Guid("bd9cb933-54cb-4e09-a181-0450fe480524")>
    <Runtime.InteropServices.ProgId("CPExportImport.Export")>
    Public Class Export
        Inherits Executor

#Region "         -----------  Global Declarations  -----------            "
        ''' <summary>
        ''' Builds delimited text exports from a database view as an XML request describes, and
        ''' supplies the recordsets that fill the export name, category and batch lists. ExportFiles
        ''' reads the request into instance fields and loads the format table. It then hands each
        ''' GROUP to GetLinebyBreakOn or Getline, which send every LINE to GetColumns for plain and
        ''' batch exports or to ReexportColumns for reruns of a saved batch. All lines go through
        ''' one StreamWriter into a memory stream. For batches, CreateXMLDocument and CreateNewBacth
        ''' open the batch before any rows, NotBatched records each written row, and
        ''' CreateExportBatch saves the list at the end.
        ''' </summary>
        Private Const msOBJECT_NAME As String = "Albezo.CPExportImport.Export"
        'Global variables holding command line attributes
        Private msExportId As String                    'Holds ID from IEName
        ''' <summary>
        ''' Set from the CATEGORY element and sent to CreateBatchNumber when a batch is opened; for
        ''' a rerun, the same element's text goes to msBatchId instead.
        ''' </summary>
        Private msCategoryId As String                   'Holds ID for IECategory
        ''' <summary>
        ''' Set from the RESOURCE element; used to look up msResourceName and passed to
        ''' CreateBatchNumber, so RESOURCE has to come before CATEGORY in a batch request.
        ''' </summary>
        Private msResourceId As String
        ''' <summary>
        ''' Action code from the ACTION element. Lower-case b opens and saves a batch. r reruns a
        ''' saved batch: Getline accepts it in either case, but the CATEGORY step only takes the
        ''' batch id for lower-case r. Any other value exports without batching.
        ''' </summary>
        Private msAction As String
        ''' <summary>
        ''' Text placed after every value in a line. The COLDELIM codes dquot, quot and tab become a
        ''' double quote, a single quote and a tab; any other text is used literally, and the last
        ''' copy is cut from each line.
        ''' </summary>
        Private msColDelim As String
        ''' <summary>
        ''' Text placed on both sides of every value, with the same dquot, quot and tab codes as the
        ''' column delimiter; when it is empty, values are written bare.
        ''' </summary>
        Private msStrDelim As String
        ''' <summary>
        ''' Selection text from SELFORMULA that is appended to the generated SQL; how a leading
        ''' WHERE is handled differs between batch, rerun and plain exports.
        ''' </summary>
        Private msSelFormula As String
        ''' <summary>
        ''' Break column from BREAKON; when it is not blank, ExportFiles writes one block of lines
        ''' per distinct value of this column.
        ''' </summary>
        Private msBreakOn As String
        ''' <summary>
        ''' View name from VIEW; every data query selects from it, bracketed by QuoteIdentifier.
        ''' </summary>
        Private msView As String
        ''' <summary>
        ''' Id of the batch in use: returned by CreateBatchNumber for a new batch, or taken from the
        ''' CATEGORY element for a rerun, where ReexportColumns uses it to pick the saved rows.
        ''' </summary>
        Private msBatchId As String
        ''' <summary>
        ''' Batch number text, filled by CreateNewBacth or by ReexportColumns. It is written
        ''' wherever a column constant is %BATCH% and is appended to the ExportFiles result for
        ''' batches.
        ''' </summary>
        Private msBatchString As String
        ''' <summary>
        ''' Maps each IEformatDefinitionId, as text, to its format string; it is rebuilt at the
        ''' start of each ExportFiles call and read through a column's FORMATID.
        ''' </summary>
        Private hFormatDefinition As Hashtable

        'Other global variables used
        Private msResourceName As String
        Private oXMLBatch As XmlDocument                 'XML document hodling the rowids lines exported
        ''' <summary>
        ''' Root rows element of oXMLBatch; NotBatched appends one row element per exported record,
        ''' and both references are cleared when ExportFiles ends.
        ''' </summary>
        Private oXMlRoot As XmlElement

#End Region

        ''' <summary>
        ''' Populating IeCategory Listbox
        ''' </summary>
        ''' <param name="oDBConnection"></param>
        ''' <returns>Returns the categories recordset</returns>
        ''' <remarks></remarks>
        Public Function PopulateCategory(ByVal oDBConnection As Object) As ADODB.Recordset
            ' Returns the categories that are neither import categories nor deleted, sorted by
            ' name, through MainExecute on msConnectionString; the SQL is fixed, so no parameters
            ' are bound.
            Dim oRS As ADODB.Recordset
            On Error GoTo PopulateCategoryError
            Dim sSQL As String = ""

            '------------------------------------
            'Prepare SQL to get data.
            '------------------------------------
            sSQL = "Select IECategoryid, Name from IECategory where " & _
            "import=0 and Deleted=0 order by Name"

            '------------------------------------
            'Get the data
            '------------------------------------
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL)

            ' Returning here keeps control from falling into the error label below.
            Return oRS 'populate the form

' On any error the failure is logged through RaiseErrorToEventLog and the function returns
' Nothing, so callers must test the result before reading it.
PopulateCategoryError:
            RaiseErrorToEventLog(True)
            Exit Function
        End Function

        ''' <summary>
        ''' Populate the Export Name from IEName table
        ''' </summary>
        ''' <param name="oDBConnection"></param>
        ''' <param name="sResourceId"></param>
        ''' <param name="sCategoryId"></param>
        ''' <returns>Returns the export names recordset</returns>
        ''' <remarks></remarks>
        Public Function PopulateExportName(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal sCategoryId As String) As ADODB.Recordset
            ' vParams holds one entry per ? placeholder. Each entry is a five-item array of name,
            ' ADO type, direction, size and value, and the whole array is handed to MainExecute.
            Dim oRS As ADODB.Recordset
            Dim vParams(1) As Object
            On Error GoTo PopulateExportNameError
            Dim sSQL As String = ""

            '------------------------------------
            'Prepare SQL to get data.
            '------------------------------------
            If Len(Trim(sResourceId)) = 0 OrElse Len(Trim(sCategoryId)) = 0 Then
                ' A blank or whitespace id returns Nothing without touching the database, the same
                ' result the error path gives.
                Return Nothing
            End If

            ' A name is listed when it belongs to the category and is not deleted. It must also be
            ' either tied to no role in MultiPurposeRoles or tied to a role the resource holds.
            ' Names with a live ExpPubDetails row are left out. Description is cast to
            ' varchar(2048), so at most 2048 characters come back.
            sSQL = "Select distinct ien.IENameid , ien.Name" &
            " , CAST(ien.Description as varchar(2048)) as Description" &
            " , ien.BatchRequired " &
            "from IEName ien, IECategory iec " &
            "where  " &
            "ien.Deleted=0 " &
            " and iec.IECategoryId= ien.IECategoryId" &
            " and ien.Iecategoryid=? " &
            "and (ien.IENameid NOT IN (select id from MultiPurposeRoles) " &
            "or ien.IENameid in(select id from  multipurposeroles where roleid in" &
            "(select roleid from resourceRole where resourceid=?))) " &
            "and ien.IENameId not in (select distinct ienameid from ExpPubDetails where deleted = 0)" &
            " order by ien.Name"
            ' Parameters bind by position, so the category entry must stay first and the resource
            ' entry second, matching the order of the two placeholders; each size is the length of
            ' its id string.
            vParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sCategoryId), sCategoryId}
            vParams(1) = New Object() {"P2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sResourceId), sResourceId}


            '------------------------------------
            'Get the data
            '------------------------------------
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL, {vParams})

            Return oRS 'populate the form

PopulateExportNameError:
            RaiseErrorToEventLog(True)
            Exit Function
        End Function


        ''' <summary>
        ''' Populating exportname in Batched Tab
        ''' </summary>
        ''' <param name="oDBConnection"></param>
        ''' <param name="sResourceId"></param>
        ''' <returns>Returns the batched export names recordset</returns>
        ''' <remarks></remarks>
        Public Function PopulateBatchExportName(ByVal oDBConnection As Object, ByVal sResourceId As String) As ADODB.Recordset
            ' Lists the export names that have at least one IEBatch row, with the same deleted,
            ' role and ExpPubDetails rules as PopulateExportName. The join yields a name once per
            ' batch, and DISTINCT collapses the repeats.
            Dim oRS As ADODB.Recordset
            Dim vParams(0) As Object
            On Error GoTo ErrSub
            Dim sSQL As String = ""
            '------------------------------------
            'Prepare SQL to get data.
            '------------------------------------
            If Len(Trim(sResourceId)) = 0 Then
                ' A blank resource id returns Nothing without a query.
                Return Nothing
            End If
            sSQL = "Select Distinct ien.IENameId, ien.Name" &
                   " from IEbatch ieb, IEName ien " &
                   "where ien.IENameid=ieb.IENameid" &
                   " and ien.Deleted=0 and (ien.IENameid NOT IN (select id from MultiPurposeRoles) " &
                   "or ien.IENameid in(select id from  multipurposeroles where roleid in" &
                   "(select roleid from  resourceRole where resourceid=?))) " &
                   "and ien.IENameId not in (select distinct ienameid from ExpPubDetails where deleted = 0)" &
                   " order by  Name"
            ' The one parameter fills the resource placeholder inside the role subquery.
            vParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sResourceId), sResourceId}

            '------------------------------------
            'Get the data
            '------------------------------------
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL, {vParams})

            ' The result is set through the function name, and the Exit Function below returns it
            ' before the error label.
            PopulateBatchExportName = oRS

            '------------------------------------
            'The end. Report success.
            '------------------------------------
            Exit Function

ErrSub:
            RaiseErrorToEventLog(True)
            Exit Function
        End Function

        ''' <summary>
        ''' Populating BatchNumber List Box
        ''' </summary>
        ''' <param name="oDBConnection"></param>
        ''' <param name="sExportId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PopulateBatchNumber(ByVal oDBConnection As Object, ByVal sExportId As String) As ADODB.Recordset
            ' Returns every batch id and number made for one export name, sorted by batch number;
            ' the IEBatchId is the same kind of id that ReexportColumns matches against IebatchId.
            Dim oRS As ADODB.Recordset
            Dim vParams(0) As Object
            On Error GoTo PopulateBatchNumberError

            Dim sSQL As String = ""

            '------------------------------------
            'Prepare SQL to get data.
            '------------------------------------
            If Len(Trim(sExportId)) = 0 Then
                ' A blank export id returns Nothing without a query.
                Return Nothing
            End If
            sSQL = "Select ieb.IEBatchId" &
                   ", ieb.BatchNumber from IEbatch ieb " &
                   "where ieb.IENameid=?" &
                   " order by  BatchNumber"
            vParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sExportId), sExportId}

            '------------------------------------
            'Get the data
            '------------------------------------
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL, {vParams})

            Return oRS 'populate the form

PopulateBatchNumberError:
            RaiseErrorToEventLog(True)
            Exit Function
        End Function

#Region "Function - ExportFiles"
        ''' <summary>
        ''' Exports the data into Sharedfolder. 
        ''' </summary>
        ''' <param name="oDBConnection">Connection.</param>
        ''' <param name="XMLDocStr">Contains details for info about what to Export</param>
        ''' <returns>Returns the attachment id that is exported into Sharedfolder</returns>
        ''' <remarks></remarks>
        Public Function ExportFiles(ByVal oDBConnection As String, ByVal XMLDocStr As String) As Object
            ' Reads the request XML and drives the whole export. The result is the attachment id
            ' (or nothing), a pipe and the file name, plus a pipe and the batch number for
            ' batches, as in id|out.txt|batchnumber for a downloaded batch. oDBConnection is used
            ' only for the format and resource lookups here; the helper methods pass
            ' msConnectionString instead.
            Dim GroupNode As XmlElement
            Dim ExportNode As XmlElement
            Dim ColumnsNode As XmlElement
            Dim ResultNode As XmlElement
            Dim iCount As Short
            Dim iCount1 As Short
            Dim iCount2 As Short
            Dim iCount3 As Short
            Dim xmlDoc As XmlDocument
            Dim ExportDony As String
            Dim oRS As ADODB.Recordset
            Dim sFileName As String
            Dim sPath As String
            Dim sTemp As String
            Dim sRetrieval As String
            Dim sShareFolder As String
            Dim sSQL As String
            Dim oParams(0) As Object
            oRS = New ADODB.Recordset
            sFileName = String.Empty
            ExportDony = String.Empty
            sPath = String.Empty
            sRetrieval = String.Empty
            sSQL = String.Empty
            sShareFolder = String.Empty

            ' The request is parsed before the error handler is set up, so malformed XML throws
            ' straight to the caller instead of going through ExportFileError.
            xmlDoc = New XmlDocument
            'load result receive from user
            xmlDoc.LoadXml(XMLDocStr)

            On Error GoTo ExportFileError

            'Creating Hashtable for formatID and This function will called only one per batch execution 
            hFormatDefinition = New Hashtable
            ' The format table is read once per call, before any row is written, because
            ' GetColumns and ReexportColumns look up every FORMATID in hFormatDefinition.
            sSQL = "Select IEformatDefinitionId, FormatString from IeFormatdefinition"
            oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL)
            If Not oRS.EOF Then
                While Not oRS.EOF
                    ' Keys are stored as text. When an id repeats, the first format string read is
                    ' kept and later ones are skipped, so Add never meets a duplicate key.
                    If Not (hFormatDefinition.ContainsKey(oRS.Fields(0).Value.ToString) = True) Then
                        hFormatDefinition.Add(oRS.Fields(0).Value.ToString & "", oRS.Fields(1).Value.ToString)
                    End If
                    oRS.MoveNext()
                End While
            End If
            oRS.Close()
            oRS = Nothing

            If Not xmlDoc Is Nothing Then
                ExportNode = xmlDoc.DocumentElement()
                If ExportNode.ChildNodes.Count > 0 Then
                    ' All export text goes to one memory stream as UTF-8; the Using blocks close
                    ' the writer and the stream even when a GoTo or Exit Function leaves them
                    ' early.
                    Using ms As New MemoryStream()
                        Using sw As New StreamWriter(ms, System.Text.Encoding.UTF8)
                            ' AutoFlush pushes every Write into ms at once, so ms.ToArray in
                            ' CreateAttachment sees every line without an explicit Flush.
                            sw.AutoFlush = True
                            ' Children of the root are read in document order, and each case only
                            ' stores what it sees. Elements that others depend on must therefore
                            ' come first: ACTION, EXPORTID and RESOURCE before CATEGORY.
                            For iCount = 0 To CType(ExportNode.ChildNodes.Count - 1, Int16)
                                ColumnsNode = CType(ExportNode.ChildNodes.Item(iCount), XmlElement)
                                Select Case UCase(ColumnsNode.Name)
                                    Case "ACTION"
                                        msAction = ColumnsNode.InnerText
                                    Case "EXPORTID"
                                        msExportId = ColumnsNode.InnerText
                                    Case "PATH"
                                        sPath = ColumnsNode.InnerText
                                    Case "RESOURCE"
                                        msResourceId = ColumnsNode.InnerText
                                        ' The resource name is looked up so %USER% constants can
                                        ' print it; a resource id with no matching row gives the
                                        ' text Not Available.
                                        sSQL = "Select Name from Resources Where ResourceID=?"
                                        oParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(msResourceId), msResourceId}
                                        oRS = MainExecute(oDBConnection, msConnectionString, True, sSQL, {oParams})
                                        If Not oRS.EOF Then
                                            msResourceName = oRS.Fields(0).Value
                                        Else
                                            msResourceName = "Not Available"
                                        End If
                                        oRS.Close()
                                        oRS = Nothing
                                    Case "CATEGORY"
                                        msCategoryId = ColumnsNode.InnerText
                                        ' In a batch run, the batch document and the database
                                        ' batch are opened here, before any rows. If either step
                                        ' fails, the function returns Nothing at once and writes
                                        ' no output.
                                        If msAction = "b" Then
                                            If Not CreateXMLDocument() Then
                                                Exit Function
                                            End If
                                            If Not CreateNewBacth() Then
                                                Exit Function
                                            End If
                                        End If
                                        ' For a rerun, CATEGORY carries the batch id by which
                                        ' ReexportColumns reads the batch number and the saved
                                        ' rows.
                                        If msAction = "r" Then
                                            msBatchId = ColumnsNode.InnerText
                                        End If
                                    Case "SHAREFOLDER"
                                        sShareFolder = ColumnsNode.InnerText
                                    Case "RETRIEVAL"
                                        sRetrieval = ColumnsNode.InnerText
                                    Case "FILE"
                                        ' Within FILE, DEFFNAME names the output. COLDELIM and
                                        ' STRDELIM have to precede GROUP, because lines are built
                                        ' while GROUP is read.
                                        If ColumnsNode.ChildNodes.Count > 0 Then
                                            For iCount1 = 0 To CType(ColumnsNode.ChildNodes.Count - 1, Int16)
                                                ResultNode = CType(ColumnsNode.ChildNodes.Item(iCount1), XmlElement)
                                                Select Case UCase(ResultNode.Name)
                                                    Case "DEFFNAME"
                                                        sFileName = ResultNode.InnerText
                                                    Case "COLDELIM"
                                                        msColDelim = ResultNode.InnerText
                                                        ' The delimiter codes are matched case-sensitively:
                                                        ' tab becomes a tab character, while any other text,
                                                        ' such as a comma, is kept as is.
                                                        Select Case msColDelim
                                                            Case "dquot"
                                                                msColDelim = ControlChars.Quote
                                                            Case "quot"
                                                                msColDelim = "'"
                                                            Case "tab"
                                                                msColDelim = vbTab
                                                        End Select
                                                    Case "STRDELIM"
                                                        msStrDelim = ResultNode.InnerText
                                                        Select Case msStrDelim
                                                            Case "dquot"
                                                                msStrDelim = ControlChars.Quote
                                                            Case "quot"
                                                                msStrDelim = "'"
                                                            Case "tab"
                                                                msStrDelim = vbTab
                                                        End Select
                                                    ' Within GROUP, SELFORMULA, BREAKON and VIEW have to
                                                    ' come before the first LINE, because the line
                                                    ' builders read those fields as soon as LINE is
                                                    ' reached.
                                                    Case "GROUP"
                                                        If ResultNode.ChildNodes.Count > 0 Then
                                                            For iCount2 = 0 To CType(ResultNode.ChildNodes.Count - 1, Int16)
                                                                GroupNode = CType(ResultNode.ChildNodes.Item(iCount2), XmlElement)
                                                                Select Case UCase(GroupNode.Name)
                                                                    Case "SELFORMULA"
                                                                        msSelFormula = GroupNode.InnerText
                                                                    Case "BREAKON"
                                                                        msBreakOn = GroupNode.InnerText
                                                                    Case "VIEW"
                                                                        msView = GroupNode.InnerText
                                                                    Case "LINE"
                                                                        ' A non-blank break column sends the group through
                                                                        ' GetLinebyBreakOn, which calls Getline once per
                                                                        ' distinct value; otherwise Getline runs once with
                                                                        ' no break value. Both receive the GROUP element
                                                                        ' rather than the LINE, so every LINE child of the
                                                                        ' group is handled in this one call.
                                                                        If Len(Trim(msBreakOn)) > 0 Then
                                                                            If Not GetLinebyBreakOn(ResultNode, sw) Then
                                                                                ' A failed line build jumps past the result
                                                                                ' assembly, so the function returns Nothing and
                                                                                ' neither an attachment nor a batch is stored.
                                                                                GoTo ExportFiles_Exit
                                                                            End If
                                                                        Else
                                                                            If Not Getline(ResultNode, sw) Then
                                                                                GoTo ExportFiles_Exit
                                                                            End If
                                                                        End If
                                                                        ' Exit For stops at the first LINE, since all of the
                                                                        ' group's LINE children are already processed; any
                                                                        ' element after it in GROUP is not read.
                                                                        Exit For
                                                                End Select
                                                            Next
                                                        End If
                                                End Select
                                            Next
                                        End If
                                End Select

                            Next
                            ' Only a RETRIEVAL of DOWNLOAD, in any case, stores the stream as an
                            ' attachment; otherwise the id part stays empty and the result starts
                            ' with the pipe.
                            If UCase(sRetrieval) = "DOWNLOAD" Then
                                ExportFiles = CreateAttachment(sFileName, ms) & "|" & sFileName
                            Else
                                ExportFiles = "|" & sFileName
                            End If

                            ' The row list gathered by NotBatched is saved only after all groups
                            ' are written. The Boolean result of CreateExportBatch is not checked,
                            ' and the batch number is appended either way.
                            If msAction = "b" Then
                                CreateExportBatch()
                                ExportFiles = ExportFiles + "|" + msBatchString
                            End If
                        End Using
                    End Using
                End If
            End If

' Normal exit: it closes any open recordset and drops the batch document and its root, so a later
' call on this instance starts without them.
ExportFiles_Exit:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
            End If
            oRS = Nothing
            ExportNode = Nothing
            ColumnsNode = Nothing
            ResultNode = Nothing
            GroupNode = Nothing
            oXMLBatch = Nothing
            oXMlRoot = Nothing
            Exit Function

' The error exit does the same cleanup, then raises a new error whose description carries the
' original description followed by the original error number.
ExportFileError:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
            End If
            oRS = Nothing
            ExportNode = Nothing
            ColumnsNode = Nothing
            ResultNode = Nothing
            GroupNode = Nothing
            oXMLBatch = Nothing
            oXMlRoot = Nothing
            Err.Raise(vbObjectError + 1, "<ExportFile>", "<ExportFile>: " + Err.Description + CStr(Err.Number))
            Exit Function

        End Function
#End Region

#Region "Function-CreateAttachment"
        ''' <summary>
        ''' Insert an Export into a folder as an attachement.
        ''' </summary>
        ''' <param name="sFileName">Name of the export file.</param>
        ''' <param name="memStream">Contains the exported data</param>
        ''' <returns>Returns the attachment Id </returns>
        ''' <remarks></remarks>
        Private Function CreateAttachment(ByVal sFileName As String, ByRef memStream As MemoryStream) As String
            ' Stores the export bytes as a new KMAttachment row and returns the new id. When the
            ' stream can't be turned into a parameter, or any step fails, it returns the fixed id
            ' string instead; errors are not logged here.
            Dim sSQL As String
            Dim sAttachId As String
            Dim oParams(4) As Object
            On Error GoTo ErrSub

            sAttachId = GetUniqueId()
            'prepare SQL for Insert attachment
            sSQL = "INSERT KMAttachment (AttachmentId, FileName, Createdon, CreatedBy,Attachment)" & _
                                    " Values(?,?,?,?,?)"
            'prepare parameters for Insert

            oParams(0) = New Object() {"kmii", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sAttachId}
            ' Parameters follow the VALUES order: id, file name, creation time from Now, creator
            ' id, then the bytes that AttachToParameter puts in the fifth slot.
            oParams(1) = New Object() {"fname", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sFileName), sFileName}
            oParams(2) = New Object() {"date", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, Now}
            oParams(3) = New Object() {"res", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, "{00000000-0000-0000-0000-000000000000}"}
            ' AttachToParameter returns -1 on success and 0 on failure, so any non-zero value
            ' means the fifth parameter is ready.
            If AttachToParameter(oParams(4), memStream) <> 0 Then
                ' The insert runs on msConnectionString, not on the connection passed to
                ' ExportFiles.
                MainExecute(msConnectionString, msConnectionString, True, sSQL, {oParams})
                CreateAttachment = sAttachId
            Else
                CreateAttachment = "{00000000-0000-0000-0000-000000000000}"
            End If
            Exit Function


ErrSub:
            CreateAttachment = "{00000000-0000-0000-0000-000000000000}"
        End Function
#End Region

        ''' <summary>
        ''' Copies the whole memory stream into a byte array, since ToArray reads every byte
        ''' whatever the stream position. It wraps the array as a long binary input parameter sized
        ''' to its length. Returns -1 on success and 0 if an exception occurs, in which case
        ''' prmParameter is not assigned.
        ''' </summary>
        Private Function AttachToParameter(ByRef prmParameter As Object, ByRef memStream As MemoryStream) As Integer
            Dim ErrObject As Exception
            Try
                Dim byteArray As Byte() = memStream.ToArray()
                prmParameter = New Object() {"file", ADODB.DataTypeEnum.adLongVarBinary, ADODB.ParameterDirectionEnum.adParamInput, byteArray.Length, byteArray}
                AttachToParameter = -1
            Catch ErrObject
                AttachToParameter = 0
            End Try
        End Function

        ''' <summary>
        ''' Every view and break column name passes through here before going into SQL text; for
        ''' example, a name ab]c is trimmed and returned as [ab]]c].
        ''' </summary>
        Private Function QuoteIdentifier(ByVal sName As String) As String
            ' The view or column name is bracketed with any "]" doubled, so it stays one name.
            Return "[" & Replace(Trim(sName), "]", "]]") & "]"
        End Function

        ''' -----------------------------------------------------------------------------
        ''' Name:<GetLinebyBreakOn>
        ''' <summary>
        ''' Gets the data to build the Export rows with breakon is enable.
        ''' </summary>
        ''' <param name="GroupNode">Contains selformulae,Breakon, View name and Line node</param>
        ''' <param name="sw">Writer the Export is written to</param>
        ''' <returns>Return true if succed otherwise returns false.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Function GetLinebyBreakOn(ByRef GroupNode As XmlElement, ByRef sw As StreamWriter) As Boolean
            ' Looks up the break column's type in the view, then reads the distinct break values
            ' in order and calls Getline once per value, giving one block of lines per value.
            ' Returns True when every block is written or the view has no rows, and False when a
            ' block or a query fails.
            Dim oRSType As ADODB.Recordset
            Dim oRS As ADODB.Recordset
            Dim sSQL As String
            Dim vDistinctBreakOn As Object
            Dim vParams(1) As Object
            On Error GoTo ErrSub
            vDistinctBreakOn = VariantType.Null
            ' msXtype is cleared first, so a type found for an earlier group cannot carry over
            ' when this lookup finds no column.
            msXtype = ""
            'ACL-6714
            sSQL = "select sys.Xtype from Syscolumns sys, sysobjects sysobj  " & _
                    "where sys.id=sysobj.id " & _
                        " and sys.Name=? and sysobj.name=?"
            ' Column and view names are matched as plain names in the system tables, so they must
            ' be given without brackets or owner prefixes to be found.
            vParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(msBreakOn), msBreakOn}
            vParams(1) = New Object() {"P2", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(msView), msView}
            oRSType = MainExecute(msConnectionString, msConnectionString, True, sSQL, {vParams})
            If Not oRSType.EOF Then
                Dim xType As Int16 = oRSType.Fields(0).Value
                ' For xtype 99 or 231, the N prefix makes the break comparison in GetColumns and
                ' ReexportColumns read N'value'; every other type gives 'value'.
                If xType = 99 OrElse xType = 231 Then
                    msXtype = "N"
                Else
                    msXtype = ""
                End If
            End If
            oRSType.Close()
            oRSType = Nothing

            ' Values are cast to varchar(2048) and sorted as text, so for a numeric column the
            ' block for 10 comes before the block for 9.
            sSQL = "Select distinct CAST(" & QuoteIdentifier(msBreakOn) & " as varchar(2048)) as Breakon from " & QuoteIdentifier(msView) & _
                    " order by Breakon "

            'Get the data
            oRS = MainExecute(msConnectionString, msConnectionString, True, sSQL)
            If Not oRS.EOF Then
                While Not oRS.EOF
                    ' ToString turns a database NULL into an empty string, which GetColumns then
                    ' compares as ''.
                    vDistinctBreakOn = oRS.Fields(0).Value.ToString
                    'Build lines
                    If Not (Getline(GroupNode, sw, vDistinctBreakOn)) Then
                        ' When a block fails, the recordset is closed and the function leaves with
                        ' its default value of False.
                        oRS.Close()
                        Exit Function
                    End If
                    oRS.MoveNext()
                End While
            End If

            GetLinebyBreakOn = True

            If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                oRS.Close()
            End If
            oRS = Nothing

            Exit Function

' Errors are logged, the open recordset is closed, and the function returns False.
ErrSub:
            RaiseErrorToEventLog(True)
            GetLinebyBreakOn = False
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
                oRS = Nothing
            End If

        End Function

#Region "Function-Getline"
        ''' -----------------------------------------------------------------------------
        ''' Name:<GetLine>
        ''' <summary>
        ''' Gets the data to build the Export rows with breakon is enable.
        ''' </summary>
        ''' <param name="GroupNode">Contains the line nodes</param>
        ''' <param name="sw">Writer the Export is written to</param>
        ''' <param name="vValue">Break value</param>
        ''' <returns>Return true if succed otherwise returns false.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Function Getline(ByRef GroupNode As XmlElement, ByRef sw As StreamWriter, Optional ByRef vValue As Object = Nothing) As Boolean
            ' Walks the children of the GROUP element and builds lines for each LINE child in
            ' document order, passing on the optional break value. It returns False at the first
            ' LINE that fails, so any later LINE children are skipped.
            Dim iCount As Short
            Dim LineNode As XmlElement
            On Error GoTo ErrorHandle
            'Check if there are more columns
            If GroupNode.ChildNodes.Count > 0 Then
                For iCount = 0 To CType(GroupNode.ChildNodes.Count - 1, Int16)
                    'Look for columns
                    If UCase(GroupNode.ChildNodes.Item(iCount).Name) = "LINE" Then
                        LineNode = CType(GroupNode.ChildNodes.Item(iCount), XmlElement)
                        ' The action is upper-cased here, so r or R reruns a saved batch through
                        ' ReexportColumns; b and any other action go to GetColumns.
                        If UCase(msAction) = "R" Then
                            If Not ReexportColumns(LineNode, sw, vValue) Then
                                Getline = False
                                Exit Function
                            End If
                        Else
                            If Not GetColumns(LineNode, sw, vValue) Then
                                Getline = False
                                Exit Function
                            End If
                        End If
                    End If
                Next
            End If
            ' The result is True also when the group has no LINE children.
            Getline = True

            LineNode = Nothing
            Exit Function

ErrorHandle:
            RaiseErrorToEventLog(True)
            Return False
        End Function
#End Region

#Region "Function-GetColumns"
        ''' -----------------------------------------------------------------------------
        ''' Name:<GetColumns>
        ''' <summary>
        ''' Gets the data to build the Export rows with breakon is enable.
        ''' </summary>
        ''' <param name="LineNode">Contains column and its formatting details</param>
        ''' <param name="sw">Writer the Export is written to</param>
        ''' <param name="vValue">Break value</param>
        ''' <returns>Return true if succed otherwise returns false.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Function GetColumns(ByVal LineNode As Xml.XmlElement, ByRef sw As StreamWriter, Optional ByRef vValue As Object = Nothing) As Boolean
            ' Collects one LINE's COLUMN definitions into arColumns, builds a SELECT over msView,
            ' runs it and writes one delimited line per row to sw. In a batch run it adds ID and
            ' BATCHTYPE, skips rows already batched for this export and records each written row.
            ' Otherwise it adds the columns' FILTER conditions through CreateAddSql. Returns False
            ' when a condition fails, when no column is kept, or on error.
            Dim iCount As Short
            Dim iColumns As Short
            Dim i1 As Short, i2 As Short
            Dim oRS As New ADODB.Recordset
            Dim ColumnNode As Xml.XmlElement
            Dim ResultNode As Xml.XmlElement
            Dim arColumns() As ColumnCollection
            Dim sSQL As String = String.Empty
            Dim sRetLine As String = String.Empty
            Dim sTemp As String = String.Empty
            Dim sFilter As String = String.Empty
            Dim sColType As String = String.Empty
            Dim sValue1 As String = String.Empty
            Dim sValue2 As String = String.Empty
            Dim sColName As String = String.Empty
            Dim sBreakValue As String = String.Empty
            Dim vParams(0) As Object
            Dim bflag As Boolean
            Dim bFound As Boolean
            Dim bParams As Boolean
            On Error GoTo ErrSub

            GetColumns = False
            'Quote single quote marks.if vValue has single quotes added two single quotes
            If Not IsNothing(vValue) Then
                ' A break value of Nothing means no break. An empty string, which is also what a
                ' database NULL becomes, compares equal to Nothing here, so sBreakValue stays
                ' Nothing and the column is tested against ''. Other values have every ' doubled
                ' after VB2SQLString, so it's ends as it''s.
                If vValue <> Nothing Then
                    sBreakValue = Replace(VB2SQLString(vValue), "'", "''")
                Else
                    sBreakValue = Nothing
                End If
            End If
            ' arColumns starts empty and grows by one slot per COLUMN that has children, while
            ' iColumns counts every COLUMN element.
            Erase arColumns

            If LineNode.ChildNodes.Count > 0 Then
                For iCount = 0 To CType(LineNode.ChildNodes.Count - 1, Int16)
                    'Look for columns
                    If UCase(LineNode.ChildNodes.Item(iCount).Name) = "COLUMN" Then
                        ColumnNode = CType(LineNode.ChildNodes.Item(iCount), XmlElement)
                        'check if there are columns
                        If ColumnNode.ChildNodes.Count > 0 Then
                            ReDim Preserve arColumns(iColumns)
                            For i1 = 0 To CType(ColumnNode.ChildNodes.Count - 1, Int16)
                                'columns will be reexported independently for R
                                ResultNode = CType(ColumnNode.ChildNodes.Item(i1), XmlElement)
                                Select Case UCase(ResultNode.Name)
                                    Case "NAME"
                                        sColName = Trim(ResultNode.InnerText)
                                    Case "COLNAME"
                                        'Create column name
                                        If Trim(ResultNode.InnerText) = Nothing Then       'Column is not included
                                        Else
                                            ' COLNAME and COLCONST both write sColumnName, so when
                                            ' a COLUMN has both, whichever comes later in the XML
                                            ' decides the select expression.
                                            arColumns(iColumns).sColumnName = Trim(ResultNode.InnerText)
                                        End If
                                    Case "COLCONST"
                                        'gets the value for the constant
                                        If Trim(ResultNode.InnerText) = Nothing Then       'Not contant
                                        Else
                                            Select Case UCase(ResultNode.InnerText)
                                                ' A constant becomes a quoted SQL literal selected
                                                ' as its own column. %BATCH% gives the batch number,
                                                ' %DATE% and %TIME% the current date and time as
                                                ' text, and %USER% the resource name as an N
                                                ' literal. Any other text is used as is with '
                                                ' doubled, so it's becomes 'it''s'.
                                                Case "%BATCH%"
                                                    arColumns(iColumns).sColumnName = "'" & msBatchString & "'"
                                                Case "%DATE%"
                                                    arColumns(iColumns).sColumnName = "'" & Today & "'"
                                                Case "%TIME%"
                                                    arColumns(iColumns).sColumnName = "'" & TimeOfDay & "'"
                                                Case "%USER%"
                                                    sTemp = msResourceName.Replace("'", "''")
                                                    arColumns(iColumns).sColumnName = "N'" & sTemp & "'"
                                                Case Else
                                                    arColumns(iColumns).sColumnName = "'" & (Replace(Trim(ResultNode.InnerText), "'", "''") & "'")
                                            End Select
                                        End If
                                    Case "FORMATID"
                                        arColumns(iColumns).sFormat = Trim(ResultNode.InnerText)
                                    Case "COLTYPE"
                                        arColumns(iColumns).sColtype = Trim(ResultNode.InnerText)
                                    Case "FILTER"
                                        arColumns(iColumns).sFiter = Trim(ResultNode.InnerText)
                                    Case "VALUE1"
                                        arColumns(iColumns).sValue1 = Trim(ResultNode.InnerText)
                                    Case "VALUE2"
                                        arColumns(iColumns).sValue2 = Trim(ResultNode.InnerText)
                                    Case "DELETED"
                                        ' DELETED text is converted to a number, and only columns
                                        ' whose value is 0 are selected and written.
                                        arColumns(iColumns).iDeleted = ResultNode.InnerText
                                End Select
                            Next
                        End If
                        iColumns = iColumns + 1
                    End If
                Next
            End If
            If iColumns > 0 Then
                'Build the initial select section of the sql string
                sSQL = "Select "
                ' For a batch, ID and BATCHTYPE are selected first so NotBatched can record each
                ' row; the value columns then start at field 2.
                If msAction = "b" Then
                    sSQL = sSQL & " ID, BATCHTYPE, "
                End If
                'Build the columns section of the sql string
                For iCount = 0 To CType(iColumns - 1, Int16)
                    ' Example: columns A (DELETED 0), B (DELETED 1) and constant X give Select
                    ' A,'X' from [View] for a plain export. A batch gives Select  ID, BATCHTYPE,
                    ' A,'X' from [View] plus the batch filter.
                    If arColumns(iCount).iDeleted = 0 Then
                        sSQL = sSQL & arColumns(iCount).sColumnName & ","
                        bflag = True
                    End If
                Next
                'Return if no columns are exported
                If Not bflag Then
                    ' When every column is marked deleted, nothing is queried and the function
                    ' returns False, which stops the export in ExportFiles.
                    GoTo ComeBack
                End If
                'Remove the last comma
                sSQL = Left(sSQL, Len(sSQL) - 1)
                sSQL = sSQL & " from " & QuoteIdentifier(msView)
                'export only not batched records
                If msAction = "b" Then                 ' if action is batch
                    ' Rows already listed in IEBatchRows for any batch of this export name are
                    ' left out, so a row is not batched twice across runs; the export id is bound
                    ' as the GUID in vParams(0).
                    sSQL = sSQL & " where ID not in (select ier.IERowid" & _
                                  " from IEBatchRows ier, IEBatch ieb where " & _
                                  " ier.IebatchId=ieb.IebatchId and ieb.IeNameid= ?)"
                    vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, msExportId}
                    bParams = True
                    If msSelFormula <> Nothing Then
                        ' In a batch, a formula starting with WHERE (any case) loses those five
                        ' letters and is joined with and, so where Amount > 0 becomes and  Amount
                        ' > 0. Any other formula is appended as written. Column FILTER conditions
                        ' are not applied on this path.
                        If UCase(Left(Trim(msSelFormula), 5)) = "WHERE" Then             'in the main select
                            sTemp = Mid(Trim(msSelFormula), 6)
                            sSQL = sSQL & " and " & sTemp
                        Else
                            sSQL = sSQL & " " & msSelFormula
                        End If
                    End If
                    ' The break condition is always joined with and here, because the batch filter
                    ' has already opened the WHERE clause.
                    If Not IsNothing(vValue) Then
                        sSQL = sSQL & " and " & QuoteIdentifier(msBreakOn) & " = " & msXtype & "'" & sBreakValue & "'"
                    End If
                Else
                    'Action Required=R
                    'Concatenate sum SelFromila and Breakon
                    If msSelFormula <> Nothing Then
                        ' On this path the formula is appended as written, so it must carry its
                        ' own WHERE for the and-joined break and filter conditions to form valid
                        ' SQL.
                        sSQL = sSQL & " " & msSelFormula
                        If Not IsNothing(vValue) Then
                            sSQL = sSQL & " and " & QuoteIdentifier(msBreakOn) & " = " & msXtype & "'" & sBreakValue & "'"
                        End If
                    Else                                  ' If there is not SelFormula
                        If Not IsNothing(vValue) Then
                            ' With no formula, the break condition opens the WHERE clause itself.
                            sSQL = sSQL & " where " & QuoteIdentifier(msBreakOn) & " =" & msXtype & "'" & sBreakValue & "'"
                        End If
                    End If
                    ' bFound tells CreateAddSql whether to start its condition with WHERE or AND.
                    ' CreateAddSql hands the flag back as True, so only the first added condition
                    ' opens the clause.
                    If msSelFormula <> Nothing OrElse Not IsNothing(vValue) Then
                        bFound = True 'flag to indicate if a where clause has already been added
                    End If
                    'Add dynamic where clauses
                    'Continue if "where" or "and" have not been included
                    For i2 = 0 To CType(iColumns - 1, Int16)
                        sRetLine = Nothing
                        'Get column definitions
                        sColName = Trim(arColumns(i2).sColumnName)
                        sFilter = Trim(arColumns(i2).sFiter)
                        sColType = Trim(arColumns(i2).sColtype)
                        sValue1 = Trim(arColumns(i2).sValue1)
                        sValue2 = Trim(arColumns(i2).sValue2)
                        If Len(sFilter) > 0 Then
                            ' Each column with a FILTER adds one condition, and date filters add
                            ' their parameters to vParams in the order of their ? marks. A Nothing
                            ' result, which is what the error path of CreateAddSql gives, ends the
                            ' line with False.
                            sRetLine = CreateAddSql(sColName, vParams, bFound, sFilter, sColType, sValue1, sValue2, bParams)
                            If sRetLine = Nothing Then
                                GetColumns = False
                                Exit Function
                            Else
                                sSQL = sSQL & sRetLine
                            End If
                        End If
                    Next
                End If
                ' Parameters are passed only when some were added, namely the batch export id or
                ' date filter values; otherwise vParams holds a single empty slot.
                If bParams Then
                    oRS = MainExecute(msConnectionString, msConnectionString, True, sSQL, {vParams})
                Else
                    oRS = MainExecute(msConnectionString, msConnectionString, True, sSQL)
                End If

                'Get the data
                If Not oRS.EOF Then
                    While Not oRS.EOF
                        sRetLine = ""
                        'Verify if the record being batched exists already in batch
                        If msAction = "b" Then
                            ' NotBatched records the row id and the first three characters of
                            ' BATCHTYPE. It returns True unless the append fails, in which case
                            ' the row is left out of the file.
                            If (NotBatched((oRS.Fields(0).Value.ToString), (Left(oRS.Fields(1).Value.ToString, 3)))) Then
                                'Assigning the value to the columns
                                i2 = 2
                                ' Field index i2 runs apart from the column index, because deleted
                                ' columns are absent from the SELECT. With columns A, B (deleted)
                                ' and C in a batch, A is field 2 and C is field 3.
                                For iCount = 0 To CType(iColumns - 1, Int16)
                                    If arColumns(iCount).iDeleted = 0 Then
                                        ' For a column with a FORMATID, the value is passed as
                                        ' text to VB6.Format with the format string stored under
                                        ' that id; without one, the plain text is written.
                                        sTemp = If(arColumns(iCount).sFormat = Nothing, oRS.Fields(i2).Value.ToString, VB6.Format(oRS.Fields(i2).Value.ToString, hFormatDefinition.Item(arColumns(iCount).sFormat)))
                                        sRetLine = sRetLine & msStrDelim & sTemp & msStrDelim & msColDelim
                                        i2 = i2 + 1
                                    End If
                                Next
                            End If                   'else do nothing, do not include in batch file
                        Else
                            ' Without ID and BATCHTYPE in front, values start at field 0.
                            i2 = 0
                            ' The data is assign to Columns
                            For iCount = 0 To CType(iColumns - 1, Int16)
                                If arColumns(iCount).iDeleted = 0 Then
                                    sTemp = If(arColumns(iCount).sFormat = Nothing, oRS.Fields(i2).Value.ToString, VB6.Format(oRS.Fields(i2).Value.ToString, hFormatDefinition.Item(arColumns(iCount).sFormat)))
                                    sRetLine = sRetLine & msStrDelim & sTemp & msStrDelim & msColDelim
                                    i2 = i2 + 1
                                End If
                            Next
                        End If
                        ' Drops the delimiter after the last value. With STRDELIM dquot and
                        ' COLDELIM set to a comma, the values abc and 12 become "abc","12".
                        If sRetLine.Length > 0 Then
                            sRetLine = sRetLine.Remove(sRetLine.Length - msColDelim.Length, msColDelim.Length)
                        End If
                        'Write line
                        If Len(sRetLine) > 0 Then
                            ' A CR LF pair inside a value becomes a space, so each record stays on
                            ' one line. Lines end with CR LF, and rows that build no text, such as
                            ' batch rows NotBatched rejects, write nothing.
                            sRetLine = Replace(sRetLine, vbCrLf, " ")
                            sw.Write(sRetLine & vbCrLf)
                        End If
                        oRS.MoveNext()
                    End While
                    oRS.Close()
                End If
            End If
            'Everything OK
            GetColumns = True
ComeBack:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
                oRS = Nothing
            End If

            ColumnNode = Nothing
            ResultNode = Nothing
            Exit Function

ErrSub:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
                oRS = Nothing
            End If
            ColumnNode = Nothing
            ResultNode = Nothing
            RaiseErrorToEventLog(True)
            Return False
        End Function
#End Region

#Region "Function-ReexportColumns"
        ''' -----------------------------------------------------------------------------
        ''' Name:<ReexportColumns>
        ''' <summary>
        ''' Gets the data to build the Export rows with breakon is enable.
        ''' </summary>
        ''' <param name="LineNode">Contains column and its formatting details</param>
        ''' <param name="sw">Writer the Export is written to</param>
        ''' <param name="vValue">Break value</param>
        ''' <returns>Return true if succed otherwise returns false.</returns>
        ''' <remarks>
        ''' Prints only batched records
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function ReexportColumns(ByVal LineNode As Xml.XmlElement, ByRef sw As StreamWriter, Optional ByRef vValue As Object = Nothing) As Boolean
            ' Reprints the rows saved for batch msBatchId. It reads the batch number, collects the
            ' LINE's columns, selects from msView only the rows listed for that batch in
            ' IEBatchRows, and writes them with the same delimiters and formats as GetColumns.
            ' DELETED, FILTER and VALUE elements are not read here, so every column is written and
            ' no column filters are added.
            Dim iCount As Short
            Dim iCount1 As Short
            Dim iCount2 As Short
            Dim sColName As String = String.Empty
            Dim oRS As New ADODB.Recordset
            Dim ColumnNode As Xml.XmlElement
            Dim ResultNode As Xml.XmlElement
            Dim arColumns() As ColumnCollection
            Dim sSQL As String = String.Empty
            Dim sRetLine As String = String.Empty
            Dim sTemp As String = String.Empty
            Dim sBreakValue As String = String.Empty
            Dim bFlag As Boolean
            Dim sXType As String = String.Empty
            Dim vParams(0) As Object
            On Error GoTo ErrSub

            'Quote single quote marks.if vValue has single quotes added two single quotes
            ReexportColumns = False
            If Not IsNothing(vValue) Then
                If vValue <> Nothing Then
                    sBreakValue = Replace(VB2SQLString(vValue), "'", "''")
                Else
                    sBreakValue = Nothing
                End If
            End If
            ' The batch number is read first so %BATCH% constants print it; when the id has no
            ' batch row, msBatchString keeps its earlier value.
            sSQL = "select BatchNumber from IeBatch where IebatchId=?"
            ' This parameter array is reused unchanged for the IEBatchId placeholder of the row
            ' query below, so both queries bind the same batch id.
            vParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(msBatchId), msBatchId}
            oRS = MainExecute(msConnectionString, msConnectionString, True, sSQL, {vParams})
            If Not oRS.EOF Then
                msBatchString = oRS.Fields(0).Value
            End If
            oRS.Close()
            oRS = Nothing
            Erase arColumns
            If LineNode.ChildNodes.Count > 0 Then
                For iCount = 0 To CType(LineNode.ChildNodes.Count - 1, Int16)
                    'Look for columns
                    If UCase(LineNode.ChildNodes.Item(iCount).Name) = "COLUMN" Then
                        ColumnNode = CType(LineNode.ChildNodes.Item(iCount), XmlElement)
                        'check if there are columns
                        If ColumnNode.ChildNodes.Count > 0 Then
                            ' Columns are collected as in GetColumns, keeping only COLNAME,
                            ' COLCONST, FORMATID and COLTYPE.
                            ReDim Preserve arColumns(iCount1)
                            For iCount2 = 0 To CType(ColumnNode.ChildNodes.Count - 1, Int16)
                                'columns will be reexported independently for R
                                ResultNode = CType(ColumnNode.ChildNodes.Item(iCount2), XmlElement)
                                Select Case UCase(ResultNode.Name)
                                    Case "COLNAME"
                                        'Create column name
                                        If Trim(ResultNode.InnerText) = Nothing Then       'Column is not included
                                        Else
                                            arColumns(iCount1).sColumnName = Trim(ResultNode.InnerText)
                                        End If
                                    Case "COLCONST"
                                        'gets the value for the constant
                                        If Trim(ResultNode.InnerText) = Nothing Then       'Not contant
                                        Else
                                            Select Case UCase(ResultNode.InnerText)
                                                Case "%BATCH%"
                                                    arColumns(iCount1).sColumnName = "'" & msBatchString & "'"
                                                Case "%DATE%"
                                                    arColumns(iCount1).sColumnName = "'" & Today & "'"
                                                Case "%TIME%"
                                                    arColumns(iCount1).sColumnName = "'" & TimeOfDay & "'"
                                                Case "%USER%"
                                                    Dim s As String = msResourceName.Replace("'", "''")
                                                    arColumns(iCount1).sColumnName = "N'" & s & "'"
                                                Case Else
                                                    arColumns(iCount1).sColumnName = "'" & Replace(Trim(ResultNode.InnerText), "'", "''") & "'"
                                            End Select
                                        End If
                                    Case "FORMATID"
                                        arColumns(iCount1).sFormat = Trim(ResultNode.InnerText)
                                    Case "COLTYPE"
                                        arColumns(iCount1).sColtype = Trim(ResultNode.InnerText)
                                End Select
                            Next
                        End If
                        iCount1 = iCount1 + 1
                    End If
                Next
            End If
            If iCount1 > 0 Then
                'Build the initial select section of the sql string
                sSQL = "Select ID, BATCHTYPE, "
                'Build the columns section of the sql string
                For iCount2 = 0 To CType(iCount1 - 1, Int16)
                    ' Every collected column is selected, so values start at field 2, after ID and
                    ' BATCHTYPE.
                    sSQL = sSQL & arColumns(iCount2).sColumnName & ","
                    bFlag = True
                Next
                'Return if no columns are exported
                If Not bFlag Then
                    GoTo ComeBack
                End If
                'Remove the last comma
                sSQL = Left(sSQL, Len(sSQL) - 1)
                sSQL = sSQL & " from " & QuoteIdentifier(msView)
                ' Only rows saved for this batch are read, but their values come from the view as
                ' it is now.
                sSQL = sSQL & " where Id in (select IERowid from IEBatchRows where IEBatchId=?)"
                'Concatenate sum SelFromila and Breakon
                If msSelFormula <> Nothing Then
                    If UCase(Left(Trim(msSelFormula), 5)) = "WHERE" Then             'in the main select
                        sTemp = Mid(Trim(msSelFormula), 6)
                        sSQL = sSQL & " and " & sTemp
                    Else
                        sSQL = sSQL & " " & msSelFormula
                    End If
                    If Not IsNothing(vValue) Then
                        sSQL = sSQL & " and " & QuoteIdentifier(msBreakOn) & " = " & msXtype & "'" & sBreakValue & "'"
                    End If
                Else                                  ' If there is not SelFormula
                    If Not IsNothing(vValue) Then
                        sSQL = sSQL & " and " & QuoteIdentifier(msBreakOn) & " = " & msXtype & "'" & sBreakValue & "'"
                    End If
                End If
                'Get the data
                oRS = New ADODB.Recordset
                ' vParams still holds the batch id entry, which binds the one placeholder.
                oRS = MainExecute(msConnectionString, msConnectionString, True, sSQL, {vParams})
                If Not oRS.EOF Then

                    While Not oRS.EOF
                        'Retrieve batchtype
                        sRetLine = ""
                        'Assignin value to columns
                        For iCount2 = 0 To CType(iCount1 - 1, Int16)
                            'Verify if column is in page
                            sTemp = If(arColumns(iCount2).sFormat = Nothing, oRS.Fields(iCount2 + 2).Value.ToString, VB6.Format(oRS.Fields(iCount2 + 2).Value.ToString, hFormatDefinition.Item(arColumns(iCount2).sFormat)))
                            ' Lines are built exactly as in GetColumns: the last column delimiter
                            ' is trimmed and CR LF pairs become spaces.
                            sRetLine = sRetLine & msStrDelim & sTemp & msStrDelim & msColDelim
                        Next
                        If sRetLine.Length > 0 Then
                            sRetLine = sRetLine.Remove(sRetLine.Length - msColDelim.Length, msColDelim.Length)
                        End If
                        If Len(sRetLine) > 0 Then
                            sRetLine = Replace(sRetLine, vbCrLf, " ")
                            sw.Write(sRetLine & vbCrLf)
                        End If
                        oRS.MoveNext()
                    End While
                    oRS.Close()
                End If
            End If
            ReexportColumns = True
ComeBack:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
            End If
            oRS = Nothing
            ColumnNode = Nothing
            ResultNode = Nothing
            Exit Function

ErrSub:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRS.Close()
                End If
            End If
            oRS = Nothing
            ColumnNode = Nothing
            ResultNode = Nothing
            RaiseErrorToEventLog(True)
            ReexportColumns = False
        End Function
#End Region

#Region "Function-CreateAddSQL"
        ''' -----------------------------------------------------------------------------
        ''' Name:<CreateAddSql>
        ''' <summary>
        ''' Creates the sql statements
        ''' </summary>
        ''' <param name="sColName">Column Name</param>
        ''' <param name="vParams">Array paramters filled with value for SQL statement</param>
        ''' <param name="bCheckWhere">Boolean Variable to check the ready where condition has been used</param>
        ''' <param name="sFilter">Filter condition</param>
        ''' <param name="sColtype">Column type</param>
        ''' <param name="sValue1">Value1 for column </param>
        ''' <param name="sValue2">Value2 for column </param>
        ''' <param name="bParams">Boolean Variable to check dynamic array  creation</param>
        ''' <returns>Return the dynmaic sql otherwise nothing</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------

        Private Function CreateAddSql(ByVal sColName As String, ByRef vParams As Object, ByRef bCheckWhere As Boolean, ByVal sFilter As String, ByVal sColtype As String, ByVal sValue1 As String, ByVal sValue2 As String, ByRef bParams As Boolean) As String
            ' Turns one column's FILTER code and values into a condition that begins with WHERE or
            ' AND, adding date parameters to vParams for date columns. Returns the condition and
            ' sets bCheckWhere to True, so later conditions use AND; on error it logs and returns
            ' Nothing.
            Dim vWhere As Object
            Dim sTemp As String
            Dim sXtype As String
            On Error GoTo ErrSub

            ' Column type 99 or 231 puts N before the string literals built below.
            Select Case sColtype
                Case 99, 231
                    sXtype = "N"
                Case Else
                    sXtype = ""
            End Select
            ' 2.format value as a string
            If sValue1 <> Nothing Then
                ' Values go through VB2SQLString and have every ' doubled before being put inside
                ' quotes.
                sValue1 = Replace(VB2SQLString(sValue1), "'", "''")
            End If
            If sValue2 <> Nothing Then
                sValue2 = Replace(VB2SQLString(sValue2), "'", "''")
            End If

            If bCheckWhere Then
                vWhere = " AND "
            Else
                vWhere = " WHERE "
            End If
            Select Case sFilter
                Case "q" ' equals
                    ' Date columns (type 61 or DATE) are compared by whole days. datediff(Day,
                    ' column, ?) is the parameter's day minus the column's day, so equal means a
                    ' difference of 0 and the time of day is ignored.
                    If sColtype = "61" OrElse sColtype = "DATE" Then

                        vWhere = vWhere & " datediff(Day," & sColName & ",?)=0 "
                        If Not bParams Then
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 1)
                        End If
                        ' The first parameter fills the empty first slot and sets bParams; later
                        ' ones grow the array by one, which keeps the order of the ? marks.
                        ' sValue1 must be an OLE Automation date number: 1.5 is noon of the day
                        ' after that format's day 0.
                        vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                    ElseIf sColtype = "167" OrElse sColtype = "175" OrElse sColtype = "99" OrElse sColtype = "231" OrElse sColtype = "VARCHAR2" OrElse sColtype = "CLOB" OrElse sColtype = "CHAR" Then
                        ' Text column types (167, 175, 99, 231, VARCHAR2, CLOB, CHAR) are cast to
                        ' nvarchar(255) before comparing, so only the first 255 characters take
                        ' part.
                        vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255))=" & sXtype & "'" & sValue1 & "'"
                    Else
                        ' Other types are compared with the value as a quoted literal, and the
                        ' database does the conversion.
                        vWhere = vWhere & sColName & " = '" & sValue1 & "'"
                    End If

                Case "nq" ' not equal to
                    If sColtype = "61" OrElse sColtype = "DATE" Then
                        vWhere = vWhere & " datediff(Day," & sColName & ",?)<>0 "

                        If Not bParams Then
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 1)
                        End If
                        vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                    ElseIf sColtype = "167" OrElse sColtype = "175" OrElse sColtype = "99" OrElse sColtype = "231" OrElse sColtype = "VARCHAR2" OrElse sColtype = "CLOB" OrElse sColtype = "CHAR" Then
                        vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) != " & sXtype & "'" & sValue1 & "'"
                    Else
                        vWhere = vWhere & sColName & " != '" & sValue1 & "'"
                    End If

                Case "g" ' greater
                    If sColtype = "61" OrElse sColtype = "DATE" Then
                        ' A datediff below 0 means the column's day is after the given day, so g
                        ' keeps later days. gq, ls and lq use <=0, >0 and >=0 the same way. A
                        ' column one day after the value gives -1 and passes g and gq.
                        vWhere = vWhere & " datediff(Day," & sColName & ",?)<0 "
                        If Not bParams Then
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 1)
                        End If
                        vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                    ElseIf sColtype = "167" OrElse sColtype = "175" OrElse sColtype = "99" OrElse sColtype = "231" OrElse sColtype = "VARCHAR2" OrElse sColtype = "CLOB" OrElse sColtype = "CHAR" Then
                        vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) > " & sXtype & "'" & sValue1 & "'"
                    Else
                        vWhere = vWhere & sColName & " > '" & sValue1 & "'"
                    End If
                Case "gq" ' greater or equal
                    If sColtype = "61" OrElse sColtype = "DATE" Then
                        vWhere = vWhere & " datediff(Day," & sColName & ",?)<=0 "
                        If Not bParams Then
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 1)
                        End If
                        vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                    ElseIf sColtype = "167" OrElse sColtype = "175" OrElse sColtype = "99" OrElse sColtype = "231" OrElse sColtype = "VARCHAR2" OrElse sColtype = "CLOB" OrElse sColtype = "CHAR" Then
                        vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) >= " & sXtype & "'" & sValue1 & "'"
                    Else
                        vWhere = vWhere & sColName & " >= '" & sValue1 & "'"
                    End If
                Case "ls" ' less
                    If sColtype = "61" OrElse sColtype = "DATE" Then
                        vWhere = vWhere & " datediff(Day," & sColName & ",?)>0 "
                        If Not bParams Then
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 1)
                        End If
                        vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                    ElseIf sColtype = "167" OrElse sColtype = "175" OrElse sColtype = "99" OrElse sColtype = "231" OrElse sColtype = "VARCHAR2" OrElse sColtype = "CLOB" OrElse sColtype = "CHAR" Then
                        vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) < " & sXtype & "'" & sValue1 & "'"
                    Else
                        vWhere = vWhere & sColName & " < '" & sValue1 & "'"
                    End If
                Case "lq" ' less or equal
                    If sColtype = "61" OrElse sColtype = "DATE" Then
                        vWhere = vWhere & " datediff(Day," & sColName & ",?)>=0 "
                        If Not bParams Then
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 1)
                        End If
                        vParams(UBound(vParams)) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                    ElseIf sColtype = "167" OrElse sColtype = "175" OrElse sColtype = "99" OrElse sColtype = "231" OrElse sColtype = "VARCHAR2" OrElse sColtype = "CLOB" OrElse sColtype = "CHAR" Then
                        vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) <= " & sXtype & "'" & sValue1 & "'"
                    Else
                        vWhere = vWhere & sColName & " <= '" & sValue1 & "'"
                    End If
                Case "l" ' like
                    ' Like filters put % on both sides of the FormatSQLLikeString output and name
                    ' | as the escape character, so a | in that output makes the next character
                    ' literal; sw puts % only at the end.
                    vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) like  " & sXtype & "'%" & FormatSQLLikeString(sValue1) & "%' ESCAPE '|' "
                Case "nl" ' not like
                    vWhere = vWhere & "Cast(" & sColName & " as nvarchar(255)) not like  " & sXtype & "'%" & FormatSQLLikeString(sValue1) & "%' ESCAPE '|' "
                Case "sw" ' starts with
                    vWhere = vWhere & "Cast(" & sColName & "  as nvarchar(255)) like " & sXtype & "'" & FormatSQLLikeString(sValue1) & "%' ESCAPE '|' "
                Case "b"   ' between
                    If sColtype = "61" OrElse sColtype = "DATE" Then
                        ' Between on dates keeps the days from sValue1 through sValue2, both
                        ' included; the two parameters go in that order to match the two ? marks.
                        vWhere = vWhere & " (datediff(Day," & sColName & ",?)<=0 and datediff(Day," & sColName & ",?)>=0)"
                        If Not bParams Then
                            ' When this is the first parameter, vParams is replaced with two empty
                            ' slots; otherwise two slots are added at the end.
                            ReDim vParams(1)
                            bParams = True
                        Else
                            ReDim Preserve vParams(UBound(vParams) + 2)
                        End If
                        vParams(UBound(vParams) - 1) = New Object() {"P1", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue1))}
                        vParams(UBound(vParams)) = New Object() {"P2", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.FromOADate(CDbl(sValue2))}
                    Else
                        ' Between on other types uses the two quoted values as given, with both
                        ' ends included.
                        vWhere = vWhere & sColName & " between  '" & sValue1 & "'  AND '" & sValue2 & "'"
                    End If
            End Select
            bCheckWhere = True
            Return vWhere
' An error is logged and the function falls through with Nothing, which GetColumns takes as a
' failure.
ErrSub:
            RaiseErrorToEventLog(True)
        End Function
#End Region

#Region "Function-NotBatched"
        ''' -----------------------------------------------------------------------------
        ''' Name:<NotBatched>
        ''' <summary>
        ''' Checks in XMLBatch whether the row has not been exported during the batch execution
        ''' This is to avoid duplicates in batches
        ''' </summary>
        ''' <param name="vid"> </param><param name="vType"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Keeping a record on exported rows
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function NotBatched(ByRef vid As Object, ByRef vType As Object) As Boolean
            ' Appends a row element with rowid and type attributes to the batch root and returns
            ' True. It does not search earlier entries. It returns False only when the append
            ' fails, for example when no batch document was created for this call.
            Dim oElement As XmlElement
            On Error GoTo ErrSub
            NotBatched = False
            oElement = oXMLBatch.CreateElement("row")
            oElement.SetAttribute("rowid", vid)
            oElement.SetAttribute("type", vType)
            oXMlRoot.AppendChild(oElement)
            NotBatched = True
            oElement = Nothing
            Exit Function
ErrSub:
            oElement = Nothing
            RaiseErrorToEventLog(True)
        End Function
#End Region

#Region "Function-CreateExportBatch"
        ''' -----------------------------------------------------------------------------
        ''' Name:<CreateExportBatch>
        ''' <summary>
        ''' Saves the XMLBatch to the database
        ''' and creates rows in the database for the next export processes
        ''' </summary>
        ''' <returns>Return True if succed otherwise retuns false</returns>
        ''' <remarks>
        ''' Saving the batch to the database
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function CreateExportBatch() As Boolean
            ' Serialises the gathered row list and passes it, with the batch id, to the stored
            ' procedure CreateExportBatch; returns True on success, and False after logging an
            ' error.
            Dim oParam(1) As Object
            Dim sXML As String
            On Error GoTo ErrSub
            sXML = COMXMLUtils.GetXMLFromDocument(oXMLBatch)

            ' The size 32 + 6 fits a GUID in braced text form: 32 hex digits, four hyphens and two
            ' braces.
            oParam(0) = New Object() {"sBatchId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 32 + 6, msBatchId}
            oParam(1) = New Object() {"XMLString", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(sXML), sXML}

            MainExecuteSP(msConnectionString, msConnectionString, True, "CreateExportBatch", {oParam})

            CreateExportBatch = True
            Exit Function
ErrSub:
            RaiseErrorToEventLog(True)
        End Function
#End Region

#Region "Function-CreateXMLDocument"
        ''' -----------------------------------------------------------------------------
        ''' Name:<CreateXMLDocument>
        ''' <summary>
        ''' Initializes and XML document object
        ''' </summary>
        ''' <returns>Returns true if succed otherwise returns false.</returns>
        ''' <remarks>
        ''' Creating a root for the batch file
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function CreateXMLDocument() As Boolean
            ' Starts a new batch document with an empty rows root that replaces any earlier one,
            ' so a batch run records only its own rows.
            On Error GoTo ErrSub
            oXMLBatch = New XmlDocument
            oXMlRoot = oXMLBatch.CreateElement("rows")
            oXMLBatch.AppendChild(oXMlRoot)
            Return True
ErrSub:
            RaiseErrorToEventLog(True)
            ' Return Nothing in a Boolean function yields False, which makes ExportFiles stop.
            Return Nothing
        End Function
#End Region

#Region "Function-CreateNewBacth"
        ''' -----------------------------------------------------------------------------
        ''' Name:<CreateNewBacth>
        ''' <summary>
        ''' Creates a new Batch
        ''' </summary>
        ''' <returns>True or False</returns>
        ''' <remarks>
        ''' Retrieves a batch number
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Private Function CreateNewBacth() As Boolean
            ' Asks the stored procedure CreateBatchNumber for a new batch for the current
            ' category, export name and resource. ExportFiles calls it from the CATEGORY element
            ' because those three fields must already be set.
            Dim vParam(4) As Object
            Dim roRS As Object = Nothing

            On Error GoTo ErrSub
            CreateNewBacth = False

            'Declare parameters
            vParam(0) = New Object() {"CategoryId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, msCategoryId}
            vParam(1) = New Object() {"Nameid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, msExportId}
            vParam(2) = New Object() {"Resourceid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, msResourceId}
            vParam(3) = New Object() {"Batchid", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamOutput, Nothing, 0}
            ' The last two entries are outputs. After the call, item 1 of roRS(0) becomes
            ' msBatchId, and item 1 of roRS(1), passed through SQL2VBString, becomes
            ' msBatchString.
            vParam(4) = New Object() {"BatchStr", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamOutput, 255}

            'Create SQL statement
            MainExecuteSPParams(msConnectionString, msConnectionString, True, "CreateBatchNumber", roRS, {vParam})
            'Get the returned recordset and use it
            'Add Parameters {the row ID - the batch ID - the batch Name }
            msBatchId = CStr(roRS(0)(1) & Nothing)
            msBatchString = SQL2VBString(roRS(1)(1))
            CreateNewBacth = True
            Exit Function

ErrSub:
            RaiseErrorToEventLog(True)
        End Function
#End Region

#Region "CheckSharedFolder Exist or Not"
        ''' <summary>
        ''' Checks whether a file can be created in the SharedFolder.
        ''' </summary>
        ''' <param name="sIPaddr">Specifies the SharedFolder is accessible for this particular IPaddress</param>
        ''' <param name="sfPath">Specifies the physical path of SharedFolder</param>
        ''' <param name="sRid">Resource ID . Export will act as the resource id.</param>
        ''' <returns>Returns True if the SharedFolder is accessible</returns>
        ''' <remarks></remarks>
        Public Function CheckSharedFolder(ByVal sIPaddr As String, ByVal sfPath As String, ByVal sRid As String) As Boolean
            ' Tests write access by creating and then deleting a file named after the resource id
            ' in the shared folder. Any error in either step gives False, and a file that already
            ' has that name is overwritten and then removed.
            On Error GoTo ErrSub
            ' For example, host srv, folder out and id abc give \\srv\out\abc.txt; sfPath may hold
            ' sub-folders separated by backslashes.
            Dim sPath As String = "\\" & sIPaddr & "\" & sfPath & "\" & sRid & ".txt"
            Dim oFile As New FileInfo(sPath)
            ' The stream from Create is closed at once, so the file is not held open when Delete
            ' runs.
            oFile.Create().Close()
            oFile.Delete()
            CheckSharedFolder = True
            Exit Function

ErrSub:
            CheckSharedFolder = False
        End Function

#End Region

    End Class
End Namespace

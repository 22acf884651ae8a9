' Converts a Tbl and its nested subtables to and from XML, and builds the row structures the
' rendered table relies on. Serialize writes every Tbl depth first as flat sibling "subtable"
' elements under one "subtables" root, setting each SubtableLevelNum from its recursion depth.
' DeSerialize reads them back: the first element fills the current instance, and each later one
' becomes a new Tbl passed to AddSubTable. The SQL text is encrypted on the way out and decrypted
' on the way in with the same EncryptionKey, so both directions must use one key.
' subTblBuildRowHashTable and PopulateEmptyTbl work on rows already loaded into the table.
Imports System
Imports System.Collections
Imports System.ComponentModel.Design
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports System.Math
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.MemCache

Partial Public Class Tbl
    Inherits System.Web.UI.WebControls.Table

    ''' <summary>
    ''' The same key is used by SerializeTbl to encrypt the SQL node and by DeSerializeTbl to
    ''' decrypt it, so XML written with one key only reads back under that key.
    ''' </summary>
    Private Const EncryptionKey As String = "ENCRYPTION-KEY-PLACEHOLDER"
#Region " Classes "

    ''' <summary>
    ''' Fills m_htRow, which is keyed by pId, and m_htRowTree, from the current body rows. In single
    ''' header mode the tree nests rows by ppId, and in the other mode it is a flat map keyed by row
    ''' index. Hashtable.Add throws on a duplicate key, so every pId (or index) must be unique.
    ''' </summary>
    Public Sub subTblBuildRowHashTable()
        Dim oSubRow As subTblRow
        Dim oSubRowUpdate As subTblRow
        Dim alRow As ArrayList
        Dim htSubUpdateRow As Hashtable
        Dim i As Int32

        ' An empty table returns before the tables are recreated, so m_htRow and m_htRowTree keep
        ' whatever an earlier call left in them.
        If Me.Rows.Count = 0 Then Return

        alRow = New ArrayList
        htSubUpdateRow = New Hashtable
        m_htRow = New Hashtable
        m_htRowTree = New Hashtable

        For i = 0 To Me.Rows.Count - 1
            oSubRow = New subTblRow
            oSubRow.oTblMainRow = Me.Rows(i)
            oSubRow.pid = CType(oSubRow.oTblMainRow, TblRow).pId
            oSubRow.ppid = CType(oSubRow.oTblMainRow, TblRow).ppId
            oSubRow.Level = CType(oSubRow.oTblMainRow, TblRow).SubtableLevelNum
            oSubRow.levelType = CType(oSubRow.oTblMainRow, TblRow).SubtableLevelType
            oSubRow.expand = CType(oSubRow.oTblMainRow, TblRow).SubtableExpandable
            oSubRow.expandNode = CType(oSubRow.oTblMainRow, TblRow).SubtableExpandNode
            oSubRow.intRowIdx = i
            ' The fixed column table is indexed with the same i as the body, so it must have at
            ' least as many rows; each fixed row receives the body row's level type.
            If Me.FixedColCount > 0 Then
                CType(_tblFixedCol.Rows(i), TblRow).SubtableLevelType = CType(oSubRow.oTblMainRow, TblRow).SubtableLevelType
                oSubRow.oTblFixedColRow = _tblFixedCol.Rows(i)
            End If
            ' Update rows are held back in htSubUpdateRow so they join the tree only as roots
            ' after the normal rows have been nested.
            If SubtableSingleHeader Then
                If CType(oSubRow.oTblMainRow, TblRow).SubtableUpdateRow Then
                    htSubUpdateRow.Add(oSubRow.pid, oSubRow)
                Else
                    m_htRow.Add(oSubRow.pid, oSubRow)
                    alRow.Add(oSubRow)
                End If
            Else
                ' In this mode no parent linking happens, and each row becomes a root keyed by its
                ' position.
                m_htRowTree.Add(i, oSubRow)
            End If
        Next
        If SubtableSingleHeader Then
            Dim sortHelper As New subTblSortRowByLevel
            ' Order matters here: a child is attached through its parent's ptToTree, which is set
            ' only once the parent has been processed. So the comparer must place parents ahead of
            ' their children, or ptToTree is still Nothing when a child reaches it.
            alRow.Sort(sortHelper)
            For i = 0 To alRow.Count - 1
                oSubRow = m_htRow(alRow(i).pid)
                ' A row with an empty ppId is a root. oSubRowUpdate here is the same object as
                ' oSubRow, so ptToTree points back at the row itself inside the tree.
                If oSubRow.ppid = String.Empty Then
                    oSubRowUpdate = m_htRow(oSubRow.pid)
                    m_htRowTree.Add(oSubRow.pid, oSubRowUpdate)
                    oSubRow.ptToTree = m_htRowTree(oSubRow.pid)
                Else
                    ' When the parent is present, the row goes into the parent's htChild. Example:
                    ' a row with pid "7" and ppid "3" ends up at m_htRowTree("3").htChild("7") if
                    ' "3" is a root.
                    If m_htRow.ContainsKey(oSubRow.ppid) Then
                        oSubRowUpdate = m_htRow(oSubRow.ppid)
                        oSubRowUpdate.ptToTree.htChild.Add(oSubRow.pid, oSubRow)
                        oSubRow.ptToTree = oSubRowUpdate.ptToTree.htChild.Item(oSubRow.pid)
                    Else
                        oSubRowUpdate = m_htRow(oSubRow.pid)
                        m_htRowTree.Add(oSubRow.pid, oSubRowUpdate)
                        oSubRow.ptToTree = m_htRowTree(oSubRow.pid)
                    End If

                End If
            Next
            ' Update rows are added last as top level entries keyed by pId, so an update row
            ' sharing a pId with a root row makes Add throw.
            For Each Key As String In htSubUpdateRow.Keys
                m_htRowTree.Add(Key, htSubUpdateRow(Key))
            Next

        End If

    End Sub


    ''' <summary>
    ''' Only Excel mode builds anything: a one-cell-per-row corner table mirroring the header row
    ''' heights, and a one-cell-per-row column table mirroring the body rows. Table and Grid modes
    ''' and any other value leave everything unchanged.
    ''' </summary>
    Public Sub PopulateEmptyTbl()
        Dim oRow As TableRow
        Dim oCell As TableCell
        Dim i As Int16

        Select Case Me.TableUIMode
            Case TableUIStyle.Table, TableUIStyle.Grid

            Case TableUIStyle.Excel

                ' The StringBuilder and the width of 20 are only initialized here; this method
                ' writes nothing further into them.
                m_sbEmptyCol = New StringBuilder(32767)
                m_intEmptyTblWidth = 20

                For i = 0 To Me.Header.Rows.Count - 1
                    oRow = New TableRow
                    oRow.Height = Me.Header.Rows(i).Height

                    oCell = New TableCell
                    oCell.Text = "&nbsp;"

                    oRow.Cells.Add(oCell)
                    m_tblEmptyCorner.Rows.Add(oRow)

                Next

                ' After the loop, i equals the header row count, so i - 1 addresses the last
                ' corner row added. This relies on the header having at least one row.
                m_tblEmptyCorner.Rows(i - 1).Cells(0).CssClass = "bot"

                For i = 0 To Me.Rows.Count - 1
                    oRow = New TableRow
                    ' Each empty row takes the ID of its body row prefixed with "e" and copies its
                    ' PID, so it can be matched to the real row it sits beside.
                    oRow.ID = "e" + Me.Rows(i).ID
                    oRow.Attributes.Add("PID", CType(Me.Rows(i), TblRow).pId)
                    oRow.Height = Me.Rows(i).Height

                    oCell = New TableCell
                    oCell.Text = "&nbsp;"

                    oRow.Cells.Add(oCell)
                    m_tblEmptyCol.Rows.Add(oRow)

                Next

            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Despite the prefix, this writes rather than reads: it wraps each column's fragment from
    ''' DeserializeTblColumn in a col element and concatenates them in cell order.
    ''' </summary>
    Public Function DeserializeColumnRow() As String
        Dim oSb As New StringBuilder(32767)
        Dim i As Int32

        For i = 0 To Me.RowColumns.Cells.Count - 1
            oSb.AppendFormat("<col>{0}</col>", DeserializeTblColumn(CType(Me.RowColumns.Cells(i), TblColumn)))
        Next
        Return oSb.ToString()

    End Function
    ''' <summary>
    ''' Emits one column's properties as small child elements; the name goes through ConvToHTML so
    ''' markup characters in it do not break the fragment.
    ''' </summary>
    Public Function DeserializeTblColumn(ByVal oTblColumn As TblColumn) As String
        Dim oSbProperty As New StringBuilder(32767)
        With oTblColumn
            oSbProperty.AppendFormat("<n>{0}</n>", ConvToHTML(.Name, True, False))
            ' The values are written as GetHashCode text; for enums such as HorizontalAlign, this
            ' is the member's numeric value.
            oSbProperty.AppendFormat("<dt>{0}</dt>", .DataType.GetHashCode.ToString)
            oSbProperty.AppendFormat("<ha>{0}</ha>", .HorizontalAlign.GetHashCode.ToString)
            oSbProperty.AppendFormat("<bha>{0}</bha>", .BodyHorizontalAlign.GetHashCode.ToString)
            oSbProperty.AppendFormat("<d>{0}</d>", .DisplayMode.GetHashCode.ToString)
            oSbProperty.AppendFormat("<w>{0}</w>", .Width.Value.ToString)
        End With

        Return oSbProperty.ToString

    End Function
    Private Function Serialize() As XmlDocument
        Dim oXml As New XmlDocument

        ' The single "subtables" root receives every subtable as a direct child, whatever its
        ' nesting level.
        oXml.LoadXml("<subtables/>")
        If Me.CrossTabTable Then
            ' A cross tab table also passes its parent header XML down the recursion, so its cross
            ' tab subtables can embed it.
            SerializeTbl(oXml, Me, 1, Me.CrossTabTableheader.GetCrossTabParentHeaderXML)
        Else
            SerializeTbl(oXml, Me, 1)
        End If

        Return oXml

    End Function

    ''' <summary>
    ''' Appends one "subtable" element for oTbl to the document root, then recurses into each entry
    ''' of _htSubTable with iLev + 1. Nesting is therefore expressed through SubtableLevelNum and
    ''' ParentId rather than XML depth.
    ''' </summary>
    Private Sub SerializeTbl(ByRef oXML As XmlDocument, ByVal oTbl As Tbl, ByVal iLev As Int16, Optional ByVal oXmlCrossTabHeaderColumns As XmlDocument = Nothing)
        Dim RNode As XmlElement
        Dim oNode As XmlElement
        Dim i As Int32
        Dim oRowParam As TblParam
        Dim c As Int16
        Dim r As Int16
        Dim oTblHCell As TblCell
        Dim oTblHRow As XmlElement
        Dim oSetParam As CPTSqlParameter

        RNode = oXML.DocumentElement
        oNode = AddANode(oXML, RNode, "subtable")
        ' The level is stored on the live Tbl before being written, so the XML and the object
        ' agree. For example, a top table is 1 and its subtables are 2.
        oTbl.SubtableLevelNum = iLev

        With oTbl
            ' Serialize Tbl properties
            AddANode(oXML, oNode, "Id", .ID)
            AddANode(oXML, oNode, "ParentId", .ParentId)
            AddANode(oXML, oNode, "FixedColCount", .FixedColCount)
            AddANode(oXML, oNode, "MainTableSize", .MainTableSize)
            AddANode(oXML, oNode, "SelectionMode", .SelectionMode)
            AddANode(oXML, oNode, "TableUIMode", .TableUIMode)
            AddANode(oXML, oNode, "FixedTableWidth", .FixedTableWidth)
            AddANode(oXML, oNode, "AllowHighlightRow", .AllowHighlightRow)
            AddANode(oXML, oNode, "AllowColResize", .AllowColResize)
            AddANode(oXML, oNode, "AllowColSort", .AllowColSort)
            AddANode(oXML, oNode, "AllowExportToExcel", .AllowExportToExcel)
            AddANode(oXML, oNode, "AllowScrolling", .AllowScrolling)
            AddANode(oXML, oNode, "AllowFilter", .AllowFilter)
            AddANode(oXML, oNode, "AllowSuppress", .AllowSuppress)
            AddANode(oXML, oNode, "AllowColReorder", .AllowColReorder)
            AddANode(oXML, oNode, "AllowSummaryLine", .AllowSummaryLine)
            AddANode(oXML, oNode, "TableTitle", .TableTitle)
            AddANode(oXML, oNode, "DisplayTitle", .DisplayTitle)
            AddANode(oXML, oNode, "SubtableLevelNum", .SubtableLevelNum)
            AddANode(oXML, oNode, "SubtableLevelType", .SubtableLevelType)
            AddANode(oXML, oNode, "SubtableExpandable", .SubtableExpandable)
            AddANode(oXML, oNode, "ColumnMapBy", .ColumnMapBy)
            AddANode(oXML, oNode, "SQL", EncryptQueryStringValue(Me.EncryptionKey, .SQL))
            AddANode(oXML, oNode, "SqlType", .SqlType)
            AddANode(oXML, oNode, "AllowFixedColResize", .AllowFixedColResize)
            ' Serialize each RowParams
            RNode = AddANode(oXML, oNode, "rowParams")
            For i = 0 To .RowParams.Count - 1
                oRowParam = CType(.RowParams.Item(i), TblParam)
                ' Each child's OuterXml is appended as text to InnerXml, which turns it into real
                ' child elements of rowParams.
                RNode.InnerXml = RNode.InnerXml + oRowParam.Serialize.OuterXml
            Next

            ' Serialize each <header> of each Tbl
            RNode = AddANode(oXML, oNode, "headers")
            For r = 0 To oTbl._tblHeader.Rows.Count - 1
                oTblHRow = AddANode(oXML, RNode, "row")
                For c = 0 To oTbl._tblHeader.Rows(r).Cells.Count - 1
                    oTblHCell = CType(oTbl._tblHeader.Rows(r).Cells(c), TblCell)
                    oTblHRow.InnerXml = oTblHRow.InnerXml + oTblHCell.Serialize.OuterXml
                Next
            Next

            ' Serialize each <column> of each Tbl
            RNode = AddANode(oXML, oNode, "columns")
            For r = 0 To .RowColumns.Cells.Count - 1
                RNode.InnerXml = RNode.InnerXml + CType(.RowColumns.Cells(r), TblColumn).Serialize.OuterXml
            Next

            ' Serialize each <sqlParameter> of each Tbl
            RNode = AddANode(oXML, oNode, "sqlParameters")
            ' The sqlParameters element is always written, even when empty, and DeSerializeTbl
            ' treats its absence and its emptiness alike.
            If .SqlParameters.Count > 0 Then
                ' Serialize each <SQLParam> of each Tbl
                For r = 0 To .SqlParameters.Count - 1
                    oSetParam = CType(.SqlParameters.Item(r), CPTSqlParameter)
                    RNode.InnerXml = RNode.InnerXml + oSetParam.Serialize.OuterXml
                Next
            End If

            ' Serialize  <CrossTabTable>false</CrossTabTable>
            RNode = AddANode(oXML, oNode, "CrossTabTable", ._bCrossTabTable)

            If ._bCrossTabTable Then
                RNode = AddANode(oXML, oNode, "CrossTabTableHeader")
                ' The cross tab header's own document root is dropped; only its children are
                ' copied under CrossTabTableHeader.
                RNode.InnerXml = ._oCrossTabTableheader.Serialize.DocumentElement.InnerXml
            End If

            ' Only calls that received parent header XML write CrossTabTableParentHeader, which
            ' DeSerializeTbl hands to SetCrossTabParentHeaderXML.
            If oXmlCrossTabHeaderColumns IsNot Nothing Then
                RNode = AddANode(oXML, oNode, "CrossTabTableParentHeader")
                RNode.InnerXml = oXmlCrossTabHeaderColumns.DocumentElement.InnerXml
            End If

            ' Cross tab subtables inherit the parent header columns, and ordinary subtables
            ' recurse without them.
            For Each key As String In oTbl._htSubTable.Keys
                If oTbl._htSubTable(key).CrossTabTable = True Then
                    SerializeTbl(oXML, CType(oTbl._htSubTable(key), Tbl), iLev + 1S, oXmlCrossTabHeaderColumns)
                Else
                    SerializeTbl(oXML, CType(oTbl._htSubTable(key), Tbl), iLev + 1S)

                End If
            Next

        End With
    End Sub

    Public Sub DeSerialize(ByRef oXml As XmlDocument)
        Dim oNodeList As XmlNodeList
        Dim oTbl As Tbl
        Dim i As Int16

        ' The elements are taken in document order, which is the depth-first order SerializeTbl
        ' wrote, so the first one is always the top table.
        oNodeList = oXml.DocumentElement.SelectNodes("subtable")

        ' The top table is loaded into this instance; a document with no subtable element fails
        ' here, since Item(0) is Nothing.
        DeSerializeTbl(oNodeList.Item(0), Me)

        ' DeSerialize each subTable
        For i = 1 To oNodeList.Count - 1
            ' Later elements are flattened into new Tbl instances handed to AddSubTable; their
            ' place in the hierarchy comes only from their deserialized ParentId and level.
            oTbl = New Tbl
            DeSerializeTbl(oNodeList.Item(i), oTbl)
            AddSubTable(oTbl)
        Next
    End Sub

    ''' <summary>
    ''' Applies one subtable element to oTbl. It rebuilds the headers, columns and parameters, then
    ''' rewrites placeholders whose parameter values are DBNull. Any failure is logged and rethrown
    ''' wrapped.
    ''' </summary>
    Private Sub DeSerializeTbl(ByRef RNode As XmlElement, ByRef oTbl As Tbl)
        Dim oNodeList As XmlNodeList
        Dim oNodeListTblParam As XmlNodeList
        Dim oCell As TblCell
        Dim oCol As TblColumn
        Dim c As Short
        Dim r As Short
        Dim noParamReplacements As Boolean = False
        ' replacementList holds comma-delimited indexes such as ",1,3,". Surrounding each index
        ' with commas keeps 1 from matching 11.
        Dim replacementList As String = ","
        Dim sCrossTabDataSQL As String = String.Empty

        Try

            With oTbl
                ' Id, ParentId, TableTitle, SubtableLevelType, SubtableExpandable and SQL are read
                ' without a null check, so a missing node raises NullReferenceException into the
                ' Catch. The collection nodes below are optional.
                .ID = RNode.SelectSingleNode("Id").InnerText
                .ParentId = RNode.SelectSingleNode("ParentId").InnerText
                .FixedColCount = GetXmlNodeInt32Value(RNode.SelectSingleNode("FixedColCount"))
                .MainTableSize = GetXmlNodeEnumValue(.MainTableSize, (RNode.SelectSingleNode("MainTableSize")))
                .SelectionMode = GetXmlNodeEnumValue(.SelectionMode, (RNode.SelectSingleNode("SelectionMode")))
                .TableUIMode = GetXmlNodeEnumValue(.TableUIMode, (RNode.SelectSingleNode("TableUIMode")))
                .FixedTableWidth = GetXmlNodeBooleanValue(RNode.SelectSingleNode("FixedTableWidth"))
                .AllowHighlightRow = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowHighlightRow"))
                .AllowColResize = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowColResize"))
                .AllowColSort = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowColSort"))
                .AllowExportToExcel = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowExportToExcel"))
                .AllowScrolling = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowScrolling"))
                .AllowFilter = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowFilter"))
                .AllowSuppress = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowSuppress"))
                .AllowColReorder = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowColReorder"))
                .AllowSummaryLine = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowSummaryLine"))
                .TableTitle = RNode.SelectSingleNode("TableTitle").InnerText()
                .DisplayTitle = GetXmlNodeBooleanValue(RNode.SelectSingleNode("DisplayTitle"))
                .SubtableLevelNum = GetXmlNodeInt16Value(RNode.SelectSingleNode("SubtableLevelNum"))
                .SubtableLevelType = RNode.SelectSingleNode("SubtableLevelType").InnerText
                ' CType accepts "True"/"False" or numeric text here; other text throws
                ' InvalidCastException, which the Catch reports.
                .SubtableExpandable = CType((RNode.SelectSingleNode("SubtableExpandable").InnerText), Boolean)
                .ColumnMapBy = GetXmlNodeEnumValue(.ColumnMapBy, (RNode.SelectSingleNode("ColumnMapBy")))
                .SQL = DecryptQueryStringValue(Me.EncryptionKey, RNode.SelectSingleNode("SQL").InnerText)
                .SqlType = GetXmlNodeEnumValue(.SqlType, (RNode.SelectSingleNode("SqlType")))
                .AllowFixedColResize = GetXmlNodeBooleanValue(RNode.SelectSingleNode("AllowFixedColResize"))

                If Not RNode.SelectSingleNode("rowParams") Is Nothing Then
                    oNodeList = RNode.SelectSingleNode("rowParams").SelectNodes("rowParam")
                    For c = 0 To oNodeList.Count - 1
                        .AddRowParam(oNodeList.Item(c))
                    Next
                End If

                If Not RNode.SelectSingleNode("headers") Is Nothing Then
                    oNodeList = RNode.SelectSingleNode("headers").SelectNodes("row")

                    Dim oRow As TblRow
                    For r = 0 To oNodeList.Count - 1
                        oRow = .CreateHeaderRow
                        oNodeListTblParam = oNodeList(r).SelectNodes("cell")
                        For c = 0 To oNodeListTblParam.Count - 1
                            oCell = oRow.AddHeaderCell(New TblCell)
                            oCell.DeSerialize(oNodeListTblParam.Item(c))
                        Next
                    Next
                End If

                If Not RNode.SelectSingleNode("columns") Is Nothing Then
                    ' DeSerialize the columns
                    oNodeList = RNode.SelectSingleNode("columns").SelectNodes("cell")
                    For r = 0 To oNodeList.Count - 1
                        oCol = New TblColumn
                        oCol.DeSerialize(oNodeList.Item(r))
                        oTbl.AddColumn(oCol)
                    Next
                End If

                ' Deserialize each <SQLParam> of each Tbl
                If Not RNode.SelectSingleNode("sqlParameters") Is Nothing Then
                    oNodeList = RNode.SelectSingleNode("sqlParameters").SelectNodes("sqlParameter")
                    For r = 0 To oNodeList.Count - 1
                        Dim oSetParam As New CPTSqlParameter

                        oSetParam.DeSerialize(oNodeList.Item(r))

                        ' A DBNull parameter is not added; its position r among the sqlParameter
                        ' nodes is recorded so the matching "?" can become IS NULL.
                        If System.DBNull.Value.Equals(oSetParam.ParamValue) Then
                            noParamReplacements = True
                            replacementList = replacementList + r.ToString() + ","
                        Else
                            oTbl.AddSqlParameter(oSetParam)
                        End If
                    Next
                End If

                'Reset the query string so that the existing parameter replacements will occur in the correct position
                'E.g. "Batch IN (92,?,108, ?,?,?) AND Project IN (61,?,34) AND Status=?
                'Using this technique of parameter replacement, we can ensure that every parameter replacement occurs in 
                'the correct order
                If noParamReplacements Then
                    ' The SQL is rebuilt from its "?" pieces, and the k-th "?" is paired with the
                    ' k-th sqlParameter node. Example: for "A=? AND B=? AND C=?" with node 1
                    ' DBNull, the result is "A=? AND B=IS NULL AND C=?".
                    Dim queryStr() As String = oTbl.SQL.Split("?"c)
                    oTbl.SQL = (queryStr(0))
                    For r = 0 To queryStr.Length - 2
                        If replacementList.IndexOf("," + r.ToString + ",") > -1 Then
                            oTbl.SQL += "IS NULL" + queryStr(r + 1)
                        Else
                            oTbl.SQL += "?" + queryStr(r + 1)
                        End If
                    Next
                    ' This turns "B=IS NULL" into "B IS NULL"; only an "=" placed directly before
                    ' the placeholder is rewritten.
                    oTbl.SQL = oTbl.SQL.Replace("=IS NULL", " IS NULL")
                End If

                'Cross tab table
                If Not RNode.SelectSingleNode("CrossTabTable") Is Nothing Then
                    ' When the CrossTabTable node is absent, the flag keeps the value oTbl already
                    ' had.
                    .CrossTabTable = GetXmlNodeBooleanValue(RNode.SelectSingleNode("CrossTabTable"))
                End If

                ' The cross tab header is rebuilt first, because its DataSqlParameterAmount sets
                ' the offset used to number the DBNull placeholders below.
                If ._bCrossTabTable Then
                    .CrossTabTableheader = CrossTabTableHeader.DeSerialize(RNode.SelectSingleNode("CrossTabTableHeader"), New TblColumn)
                    .CrossTabTableheader.SetCrossTabParentHeaderXML(RNode.SelectSingleNode("CrossTabTableParentHeader"))
                    .CrossTabTableheader.LoadingSubTable = True

                    If Not RNode.SelectSingleNode("sqlParameters") Is Nothing Then
                        oNodeList = RNode.SelectSingleNode("sqlParameters").SelectNodes("sqlParameter")
                        noParamReplacements = False
                        replacementList = ","
                        Dim iParamCount As Integer
                        ' Placeholder positions in DataSQL are counted after the parameters the
                        ' header already holds. For example, with 2 existing parameters, node 0
                        ' maps to the "?" at index 2.
                        iParamCount = .CrossTabTableheader.DataSqlParameterAmount

                        For c = 0 To oNodeList.Count - 1
                            Dim oSetParam As CrossTabTableHeader.SqlParameter

                            oSetParam = CrossTabTableHeader.SqlParameter.DeSerialize(oNodeList.Item(c))

                            If oSetParam.Value.Equals(System.DBNull.Value) Then
                                noParamReplacements = True
                                ' Only DBNull values are recorded; every other parameter is added
                                ' to the header with its name, type and value.
                                replacementList = replacementList + (c + iParamCount).ToString() + ","
                            Else
                                .CrossTabTableheader.AddDataSqlParameter(oSetParam.Name, oSetParam.Type, oSetParam.Value)
                            End If
                        Next

                        ' This repeats the IS NULL rewrite from above, applied to the header's
                        ' DataSQL and written back through the property.
                        If noParamReplacements Then
                            sCrossTabDataSQL = .CrossTabTableheader.DataSQL
                            Dim queryStr() As String = sCrossTabDataSQL.Split("?"c)
                            sCrossTabDataSQL = (queryStr(0))
                            For c = 0 To queryStr.Length - 2
                                If replacementList.IndexOf("," + c.ToString + ",") > -1 Then
                                    sCrossTabDataSQL += "IS NULL" + queryStr(c + 1)
                                Else
                                    sCrossTabDataSQL += "?" + queryStr(c + 1)
                                End If
                            Next

                            .CrossTabTableheader.DataSQL = sCrossTabDataSQL.Replace("=IS NULL", " IS NULL")
                        End If
                    End If
                End If

            End With

        Catch ex As Exception
            ' The error is logged to the event log and then rethrown with a "Tbl:DeserializeTbl>"
            ' prefix, with the original exception kept as InnerException.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Controls, EventLogEntryType.Error, ex)
            Throw New Exception("Tbl:DeserializeTbl>" + ex.Message, ex)
        End Try

    End Sub

#End Region

End Class

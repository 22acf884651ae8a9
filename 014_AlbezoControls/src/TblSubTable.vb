Imports System.Text
Imports System.Web
Imports System.Xml
Imports Albezo.CommonServices

Public Class TblSubTable
    Private m_strPid As String = String.Empty
    Private m_strRefId As String = String.Empty
    Private m_intLev As Short = 0
    Private m_strType As String = String.Empty
    Private m_intFixedColNum As Integer = 0
    Private m_iTableUIMode As Tbl.TableUIStyle = Tbl.TableUIStyle.Table
    Private m_bolSingleHeader As Boolean = False
    ''' <summary>
    ''' Holds key/value pairs built from the request's "input" elements, read back through
    ''' GetInputParamValue.
    ''' </summary>
    Private m_htInputParam As New Hashtable
#Region "Properties"
    Public Property Pid() As String
        Get
            Return m_strPid
        End Get
        Set(ByVal Value As String)
            m_strPid = Value
        End Set
    End Property
    Public Property RefId() As String
        Get
            Return m_strRefId
        End Get
        Set(ByVal Value As String)
            m_strRefId = Value
        End Set
    End Property
    Public Property LevelNum() As Short
        Get
            Return m_intLev
        End Get
        Set(ByVal Value As Short)
            m_intLev = Value
        End Set
    End Property
    Public Property LevelType() As String
        Get
            Return m_strType
        End Get
        Set(ByVal Value As String)
            m_strType = Value
        End Set
    End Property
    Public Property FixedColNum() As Integer
        Get
            Return m_intFixedColNum
        End Get
        Set(ByVal Value As Integer)
            m_intFixedColNum = Value
        End Set
    End Property
    Public Property TableUIMode() As Tbl.TableUIStyle
        Get
            Return m_iTableUIMode
        End Get
        Set(ByVal Value As Tbl.TableUIStyle)
            m_iTableUIMode = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Request body parsed once in the constructor and read again by GenerateXML, so one instance
    ''' serves one request.
    ''' </summary>
    Private m_oXml As New XmlDocument
    Public Sub New()
        Dim oPNode As XmlElement
        Dim oNodeList As XmlNodeList
        Dim iPos As Integer
        Try
            ' With no resolver, the document can't pull in external DTDs or entities while it
            ' loads.
            m_oXml.XmlResolver = Nothing
            m_oXml.Load(System.Web.HttpContext.Current.Request.InputStream)
            oPNode = m_oXml.DocumentElement
            ' A missing element makes SelectSingleNode return Nothing, so the InnerText access
            ' throws; the catch below logs it and rethrows, and every element read here is
            ' therefore required.
            Me.Pid = oPNode.SelectSingleNode("pid").InnerText
            ' CShort and CInt throw on non-numeric text, which also lands in the catch.
            Me.LevelNum = CShort(oPNode.SelectSingleNode("lev").InnerText)
            Me.LevelType = oPNode.SelectSingleNode("type").InnerText
            Me.FixedColNum = CInt(oPNode.SelectSingleNode("fixedColCount").InnerText)
            ' The text is converted as a number, so it must hold the enum's numeric value, not its
            ' member name.
            Me.TableUIMode = CType(oPNode.SelectSingleNode("tableuimode").InnerText, Tbl.TableUIStyle)
            Me.RefId = oPNode.SelectSingleNode("RefId").InnerText
            ' Only the exact text "1" turns the single header on; any other value leaves it False.
            If oPNode.SelectSingleNode("SingleHeader").InnerText = "1" Then
                m_bolSingleHeader = True
            End If
            oNodeList = oPNode.SelectNodes("input")
            For iPos = 0 To oNodeList.Count - 1
                ' The first child of each input element is the key and the second the value; a
                ' repeated key makes Hashtable.Add throw, and an input with fewer than two
                ' children fails on ChildNodes(1).
                m_htInputParam.Add(oNodeList(iPos).ChildNodes(0).InnerText, oNodeList(iPos).ChildNodes(1).InnerText)
            Next
        Catch ex As Exception
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Text, EventLogEntryType.Error, ex)
            Throw New Exception("TblSubTable:New>" & ex.Message, ex)
        End Try
    End Sub
    Public Function GetInputParamValue(ByVal strKey As String) As String
        ' An unknown key finds no entry, and CStr of that gives Nothing rather than an empty
        ' string.
        Return CStr(m_htInputParam(strKey))
    End Function
    ''' <summary>
    ''' Maps the codes "0" to "4" onto column types, for example "3" gives colNumber; any other
    ''' code, including an empty one, falls back to colString.
    ''' </summary>
    Private Function MapColumnDataType(ByVal strType As String) As Tbl.ColumnDataType
        Select Case strType
            Case "0"
                Return Tbl.ColumnDataType.colString
            Case "1"
                Return Tbl.ColumnDataType.colBoolean
            Case "2"
                Return Tbl.ColumnDataType.colInteger
            Case "3"
                Return Tbl.ColumnDataType.colNumber
            Case "4"
                Return Tbl.ColumnDataType.colDate
            Case Else
                Return Tbl.ColumnDataType.colString
        End Select
    End Function
    'Convert SqlDataType to Albezo DataType
    Public Shared Function getCPTableDataTypeBySqlType(ByVal SqlType As String) As Tbl.ColumnDataType
        ' Lowering the name makes the match case-insensitive, so "DateTime" gives colDate; any
        ' unlisted name such as "varchar" becomes colString, and a Nothing argument throws here.
        Select Case SqlType.ToLower
            Case "uniqueidentifier" : Return Tbl.ColumnDataType.colString
            Case "datetime" : Return Tbl.ColumnDataType.colDate
            Case "smalldatetime" : Return Tbl.ColumnDataType.colDate
            Case "boolean" : Return Tbl.ColumnDataType.colBoolean
            Case "bit" : Return Tbl.ColumnDataType.colBoolean
            Case "int" : Return Tbl.ColumnDataType.colInteger
            Case "smallint" : Return Tbl.ColumnDataType.colInteger
            Case "tinyint" : Return Tbl.ColumnDataType.colInteger
            Case "money" : Return Tbl.ColumnDataType.colNumber
            Case "numeric" : Return Tbl.ColumnDataType.colNumber
            Case "decimal" : Return Tbl.ColumnDataType.colNumber
            Case "smallmoney" : Return Tbl.ColumnDataType.colNumber
            Case "float" : Return Tbl.ColumnDataType.colNumber
            Case "double" : Return Tbl.ColumnDataType.colNumber
            Case "real" : Return Tbl.ColumnDataType.colNumber
            Case "bigint" : Return Tbl.ColumnDataType.colInteger
            Case Else : Return Tbl.ColumnDataType.colString
        End Select
    End Function
    ''' <summary>
    ''' Generate XML data file for client side
    ''' </summary>
    ''' <param name="oRes">HttpResponse object</param>
    ''' <param name="oTbl">Tbl control</param>
    Public Sub GenerateXML(ByRef oRes As System.Web.HttpResponse, ByRef oTbl As Tbl)
        Dim sbRes As New StringBuilder(32767)
        Dim strErrNum As String = String.Empty
        Dim oNode As XmlElement
        Dim xmlDoc As New XmlDocument
        Dim globalization As New Albezo.CommonServices.Globalization
        oTbl.TableUIMode = Me.TableUIMode
        ' The rendered subtable sits one level below the row that asked for it, so lev 2 gives an
        ' initial level of 3.
        oTbl.InitalLevel = CShort(Me.LevelNum + 1)
        oTbl.SubtableLoadData = True
        oTbl.FixedColCount = Me.FixedColNum
        oTbl.SubtableSingleHeader = m_bolSingleHeader
        ' String.Compare gives 0 for a missing "lang" against Nothing and for an empty one against
        ' String.Empty, so either case falls back to the browser's Accept-Language header.
        If String.Compare(HttpContext.Current.Request.QueryString("lang"), String.Empty) = 0 Or String.Compare(HttpContext.Current.Request.QueryString("lang"), Nothing) = 0 Then
            oTbl.AcceptLanguage = HttpContext.Current.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        Else
            oTbl.AcceptLanguage = HttpContext.Current.Request.QueryString("lang")
        End If
        Try
            globalization.CP_SetLocale(oTbl.AcceptLanguage)
            oNode = m_oXml.DocumentElement
            ' Only the inner XML of the subtables element is copied, and it is rewrapped in a new
            ' subtables root so DeSerialize receives a document of its own.
            xmlDoc.LoadXml("<subtables>" & oNode.SelectSingleNode("subtables").InnerXml & "</subtables>")
            oTbl.DeSerialize(xmlDoc)
            ' SelectSingleNode takes the first subtable only; data is bound when its SQL text is
            ' non-empty or the table is cross-tab, and a missing SQL element throws into the
            ' catch.
            If oNode.SelectSingleNode("subtables/subtable/SQL").InnerText.Length > 0 Or oTbl.CrossTabTable Then
                oTbl.DataBind()
            End If
            ' The cookies element is optional, but once it is present all four children must
            ' exist.
            If Not IsNothing(oNode.SelectSingleNode("cookies")) Then
                oTbl.ResizeCK = oNode.SelectSingleNode("cookies/resize").InnerText
                oTbl.HideCK = oNode.SelectSingleNode("cookies/hide").InnerText
                oTbl.SortCK = oNode.SelectSingleNode("cookies/sort").InnerText
                oTbl.ReorderCK = oNode.SelectSingleNode("cookies/reorder").InnerText
            End If
            ' An empty string means rendering succeeded; any other text is passed on as the error
            ' description.
            strErrNum = oTbl.CallRenderTbl
            If strErrNum = "" Then
                oRes.ContentType = "text/xml"
                ' Clear drops anything already buffered so the body holds only this XML.
                oRes.Clear()
                With sbRes
                    .Append("<root>")
                    ' A zero errNum marks success for the client; the error path sends -1.
                    .Append("<error><errNum>0</errNum><errDesc></errDesc></error>")
                    ' Each rendered HTML fragment goes inside CDATA so its markup is not parsed as
                    ' part of the response XML.
                    .AppendFormat("<fixedCol><![CDATA[{0}]]></fixedCol>", oTbl.FixedColHTML)
                    .AppendFormat("<main><![CDATA[{0}]]></main>", oTbl.MainHTML)
                    .AppendFormat("<emptyCol><![CDATA[{0}]]></emptyCol>", oTbl.EmptyColHTML)
                    .AppendFormat("<header><![CDATA[{0}]]></header>", oTbl.HeaderHTML)
                    .AppendFormat("<footer><![CDATA[{0}]]></footer>", oTbl.FooterHTML)
                    .Append("</root>")
                End With
                oRes.Write(sbRes.ToString)
            Else                    'Something wrong
                ReturnError(oRes, strErrNum)
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Text, EventLogEntryType.Error, ex)
            ' The method name is prefixed to the message so the client can tell where the failure
            ' arose.
            strErrNum = "TblSubTable:GenerateXML>" & ex.Message
            ReturnError(oRes, strErrNum)
        End Try
    End Sub
    ''' <summary>
    ''' Return error message to client side
    ''' </summary>
    ''' <param name="oRes">HttpResponse object</param>
    ''' <param name="strErrMsg">Error message to set</param>
    Public Sub ReturnError(ByRef oRes As System.Web.HttpResponse, ByVal strErrMsg As String)
        Dim sbRes As New StringBuilder(32767)
        oRes.ContentType = "text/xml"
        oRes.Clear()
        With sbRes
            .Append("<root>")
            ' SecurityElement.Escape replaces characters such as < and & with entities, so an
            ' exception message can't break the XML.
            .AppendFormat("<error><errNum>-1</errNum><errDesc>{0}</errDesc></error>", System.Security.SecurityElement.Escape(strErrMsg))
            .Append("</root>")
        End With
        oRes.Write(sbRes.ToString)
        ' End stops the request right after the error XML, so no other output follows it.
        oRes.End()
    End Sub
End Class

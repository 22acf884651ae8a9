' Reads a table request posted as XML in the body of the current HTTP request and keeps its
' settings, column definitions, cookie values and input parameters. It then writes the rendered
' table back as an XML response. The constructor fills the DataSet and the fields from the request
' body. GenerateXML copies them onto an eTbl, calls CallRenderTbl and writes either the HTML
' fragments or an error element. Both steps read HttpContext.Current, so the instance must be
' created and used while a request is being served.
#Region "Imports "
Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices
#End Region

''' <summary>
''' This class is used to store the Tbl data in the UI.
''' </summary>
''' <remarks></remarks>
Public Class eTblBuffer
    Implements IDisposable

    ''' <summary>
    ''' Holds every table read from the request body; GenerateXML reads tables 1 and 2 again later,
    ''' so the DataSet must stay alive until then.
    ''' </summary>
    Dim m_oDataSet As DataSet = New DataSet
    ''' <summary>
    ''' Key/value input parameters taken from the fourth posted table, filled once in the
    ''' constructor.
    ''' </summary>
    Dim m_htInputParam As Hashtable = New Hashtable
    Dim m_intDisplayRow As Integer
    Dim m_intEnd As Integer
    Dim m_intFixedColNum As Integer
    Dim m_intStart As Integer
    Dim m_iTableUIMode As Tbl.TableUIStyle = Tbl.TableUIStyle.Grid
    Dim m_bEnableCookies As Boolean
    Protected disposed As Boolean

#Region "Class Properties "
    Public Property DisplayRow() As Integer
        Get
            Return m_intDisplayRow
        End Get
        Set(ByVal Value As Integer)
            m_intDisplayRow = Value
        End Set
    End Property

    Public Property EndRow() As Integer
        Get
            Return m_intEnd
        End Get
        Set(ByVal Value As Integer)
            m_intEnd = Value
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

    Public Property StartRow() As Integer
        Get
            Return m_intStart
        End Get
        Set(ByVal Value As Integer)
            m_intStart = Value
        End Set
    End Property

    Public Property TableUIMode() As Tbl.TableUIStyle
        Get
            Return m_iTableUIMode
        End Get
        Set(ByVal value As Tbl.TableUIStyle)
            m_iTableUIMode = value
        End Set
    End Property

    Public Property EnableCookies() As Boolean
        Get
            Return m_bEnableCookies
        End Get
        Set(ByVal value As Boolean)
            m_bEnableCookies = value
        End Set
    End Property
#End Region

#Region "Public Functions"

    Public Sub New()
        Try
            ' Reads the body of the current request, so this must be created while a request
            ' is being served. Any inline schema is ignored and the tables are inferred from the XML itself.
            m_oDataSet.ReadXml(HttpContext.Current.Request.InputStream, XmlReadMode.InferSchema)
            ' With no table in the body, every property keeps its default value and no input
            ' parameter is stored.
            If m_oDataSet.Tables.Count <> 0 Then
                Using dt As DataTable = m_oDataSet.Tables(0)
                    ' Only the first row of the first table is read, and its first six items are
                    ' mapped by position: display row, start row, end row, fixed column count, UI
                    ' style and cookie flag. A missing row or item throws, and the Catch below
                    ' logs and rethrows it.
                    Me.DisplayRow = dt.Rows(0).Item(0)
                    Me.StartRow = dt.Rows(0).Item(1)
                    Me.EndRow = dt.Rows(0).Item(2)
                    Me.FixedColNum = dt.Rows(0).Item(3)
                    Me.TableUIMode = CType(dt.Rows(0).Item(4), Tbl.TableUIStyle)
                    Me.EnableCookies = CBool(dt.Rows(0).Item(5))
                End Using

                ' The fourth table is optional; each row gives a key in item 0 and a value in item
                ' 1. A repeated key makes Hashtable.Add throw, ending construction with the
                ' wrapped exception.
                If (m_oDataSet.Tables.Count > 3) Then
                    Using dt As DataTable = m_oDataSet.Tables(3)
                        For Each Row As DataRow In dt.Rows
                            m_htInputParam.Add(Row.Item(0), Row.Item(1))
                        Next
                    End Using
                End If
            End If
        Catch ex As Exception
            ' The error is logged before wrapping; the new message carries the constructor prefix
            ' and keeps the original as InnerException.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.eTbl, EventLogEntryType.Error, ex)
            'Bubble up any exception to the upper layer to handle 
            Throw New Exception("eTblBuffer:New>" & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Implements IDisposable.
    ''' Do not make this method Overridable (virtual in C#).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Create XML for Fixed Column, Main Table, Column Header and Corner Table
    ''' </summary>
    ''' <param name="oRes">HttpResponse</param>
    ''' <param name="oTbl">eTbl</param>
    ''' <param name="bByPassCreateColumn">When True, the columns are not rebuilt from the buffer.</param>
    Public Sub GenerateXML(ByRef oRes As HttpResponse, ByVal oTbl As eTbl, Optional ByVal bByPassCreateColumn As Boolean = False, Optional ByVal bByHorizontalPaging As Boolean = False)

        Dim sbMsg As New System.Text.StringBuilder(32767)
        Dim strError As String = String.Empty

        ' The settings read by the constructor are pushed onto the table here, before
        ' CallRenderTbl below uses them.
        oTbl.TableUIMode = Me.TableUIMode
        oTbl.LoadData = True
        oTbl.FixedColCount = Me.FixedColNum
        oTbl.EnableCookies = Me.EnableCookies
        ' A lang query-string value takes precedence; the browser's Accept-Language header is used
        ' only when it is missing or empty.
        If String.IsNullOrEmpty(HttpContext.Current.Request.QueryString.Item("lang")) Then
            oTbl.AcceptLanguage = HttpContext.Current.Request.ServerVariables("HTTP_ACCEPT_LANGUAGE")
        Else
            oTbl.AcceptLanguage = HttpContext.Current.Request.QueryString.Item("lang")
        End If
        ' Rebuilding clears the header rows and adds one column per row of the second table. Item
        ' 0 is passed as both of the first two constructor arguments, item 1 is the type code,
        ' items 2 to 4 set the alignments and display mode, and item 5 is the width in pixels.
        If Not bByPassCreateColumn Then
            oTbl.Header.Rows.Clear()
            Using dt As DataTable = m_oDataSet.Tables(1)
                For Each Row As DataRow In dt.Rows
                    Dim oCol As eTblColumn = oTbl.AddColumn(New eTblColumn(Row.Item(0).ToString, Row.Item(0).ToString, MapColumnDataType(CStr(Row.Item(1))), New Unit(CInt(Row.Item(5)), UnitType.Pixel)))
                    oCol.HorizontalAlign = Row.Item(2)
                    oCol.BodyHorizontalAlign = Row.Item(3)
                    oCol.DisplayMode = Row.Item(4)
                Next
            End Using
        End If
        ' The third table's first row supplies ResizeCK, HideCK, SortCK and ReorderCK; it is read
        ' even when column rebuilding is bypassed.
        Using dt As DataTable = m_oDataSet.Tables(2)
            oTbl.ResizeCK = CStr(dt.Rows(0).Item(0))
            oTbl.HideCK = CStr(dt.Rows(0).Item(1))
            oTbl.SortCK = CStr(dt.Rows(0).Item(2))
            oTbl.ReorderCK = CStr(dt.Rows(0).Item(3))
        End Using

        ' This runs after FixedColCount was copied from the buffer, so horizontal paging renders
        ' with zero fixed columns whatever value was posted.
        If bByHorizontalPaging Then
            oTbl.FixedColCount = 0
        End If

        strError = oTbl.CallRenderTbl()
        ' An empty string from CallRenderTbl means success; any other text is sent to the client
        ' as the error description.
        If strError = String.Empty Then
            oRes.ContentType = "text/xml"
            oRes.Clear()
            With sbMsg
                .Append("<root>")
                .Append("<error><errNum>0</errNum><errDesc></errDesc></error>")
                ' Each HTML fragment is wrapped in CDATA so its markup is not parsed as XML, and
                ' errNum 0 marks success.
                .AppendFormat("<fixedCol><![CDATA[{0}]]></fixedCol>", oTbl.FixedColHTML)
                .AppendFormat("<main><![CDATA[{0}]]></main>", oTbl.MainHTML)
                .AppendFormat("<emptyCol><![CDATA[{0}]]></emptyCol>", oTbl.EmptyColHTML)
                .AppendFormat("<corner><![CDATA[{0}]]></corner>", oTbl.CornerHTML)
                .AppendFormat("<header><![CDATA[{0}]]></header>", oTbl.HeaderHTML)

                If Not IsNothing(oTbl.JsProperties("NumOfFP")) Then
                    .AppendFormat("<NumOfFP>{0}</NumOfFP>", oTbl.JsProperties("NumOfFP").ToString())
                End If
                .Append("</root>")
            End With
            oRes.Write(sbMsg.ToString)
        Else
            ReturnError(oRes, strError)

        End If
    End Sub

    ''' <summary>
    ''' A key that was not posted yields Nothing.
    ''' </summary>
    Public Function GetInputParamValue(ByVal strKey As String) As String
        Return CStr(m_htInputParam.Item(strKey))
    End Function

    ''' <summary>
    ''' Writes errNum -1 with the HTML-encoded message, then calls End, which stops further
    ''' processing of the request; an error path in GenerateXML therefore finishes the response
    ''' here.
    ''' </summary>
    Sub ReturnError(ByRef oRes As System.Web.HttpResponse, ByVal strErrMsg As String)

        Dim sbMsg As New Text.StringBuilder(32767)

        oRes.ContentType = "text/xml"
        oRes.Clear()
        With sbMsg
            .Append("<root>")
            .AppendFormat("<error><errNum>-1</errNum><errDesc>{0}</errDesc></error>", HttpUtility.HtmlEncode(strErrMsg))
            .Append("</root>")
        End With
        oRes.Write(sbMsg.ToString)
        oRes.End()

    End Sub
#End Region

#Region "Private Functions"
    ' Protected implementation of Dispose pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes later calls do nothing further; the DataSet is released only when
        ' disposing is True.
        If Not Me.disposed Then
            If disposing Then
                ' Dispose managed resources.
                If m_oDataSet IsNot Nothing Then
                    m_oDataSet.Dispose()
                    m_oDataSet = Nothing
                End If
            End If
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' Maps the numeric type code posted for a column. For example, "3" gives colNumber, while an
    ''' unknown code such as "7" falls back to colString.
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

#End Region

End Class

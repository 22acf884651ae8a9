Imports System.Web
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO

Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions

''' <summary>
''' MultiColumnDropdownData is a helper class to facilitate generating the XML needed to 
''' return data to the MultiColumnDropdown control
''' 
''' Typical usage:
''' 1: Instantiate object.  The input stream will be read upon initial instantiation
''' 2: GetInputParamValue may be used to retrieve user parameters passed in by the client for 
'''    use in returning data.
''' 3: Use a DataSet to retrieve data.  Place it into the DataSource property of the object
''' 4: Call GenerateXML to write the response.
''' </summary>
''' <remarks></remarks>
Public Class MultiColumnDropdownData

    ''' <summary>
    ''' Enumeration used for column types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum columnType
        ''' <summary>
        ''' These numbers are written to the client as the column's type element. Changing them
        ''' changes what the client receives.
        ''' </summary>
        Id = 0
        Attribute = 1
        Display = 2
        Selected = 3
        CheckIcon = 4
    End Enum

    ''' <summary>
    ''' Sort types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum sortType
        ''' <summary>
        ''' There are no explicit values, so the codes are 0 to 4 in declaration order and are
        ''' sent as sorttype. Inserting or reordering members shifts the codes.
        ''' </summary>
        stringType
        numberType
        DateType
        BooleanType
        DateTimeType
    End Enum

    ''' <summary>
    ''' Column class
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Column

        ''' <summary>
        ''' Stored as Integer, and the typed properties cast to and from the enums. New columns
        ''' default to Display and stringType.
        ''' </summary>
        Private _iType As Integer
        Private _iSortType As Integer
        Private _sName As String
        Private _sTitle As String

        Public Sub New()
            _iType = columnType.Display
            _iSortType = sortType.stringType
        End Sub

        Public Property Type() As columnType
            Get
                Return CType(_iType, columnType)
            End Get
            Set(ByVal value As columnType)
                _iType = value
            End Set
        End Property

        Public Property SortType() As sortType
            Get
                Return CType(_iSortType, sortType)
            End Get
            Set(ByVal value As sortType)
                _iSortType = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _sName
            End Get
            Set(ByVal value As String)
                _sName = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _sTitle
            End Get
            Set(ByVal value As String)
                _sTitle = value
            End Set
        End Property


    End Class

    Private _DataSource As DataSet
    Private _arrColumns As New ArrayList

    Private _htInputParam As New Hashtable()
    Private OutputParam As New Hashtable()

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks>Will automatically parse input params, if any are supplied</remarks>
    Public Sub New()

        ' Any failure ends parsing without an error reaching the caller: an empty or non-XML
        ' body, a first table with fewer than two columns, or a repeated key. Parameters read
        ' before the failure are kept.
        Try

            Using ds As New DataSet
                ' With InferSchema, each repeated element becomes a row. Column 0 gives the
                ' parameter name and column 1 its value, by position rather than by name.
                ds.ReadXml(HttpContext.Current.Request.InputStream, XmlReadMode.InferSchema)
                If (ds.Tables.Count > 0) Then
                    Dim dr As DataRow
                    For Each dr In ds.Tables(0).Rows
                        _htInputParam.Add(dr(0), dr(1))
                    Next

                End If
            End Using


        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' DataSource property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The DataSet is disposed once the XML has been generated</remarks>
    Public Property DataSource() As DataSet
        Get
            Return _DataSource
        End Get
        Set(ByVal value As DataSet)
            _DataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves input parameters from the client
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns>Value of parameter key</returns>
    ''' <remarks>May be used to retrieve search criteria, etc</remarks>
    Public Function GetInputParamValue(ByVal strKey As String) As String
        ' An unknown key returns Nothing.
        Return CStr(_htInputParam.Item(strKey))
    End Function
    ''' <summary>
    ''' Adds output parameters to the response.  Basically, the way that you return 
    ''' an ID and a name to go back into controls.
    ''' </summary>
    ''' <param name="strName"></param>
    ''' <param name="strValue"></param>
    ''' <remarks></remarks>
    Public Sub AddOutputParam(ByVal strName As String, ByVal strValue As String)
        ' A string compared with = Nothing is True for both Nothing and "", so either is
        ' stored as "". This also keeps ToString in GenerateXML from failing.
        If strValue = Nothing Then
            strValue = ""
        End If
        ' Hashtable.Add throws ArgumentException if the same name is added twice.
        OutputParam.Add(strName, strValue)
    End Sub

    ''' <summary>
    ''' Adds a column definition to the data set
    ''' </summary>
    ''' <param name="oColumn">A Column class object</param>
    ''' <remarks></remarks>
    Public Sub AddColumn(ByVal oColumn As Column)
        _arrColumns.Add(oColumn)
    End Sub

    ''' <summary>
    ''' GenerateXML is used to generate a valid XML response stream for the client-side caller to consume
    ''' </summary>
    ''' <remarks>
    ''' The sequence of operation of the GenerateXML method is as follows:
    ''' 1. Set the response's content-type to "text/xml"
    ''' 2. Add an "error" element to the root element with an errNum of 0
    ''' 3. Add the "columns" element with the column definitions
    ''' 4. Add the XML of the DataSet, if any, and dispose the DataSet
    ''' 5. Add the "outputparams" element and write the root element to the response
    ''' 
    ''' If an exception occurs during the operation, execution is suspended and the ReturnError method is
    ''' called.
    '''</remarks>
    Public Sub GenerateXML()
        Dim response As HttpResponse = HttpContext.Current.Response
        Dim strKey As String = String.Empty

        Dim dsDoc As New XDocument
        Dim rootElement As New XElement("root")
        Dim columnsElement As XElement = Nothing

        Dim writeSetting = New Xml.XmlWriterSettings()
        writeSetting.OmitXmlDeclaration = True

        response.ContentType = "text/xml"

        Try

            ' add the root element with no error and the columns element
            rootElement.Add(New XElement("error", New XElement("errNum", 0), New XElement("errDesc")))

            columnsElement = New XElement("columns")
            For Each oColumn As Column In _arrColumns
                columnsElement.Add(New XElement("column", New XElement("type", Convert.ToInt32(oColumn.Type)), New XElement("sorttype", Convert.ToInt32(oColumn.SortType)), New XElement("name", oColumn.Name), New XElement("title", oColumn.Title)))
            Next
            rootElement.Add(columnsElement)

            ' add the data
            If Not DataSource Is Nothing Then
                ' The Using must end before dsDoc is read, because the document is filled in
                ' when the writer closes.
                Using dsdr As XmlWriter = dsDoc.CreateWriter
                    DataSource.WriteXml(dsdr, XmlWriteMode.IgnoreSchema)
                End Using
                ' Dispose
                DataSource.Dispose()

                ' Only leaf elements are changed, because setting Value on an element replaces
                ' all of its child nodes.
                For Each xr As XElement In dsDoc.Descendants
                    If Not xr.HasElements Then
                        xr.Value = xr.Value.Sanitize(False)
                    End If
                Next

                rootElement.Add(dsDoc.Elements)

            Else
                ' With no DataSource, an empty table element takes the data position between
                ' columns and outputparams.
                rootElement.Add(New XElement("table"))
            End If

            'Add other params that your would like to return to the client
            columnsElement = New XElement("outputparams")

            For Each strKey In OutputParam.Keys
                columnsElement.Add(New XElement("outputparam", New XElement("name", strKey), New XElement("value", OutputParam.Item(strKey).ToString)))
            Next

            rootElement.Add(columnsElement)

            ' The whole document is built in memory first, so nothing is written by this
            ' method until every step above has succeeded. The output has no XML declaration.
            Using xmlWrite As XmlWriter = XmlWriter.Create(response.Output, writeSetting)
                rootElement.Save(xmlWrite)
            End Using


        Catch ex As Exception
            ' On any exception the client gets errNum -1 with the exception message instead of
            ' the data.
            ReturnError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ReturnError is used to generate a valid XML response stream for the client-side caller to use
    ''' in the case of a failure or exception
    ''' </summary>
    ''' <param name="ex">Exception object as caught by the caller</param>
    ''' <remarks>
    ''' The sequence of operation of the ReturnError method is as follows:
    ''' 1. Set the response's content-type to "text/xml"
    ''' 2. Build the root element with an "error" element whose errNum is -1 and errDesc is ex.Message
    ''' 3. Add an empty "columns" element
    ''' 4. Remove all previously-added text from the Response's buffer
    ''' 5. Write the root element to the response
    ''' 
    ''' Note that the cleanup/removal operation of all previously-added text is necessary in case text has been
    ''' written to the response stream prior to the exception occuring.
    ''' The Clear() method call performs this removal operation.
    ''' </remarks>
    Public Sub ReturnError(ByVal ex As Exception)
        Dim response As HttpResponse = HttpContext.Current.Response

        Dim writeSetting = New Xml.XmlWriterSettings()
        Dim xmlErrResponse As XElement = Nothing
        writeSetting.OmitXmlDeclaration = True

        response.ContentType = "text/xml"
        ' errDesc carries ex.Message to the client as it stands.
        xmlErrResponse = New XElement("root", New XElement("error", New XElement("errNum", -1), New XElement("errDesc", ex.Message)), New XElement("columns"))

        ' in case we already wrote some output to the client
        response.Clear()
        Using xmlErr As XmlWriter = XmlWriter.Create(response.Output, writeSetting)
            xmlErrResponse.Save(xmlErr)
        End Using
    End Sub

End Class

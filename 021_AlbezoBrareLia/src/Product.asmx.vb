' Exposes product data as ASMX web methods. Nearly every method follows the same steps: create an
' ApiProduct (or ApiLookup), give it the connection from getConnection, call the business method
' of the same name, and wrap the result in a WSReturnBase-derived envelope whose WSException
' carries the error code and log entries. Errors are handled in two ways. Most methods build a
' fresh WSException per call and borrow only LogLevel from the shared mWSEx field. The others
' record everything on mWSEx and copy it onto the envelope in Finally. AddTeamMember and
' AddProdPrice only edit arrays on the product object the client sends, and GetProductByName
' chains GetProductIdByName into GetProductById.
Option Strict Off
Imports System.Web.Services
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.Utility

''' <summary>
''' The Namespace argument qualifies the XML element names in the SOAP messages and the generated
''' WSDL, so changing it breaks client proxies already built against the service.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://services.example/service/BrareLia/Product")> _
Public Class Product
    Inherits Albezo.BrareLia.WSBase

#Region " Web Services Designer Generated Components "

    ''' <summary>
    ''' Designer constructor. InitializeComponent only creates the components container, and any
    ''' extra setup belongs after that call.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call
    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Disposes the designer container only when disposing is True, meaning it was called through
    ''' Dispose rather than from a finalizer. The base class is disposed last on both paths.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This method is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " WebService Design Block Helper Functions "

#End Region

#Region " Enumeration "

#End Region

#Region " Web Methods "

    ''' <param name="sName">Name of the Product</param>
    ''' <summary>Return Product Guid of a particular Name</summary>
    ''' Sample:
    ''' <code>
    '''     Dim service As New Product
    '''     Dim s As WSString = service.GetProductIdByName("MAR")
    '''     Console.WriteLine(s.value) 
    ''' </code>
    <WebMethod()> _
    Public Function GetProductIdByName(ByVal sName As String) As WSString

        ' Uses the shared mWSEx rather than a per-call exception object. SetSource stamps the log
        ' with this frame, and everything logged or caught below builds up on mWSEx until Finally
        ' copies it onto ret.
        mWSEx.SetSource(New StackFrame())
        Dim oProd As CysaLia.ApiProduct

        Dim ret As New WSString
        Try
            ' This overload of SetLogs takes the value first and its label second, unlike the
            ' per-call methods below, which build "P1=" strings.
            mWSEx.SetLogs(CPLogLevelType.Initial, sName, "sName:")
            If Len(sName) = 0 Then
                ret.value = ""
            End If
            ' The connection is assigned before any business call. Every ApiProduct query in this
            ' class follows this order: create the object, set CPConnection, then call the method.
            oProd = New CysaLia.ApiProduct
            oProd.CPConnection = Me.getConnection
            ret.value = oProd.GetProductIdByName(sName)
            ' An empty lookup result is replaced by CPValues.EMPTY_GUID, so when no product
            ' matches, callers such as GetProductByName receive a GUID-shaped value instead of an
            ' empty string.
            If ret.value = "" Then ret.value = CPValues.EMPTY_GUID
            ' Errors that ApiProduct records on its own CPException without throwing are copied to
            ' mWSEx, so they reach the client by the same route as caught exceptions.
            mWSEx.CopyError(oProd.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            oProd = Nothing
            ' Runs on every path, whether success, business error or exception, so the envelope
            ' always carries the merged error state and the log is always flushed.
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ret
    End Function


    ''' <param name="sProductId">Product Guid</param>
    ''' <param name="sProdCatId">Product Category Guid</param>
    ''' <summary>Return Product Team of a particular product Guid and Product Category Guid</summary>
    ''' Sample:
    ''' <code>
    '''     Dim service As New Product
    '''     Dim s As WSDataSet = service.GetProductTeam("{12300000-0000-0000-0000-000000000450}", "{12302000-0000-0000-0000-000000000005}")
    '''     Dim ds As DataSet = s.value
    '''     If Not IsNothing(ds) Then
    '''         If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
    '''             Dim r As DataRow    
    '''             Console.WriteLine(r.Item(0)) 
    ''' </code>
    <WebMethod()> _
    Public Function GetProductTeam(ByVal sProductId As String, ByVal sProdCatId As String) As WSDataSet
        ' Per-call pattern: ret gets its own WSException built from a StackFrame(True), which
        ' captures file and line information when symbols exist. The shared mWSEx contributes only
        ' its LogLevel, and only when that level is positive.
        Dim ret As New WSDataSet
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        ' LogLevel thresholds used throughout the class: above 2 logs the raw inputs, above 3 also
        ' logs the serialized result, and above 0 writes the log at the end. At level 3, for
        ' example, the "P1=" and "P2=" entries are written but the DataSet XML is not.
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProductId)
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sProdCatId)
        End If

        ' Both ids are normalized by ValidatedId after the raw values are logged. An empty result
        ' after normalization is treated as missing or invalid.
        sProductId = COMUtility.ValidatedId(sProductId)
        sProdCatId = COMUtility.ValidatedId(sProdCatId)

        ' Or evaluates both Len calls, which is harmless because Len of Nothing is 0. The early
        ' return leaves ret.value as Nothing, with only the parameter error set.
        If Len(sProductId) = 0 Or Len(sProdCatId) = 0 Then
            ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter)
            Return ret
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ' The result is classified in three ways: Nothing gives -1; a DataSet with no tables,
            ' or with an empty first table, gives -10; anything else becomes ret.value. A DataSet
            ' with one zero-row table, for example, gets -10 and ret.value stays Nothing. Only the
            ' first table's rows are checked.
            ds = oCPProd.GetProductTeam(sProductId, sProdCatId)
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
                ' Success is set explicitly to 0 after the DataSet is attached, so the envelope
                ' reports a clean result.
                ret.WSException.SetError(0)
            End If
        Catch ex As Exception
            ' Exceptions are turned into the envelope's error and never rethrown, so a SOAP client
            ' gets a normal response carrying an error code rather than a fault.
            ret.WSException.CopyError(ex)
        Finally
        End Try
        ' Sits outside the Try, so the log is written after success, a classified error or a
        ' caught exception. Only the early parameter-failure return skips it.
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    ''' <param name="sProductId">Product Guid</param>
    ''' <param name="sProdCatId">Product Category Guid</param>
    ''' <param name="sLang">Language</param>
    ''' <summary>Return Product Price of a particular product Guid and Product Category Guid</summary>
    ''' Sample:
    ''' <code>
    '''     Dim service As New Product
    '''     Dim s As WSDataSet = service.GetProductPrice("{12300000-0000-0000-0000-000000000450}", "{12302000-0000-0000-0000-000000000005}", "ENU")
    '''     Dim ds As DataSet = s.value
    '''     If Not IsNothing(ds) Then
    '''         If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
    '''             Dim r As DataRow    
    '''             Console.WriteLine(r.Item(0)) 
    ''' </code>
    <WebMethod()> _
    Public Function GetProductPrice(ByVal sProductId As String, ByVal sProdCatId As String, ByVal sLang As String) As WSDataSet
        ' Same per-call flow as GetProductTeam, with a language code as the third argument to
        ' ApiProduct.GetProductPrice.
        Dim ret As New WSDataSet
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProductId)
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sProdCatId)
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sLang)
        End If


        sProductId = COMUtility.ValidatedId(sProductId)
        sProdCatId = COMUtility.ValidatedId(sProdCatId)

        ' sLang is only checked for being empty and is not run through ValidatedId, since it is
        ' passed on as given rather than as an id.
        If Len(sProductId) = 0 Or Len(sProdCatId) = 0 Or Len(sLang) = 0 Then
            ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter)
            Return ret
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ' The result is classified exactly as in GetProductTeam: Nothing gives -1, no rows in
            ' the first table gives -10, and otherwise the DataSet is returned.
            ds = oCPProd.GetProductPrice(sProductId, sProdCatId, sLang)
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    ''' <summary>Return a Product Team's Prefered Resource List</summary>
    ''' <remarks></remarks>
    ''' <exclude /> 
    <WebMethod()> _
    Public Function GetPrefRes() As WSDataSet
        ' Takes no parameters, so there is no input logging or validation. The result from
        ' ApiProduct.GetPrefRes is classified with the same -1 / -10 / success rules as
        ' GetProductTeam.
        Dim ret As New WSDataSet
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel
        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ds = oCPProd.GetPrefRes()
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
                ret.WSException.SetError(0)
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function GetProductByName(ByVal sProductName As String) As WSProduct
        ' Resolves the name in two web-method calls: GetProductIdByName first, then GetProductById
        ' with the resulting id. Each inner call writes its own log, in addition to this method's
        ' log.
        Dim ret As New WSProduct
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing

        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProductName)
        End If

        ' An empty name is rejected with -1 rather than Missing_Invalid_Parameter, before any
        ' lookup runs.
        If Len(sProductName) = 0 Then
            ret.WSException.SetError(-1)
            Return ret
        End If

        Try
            ' When the name lookup succeeds, ret is replaced wholesale by the GetProductById result;
            ' when it fails, ret takes the lookup's exception object. Either way the exception object
            ' and the P1 log entry set up above are dropped.
            Dim idRet As WSString = Me.GetProductIdByName(sProductName)
            If idRet.WSException.HaveErrors Then
                ret.WSException = idRet.WSException
            Else
                ' GetProductById repeats its own id validation and connection setup, so an id that
                ' fails ValidatedId comes back with its Missing_Invalid_Parameter error and the
                ' "ProductId" context.
                ret = Me.GetProductById(idRet.value)
            End If
            ' Checks the LogLevel of whichever exception object ret holds after the branch above,
            ' not the one created at the top of the method.
            If ret.WSException.LogLevel > 3 Then
                ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
            End If
        Catch ex As Exception
            ' An exception whose Message is exactly "-11" becomes error code -11, logging the
            ' current value first at level above 3. Any other exception is copied through
            ' CopyError with its own details.
            If ex.Message = "-11" Then
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
                ret.WSException.SetError(-11)
            Else
                ret.WSException.CopyError(ex)
            End If
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    ''' <param name="sProductId">ProductId Guid</param>
    ''' <summary>Returns a Product details by specifying the Product Guid</summary>
    ''' <remarks>
    ''' The following parameter is required to call the webservice.
    ''' Parameter(s)
    ''' productId - Product Guid.
    ''' </remarks>
    ''' Sample:
    ''' <code>
    '''     Dim service As New Product
    '''     Dim prd As Product.WSProduct = service.GetProductById("{12340200-0000-0000-0000-000000000005}")
    '''     Dim sprd As CysaLia.ApiProduct = prd.value
    ''' </code>
    <WebMethod()> _
    Public Function GetProductById(ByVal sProductId As String) As WSProduct


        ' Returns a full ApiProduct object rather than a DataSet, wrapped in WSProduct so that
        ' SOAP serializes the product's public members as the response value.
        Dim ret As New WSProduct
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing

        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProductId)
        End If


        ' The id is validated after the raw value is logged. The "ProductId" argument is added to
        ' the error so the client can tell which parameter failed.
        sProductId = COMUtility.ValidatedId(sProductId)
        If Len(sProductId) = 0 Then
            ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "ProductId")
            Return ret
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ' There are no DataSet table checks here: Nothing from the business layer gives -10,
            ' and any object counts as found.
            ret.value = oCPProd.GetProductById(sProductId)
            If Not IsNothing(ret.value) Then
                If ret.WSException.LogLevel > 3 Then
                    ' Serializes the whole envelope ret, not just ret.value as the DataSet methods
                    ' do, so the logged XML also includes the exception object.
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret))
                End If
            Else
                ret.WSException.SetError(-10)
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
            ' Clears only this local reference to the business object; ret.value keeps the
            ' returned product.
            oCPProd = Nothing
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function GetProducts(ByVal sCatId As String, ByVal sStatus As String) As WSDataSet
        ' Follows the per-call flow, but sCatId and sStatus are passed to ApiProduct.GetProducts
        ' exactly as given, with no ValidatedId or length check, so empty strings reach the
        ' business layer.
        Dim ret As New WSDataSet
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sCatId)
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sStatus)
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ' The result is classified as in GetProductTeam, except that success sets no explicit
            ' 0 error code.
            ds = oCPProd.GetProducts(sCatId, sStatus)
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function GetProductCategories() As WSDataSet
        ' A parameterless list query using the standard per-call flow: Nothing gives -1, an empty
        ' first table gives -10, and otherwise the DataSet is returned.
        Dim ret As New WSDataSet
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ds = oCPProd.GetProductCategories()
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function GetProductStatus() As WSDataSet
        ' Same flow as GetProductCategories. At log level above 2 it records a fixed "No parameter
        ' defined" entry, so the log still shows an initial line for the call.
        Dim ret As New WSDataSet
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel
        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "No parameter defined")
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ds = oCPProd.GetProductStatus()
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds
                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function GetProductCurrency(ByVal sLang As String) As WSDataSet
        ' Returns currency rows for one language and rejects an empty language code before
        ' getConnection is called.
        Dim ret As New WSDataSet

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing

        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sLang)
        End If

        ' Uses -1 for an empty language rather than Missing_Invalid_Parameter, matching
        ' GetProductByName's handling of an empty name.
        If Len(sLang) = 0 Then
            ret.WSException.SetError(-1)
            Return ret
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet

        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ' The same -1 / -10 / success classification as the other DataSet queries applies to
            ' ApiProduct.GetProductCurrency.
            ds = oCPProd.GetProductCurrency(sLang)
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds

                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function GetResource() As WSDataSet
        ' A parameterless query with the same flow and fixed "No parameter defined" log line as
        ' GetProductStatus, calling ApiProduct.GetResource.
        Dim ret As New WSDataSet

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel
        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "No parameter defined")
        End If

        Dim oCPProd As CysaLia.ApiProduct
        Dim ds As DataSet
        Try
            oCPProd = New CysaLia.ApiProduct
            oCPProd.CPConnection = Me.getConnection
            ds = oCPProd.GetResource()
            If IsNothing(ds) Then
                ret.WSException.SetError(-1)
            ElseIf ds.Tables.Count <= 0 OrElse ds.Tables(0).Rows.Count <= 0 Then
                ret.WSException.SetError(-10)
            Else
                ret.value = ds

                If ret.WSException.LogLevel > 3 Then
                    ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret.value))
                End If
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
       Public Function CreateProduct(ByVal oCPProd As CysaLia.ApiProduct, ByRef vProductId As String) As WSInt32
        ' Saves a product sent by the client through a second ApiProduct that holds the
        ' connection. The incoming object is only data and never gets a connection itself.
        Dim ret As New WSInt32

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel
        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & vbCrLf & WSException.SerializeToXML(oCPProd))
        End If

        ' A missing product is reported twice: ret.value is -1 and the error code is -1, so
        ' clients checking either one see the failure.
        If IsNothing(oCPProd) Then
            ret.value = -1
            ret.WSException.SetError(-1)
            Return ret
        End If


        Dim vbl As Integer
        Try
            Dim oCPProduct As New CysaLia.ApiProduct
            oCPProduct.CPConnection = Me.getConnection
            ' ASMX sends ByRef parameters back in the response message, so whatever CreateProduct
            ' leaves in vProductId reaches the client along with the result code.
            vbl = oCPProduct.CreateProduct(oCPProd, vProductId)
            ret.value = vbl

            ' The business return value doubles as the error code: 0 means success, and any other
            ' value is passed to SetError unchanged. A return of 5, for example, gives ret.value 5
            ' and error 5.
            If vbl <> 0 Then
                ret.WSException.SetError(vbl)
            End If
            If ret.WSException.LogLevel > 3 Then
                ret.WSException.SetLogs(CPLogLevelType.UserDefined, ret.value.ToString)
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
            ' Logging and the function result are handled in Finally, so both happen even when
            ' CreateProduct throws.
            If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
            CreateProduct = ret
        End Try
    End Function

    <WebMethod()> _
      Public Function UpdateProduct(ByRef oCPProd As CysaLia.ApiProduct) As WSInt32
        ' Same create/update flow as CreateProduct. Because oCPProd is ByRef, any changes
        ' UpdateProduct makes to the object are serialized back to the client.
        Dim ret As New WSInt32


        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing

        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel
        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & vbCrLf & WSException.SerializeToXML(oCPProd))
        End If

        If IsNothing(oCPProd) Then
            ret.value = -1
            ret.WSException.SetError(-1)
            Return ret
        End If

        Dim vbl As Integer
        Try
            Dim oCPProduct As New CysaLia.ApiProduct
            oCPProduct.CPConnection = Me.getConnection
            ' The integer result is handled as in CreateProduct: nonzero values become the error
            ' code unchanged.
            vbl = oCPProduct.UpdateProduct(oCPProd)
            ret.value = vbl


            If vbl <> 0 Then
                ret.WSException.SetError(vbl)
            End If
            If ret.WSException.LogLevel > 3 Then
                ret.WSException.SetLogs(CPLogLevelType.UserDefined, ret.value.ToString)
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function DeleteProduct(ByVal sProductId As String _
                                    , ByVal sProdCatId As String) As WSInt32
        ' Deletes by product and category id through the business layer, using the same integer
        ' result convention as CreateProduct.
        Dim ret As New WSInt32

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProductId)
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProdCatId)
        End If


        ' Both ids must survive ValidatedId. On failure the error code is written to both
        ' ret.value and the error so the integer result never reads as success.
        sProductId = COMUtility.ValidatedId(sProductId)
        sProdCatId = COMUtility.ValidatedId(sProdCatId)

        If Len(sProductId) = 0 Or Len(sProdCatId) = 0 Then
            ret.value = ErrorNumber.Missing_Invalid_Parameter
            ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter)
            Return ret
        End If

        Dim vbl As Integer

        Try
            Dim oCPProduct As New CysaLia.ApiProduct
            oCPProduct.CPConnection = Me.getConnection
            vbl = oCPProduct.DeleteProduct(sProductId, sProdCatId)
            ret.value = vbl

            If vbl <> 0 Then
                ret.WSException.SetError(vbl)
            End If
            If ret.WSException.LogLevel > 3 Then
                ret.WSException.SetLogs(CPLogLevelType.UserDefined, ret.value.ToString)
            End If
        Catch ex As Exception
            ret.WSException.CopyError(ex)
        Finally
        End Try
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
    Public Function AddTeamMember(ByRef oCPProd As CysaLia.ApiProduct, ByVal sResourceId As String) As WSBoolean
        ' Changes nothing through a connection: it only appends an ApiProductTeamMember to the
        ' DicTeam array on the object the client sent. Because oCPProd is ByRef, ASMX returns the
        ' edited object in the response.
        Dim oCPMember As New CysaLia.ApiProductTeamMember
        Dim ret As New WSBoolean

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        If ret.WSException.LogLevel > 2 Then
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & vbCrLf & WSException.SerializeToXML(oCPProd))
            ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sResourceId)
        End If

        ' The resource id is validated before the product is checked for Nothing, so a request
        ' missing both reports the ResourceId error.
        sResourceId = COMUtility.ValidatedId(sResourceId)
        If Len(sResourceId) = 0 Then
            ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "ResourceId")
            Return ret
        End If

        If IsNothing(oCPProd) Then
            ret.WSException.SetError(-1)
            Return ret
        End If

        ' The duplicate scan compares the normalized id with =, which is a binary, case-sensitive
        ' comparison since the file sets no Option Compare. The loop does not stop at the first
        ' match, but the outcome is the same.
        If Not (oCPProd.DicTeam Is Nothing) Then
            Dim i As Integer
            Dim blnFound As Boolean = False
            For i = 0 To UBound(oCPProd.DicTeam)
                If oCPProd.DicTeam(i).ResourceId = sResourceId Then
                    blnFound = True
                End If
            Next i
            ' When the id is already present, nothing is added, ret.value keeps its Boolean
            ' default of False, and no error code is set. Otherwise the array grows by one; two
            ' members at indexes 0 to 1 become three, with the new member at index 2.
            If Not blnFound Then
                oCPMember.ResourceId = sResourceId
                Dim curUBound As Integer = UBound(oCPProd.DicTeam)
                ReDim Preserve oCPProd.DicTeam(curUBound + 1)
                oCPProd.DicTeam(curUBound + 1) = oCPMember
                ret.value = True
            End If
        Else
            ' A product with no team yet gets a new one-element array holding only this member.
            oCPMember.ResourceId = sResourceId
            ReDim oCPProd.DicTeam(0)
            oCPProd.DicTeam(0) = oCPMember
            ret.value = True
        End If
        If ret.WSException.LogLevel > 3 Then
            ret.WSException.SetLogs(CPLogLevelType.UserDefined, ret.value.ToString)
        End If
        If ret.WSException.LogLevel > 0 Then ret.WSException.WriteLogs()
        Return ret
    End Function

    <WebMethod()> _
     Public Function DelTeamMember(ByVal sProdCatId As String, ByVal sProductId As String, ByVal sResourceId As String) As WSBoolean
        ' Validation errors are set directly on ret.WSException, while exceptions go to the shared
        ' mWSEx. A Return inside Try still runs Finally, so every path merges mWSEx into ret and
        ' writes mWSEx's log.
        Dim ret As New WSBoolean
        Dim oCPProd As New CysaLia.ApiProduct

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)

        Try
            mWSEx.SetSource(ws)
            ws = Nothing
            If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

            If ret.WSException.LogLevel > 2 Then
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProdCatId)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sProductId)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P3=" & sResourceId)
            End If


            ' Category and product ids are validated one at a time, each with its own name in the
            ' error, so the client learns which one failed first.
            sProdCatId = COMUtility.ValidatedId(sProdCatId)

            If Len(sProdCatId) = 0 Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "ProductCategoryId")
                Return ret
            End If

            sProductId = COMUtility.ValidatedId(sProductId)
            If Len(sProductId) = 0 Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "ProductId")
                Return ret
            End If

            ' The resource id is optional: an empty value passes through, while a non-empty value
            ' must satisfy IsValidId. It is not normalized with ValidatedId and reaches the
            ' business layer as sent.
            If Len(sResourceId) > 0 And Not COMUtility.IsValidId(sResourceId) Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "ResourceId")
                Return ret
            End If

            oCPProd.CPConnection = Me.getConnection
            ret.value = oCPProd.DelTeamMember(sProdCatId, sProductId, sResourceId)

            ' A False result from the business layer gets error -10 so the failure also shows in
            ' the exception object, not just in the Boolean.
            If Not (ret.value) Then
                ret.WSException.SetError(-10)
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' Any exception forces the result to False, whatever value DelTeamMember may have
            ' returned before the failure.
            ret.value = False
        Finally
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            DelTeamMember = ret
        End Try
    End Function

    <WebMethod()> _
    Public Function AddProdPrice(ByRef oCPProd As CysaLia.ApiProduct, ByVal sProdCurId As String, ByVal sCurCode As String, ByVal curPrice As Decimal) As WSBoolean
        ' Like AddTeamMember, this only edits the DicPrice array on the client's object and never
        ' uses a connection. ret starts as False and is assigned as the function result before
        ' Try, and Finally assigns it again on every path.
        Dim ret As WSBoolean
        Dim oProdCurrency As New CysaLia.ApiProductCurrency
        ret = New WSBoolean
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        Dim i As Integer = 0
        ret.value = False
        AddProdPrice = ret
        Try
            ret.WSException = New WSException(ws)
            ws = Nothing
            If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

            If ret.WSException.LogLevel > 2 Then
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & vbCrLf & WSException.SerializeToXML(oCPProd))
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sProdCurId)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P3=" & sCurCode)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P4=" & curPrice.ToString)
            End If


            ' The new currency code is trimmed and upper-cased so that comparisons below ignore
            ' padding and case. " eur ", for example, becomes "EUR" before it is matched against
            ' existing rows.
            sCurCode = Trim(sCurCode)
            If Len(sCurCode) = 0 Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "sCurCode is required.")
                Return ret
            End If
            sCurCode = sCurCode.ToUpper

            ' For each existing row, in order: reject a non-empty sProdCurId that is already
            ' present; require a non-blank CurCode; then reject the same currency code. Each row's
            ' CurCode is trimmed and upper-cased in place, and that change is returned to the
            ' client through ByRef even when a later row fails.
            If Not (oCPProd.DicPrice Is Nothing) Then
                Dim ubnd As Integer = UBound(oCPProd.DicPrice)
                For i = 0 To ubnd
                    'Check if this fd already exists:
                    If Len(sProdCurId) > 0 And oCPProd.DicPrice(i).ProdCurId = sProdCurId Then
                        ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "This sProdCurId already exists.")
                        ret.value = False
                        Return ret
                    End If
                    'Check CurCode:
                    oCPProd.DicPrice(i).CurCode = Trim(oCPProd.DicPrice(i).CurCode)
                    If oCPProd.DicPrice(i).CurCode.Length = 0 Then
                        ' The row number in the message is 1-based (i + 1). A blank code at index
                        ' 2, for example, is reported as row 3.
                        ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "CurCode is required for the DicPrice row " & i + 1)
                        ret.value = False
                        Return ret
                    End If
                    oCPProd.DicPrice(i).CurCode = oCPProd.DicPrice(i).CurCode.ToUpper
                    If oCPProd.DicPrice(i).CurCode = sCurCode Then
                        ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "Product price has already been specified for this sCurCode.")
                        ret.value = False
                        Return ret
                    End If
                Next i
                ' Reached only after every existing row passes the checks. The new price is
                ' appended at ubnd + 1, so an array with indexes 0 to 1 grows to 0 to 2.
                oProdCurrency.ProdCurId = sProdCurId
                oProdCurrency.CurCode = sCurCode
                oProdCurrency.Price = curPrice
                ReDim Preserve oCPProd.DicPrice(ubnd + 1)
                oCPProd.DicPrice(ubnd + 1) = oProdCurrency
                ret.value = True
                Return ret
            Else
                oProdCurrency.ProdCurId = sProdCurId
                oProdCurrency.CurCode = sCurCode
                oProdCurrency.Price = curPrice
                ' With no prices yet there is nothing to compare against, so the first price
                ' becomes a one-element array without the duplicate checks.
                ReDim oCPProd.DicPrice(0)
                oCPProd.DicPrice(0) = oProdCurrency
                ret.value = True
                Return ret
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ret.value = False
        Finally
            ' Exceptions recorded on mWSEx are copied onto ret before ret's own log is written, so
            ' the caller sees them alongside any validation error set directly on ret.
            ret.WSException.CopyError(mWSEx)
            ret.WSException.WriteLogs()
            AddProdPrice = ret
        End Try
    End Function

    <WebMethod()> _
     Public Function UpdProdPrice(ByVal sProdCurId As String, ByVal sCurCode As String, ByVal curPrice As Decimal) As WSBoolean
        ' Unlike AddProdPrice, this writes through the connection straight to the stored price
        ' identified by sProdCurId, using the business object only as a carrier for getConnection.
        Dim oCPProd As New CysaLia.ApiProduct
        Dim ret As New WSBoolean

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)

        Try
            ret.WSException = New WSException(ws)
            ws = Nothing
            If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

            If ret.WSException.LogLevel > 2 Then
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & sProdCurId)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sCurCode)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P3=" & curPrice.ToString)
            End If


            ' Only sProdCurId goes through ValidatedId. sCurCode is checked for being empty but
            ' passed on untrimmed and in its original case, unlike AddProdPrice.
            sProdCurId = COMUtility.ValidatedId(sProdCurId)

            If Len(sProdCurId) = 0 Or Len(sCurCode) = 0 Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter)
                Return ret
            End If

            oCPProd.CPConnection = Me.getConnection
            ' The business Boolean becomes ret.value directly. A False result sets no error code
            ' here, unlike DelProdPrice and DelTeamMember.
            ret.value = oCPProd.UpdProdPrice(sProdCurId, sCurCode, curPrice)

        Catch ex As Exception
            mWSEx.CopyError(ex)
            ret.value = False
        Finally
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            UpdProdPrice = ret
        End Try
    End Function

    <WebMethod()> _
     Public Function DelProdPrice(ByVal sProductId As String, ByVal sProdCurId As String) As WSBoolean
        Dim oCPProd As New CysaLia.ApiProduct
        Dim ret As New WSBoolean

        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        Dim bln As Boolean = False

        Try
            ret.WSException = New WSException(ws)
            ws = Nothing
            If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

            If ret.WSException.LogLevel > 2 Then
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P1=" & vbCrLf & sProductId)
                ret.WSException.SetLogs(CPLogLevelType.Initial, "P2=" & sProdCurId)
            End If


            ' Only the product id is validated. sProdCurId is passed to the business layer exactly
            ' as sent, including when it is empty.
            sProductId = COMUtility.ValidatedId(sProductId)

            If Len(sProductId) = 0 Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter)
                Return ret
            End If

            Dim oPrd As New CysaLia.ApiProduct
            oPrd.CPConnection = Me.getConnection
            ' A False result gets error -10, so the Boolean and the error code agree.
            bln = oPrd.DelProdPrice(sProductId, sProdCurId)
            ret.value = bln
            If Not (bln) Then
                ret.WSException.SetError(-10)
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
            ret.value = False
        Finally
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            DelProdPrice = ret
        End Try
    End Function

    <WebMethod()> _
       Public Function GetProdTeam(ByVal oCPProd As CysaLia.ApiProduct) As WSDataSet
        ' Takes a whole product object and queries its team by the object's ProductId and
        ' ProductCategoryId. The ids are not run through ValidatedId, and the returned DataSet is
        ' not classified, so success is reported even when the DataSet is Nothing.
        Dim ret As New WSDataSet
        Dim oPrd As New CysaLia.ApiProduct
        Dim ws As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(ws)
        ws = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel

        Try
            If oCPProd Is Nothing Then
                ret.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "")
                Return ret
            End If

            oPrd.CPConnection = Me.getConnection
            ' The query runs on a separate ApiProduct that holds the connection; the client's
            ' object supplies only the two ids.
            ret.value = oPrd.GetProductTeam(oCPProd.ProductId, oCPProd.ProductCategoryId)
            If ret.WSException.LogLevel > 3 Then
                ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret))
            End If
            ret.WSException.SetError(0)
            If ret.WSException.LogLevel > 0 Then
                ret.WSException.WriteLogs()
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetProdTeam = ret
        End Try
    End Function

    <WebMethod()> _
    Public Function GetProdCur(ByVal sLang As String) As WSDataSet
        ' Returns the same query as GetProductCurrency, but without the empty-language check or
        ' the -1 / -10 classification. Any result, including Nothing, is reported with error 0.
        Dim trc As New CysaLia.ApiProduct
        Dim ret As New WSDataSet

        Dim s As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(True)
        ret.WSException = New WSException(s)
        s = Nothing
        If mWSEx.LogLevel > 0 Then ret.WSException.LogLevel = mWSEx.LogLevel
        Try
            trc.CPConnection = Me.getConnection
            ret.value = trc.GetProductCurrency(sLang)
            If ret.WSException.LogLevel > 3 Then
                ret.WSException.SetLogs(CPLogLevelType.UserDefined, WSException.SerializeToXML(ret))
            End If
            ret.WSException.SetError(0)

            If ret.WSException.LogLevel > 0 Then
                ret.WSException.WriteLogs()
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
            GetProdCur = ret
        End Try
    End Function

    <WebMethod()> _
    Public Function GetUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity _
                    , ByVal retOption As Base.UIBase.CPUDFReturnType _
        , ByVal entityId As String _
        , ByVal actionResourceId As String) As WSString

        ' Uses the shared mWSEx pattern of GetProductIdByName: log the inputs on mWSEx, call the
        ' business object, copy its CPException, then merge and flush in Finally.
        mWSEx.SetSource(New StackFrame())
        Dim ret As New WSString
        Dim oLk As New CysaLia.ApiLookup

        Try
            ' retOption is an enum passed where SetLogs takes the logged value; Option Strict Off
            ' allows the implicit conversion.
            mWSEx.SetLogs(CPLogLevelType.Initial, retOption, "retOption:")
            mWSEx.SetLogs(CPLogLevelType.Initial, entityId, "entityId:")
            mWSEx.SetLogs(CPLogLevelType.Initial, actionResourceId, "actionResourceId:")
            oLk.CPConnection = Me.getConnection
            ' The empty argument slot leaves that optional parameter of ApiLookup.GetUDF at its
            ' declared default.
            ret.value = oLk.GetUDF(CPEntity.Product, retOption, entityId, , actionResourceId)
            mWSEx.CopyError(oLk.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            oLk = Nothing
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ret
    End Function
    <WebMethod()> _
       Public Function GetUDFCodeOptions(ByVal sProductId As String _
        , ByVal codeName As String _
        , ByVal searchString As String) As WSString

        ' Same shared-mWSEx flow. ApiProduct is used here instead of ApiLookup because the code
        ' options are read from a product object.
        mWSEx.SetSource(New StackFrame())
        Dim ret As New WSString
        Dim oLk As New CysaLia.ApiProduct

        Try
            mWSEx.SetLogs(CPLogLevelType.Initial, sProductId, "sProductId:")
            mWSEx.SetLogs(CPLogLevelType.Initial, codeName, "codeName:")
            mWSEx.SetLogs(CPLogLevelType.Initial, searchString, "searchString:")
            oLk = New CysaLia.ApiProduct
            oLk.CPConnection = Me.getConnection
            ' ProductId is set on the business object before the call, since getUDFCodeOptions
            ' takes only the code name and search string.
            oLk.ProductId = sProductId
            ret.value = oLk.getUDFCodeOptions(codeName, searchString)
            mWSEx.CopyError(oLk.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            oLk = Nothing
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ret
    End Function

    <WebMethod()> _
    Public Function SaveUDF(ByVal sxmlUDF As String _
            , ByVal needValidate As Boolean _
            , ByVal bypassMetadata As CPMetadataCheck) As WSInt32

        ' Hands the UDF XML string to ApiLookup.SaveUDF as given. The integer result and any
        ' CPException errors both go back to the client.
        mWSEx.SetSource(New StackFrame())
        Dim ret As New WSInt32
        Dim oLk As New CysaLia.ApiLookup

        Try
            mWSEx.SetLogs(CPLogLevelType.Initial, sxmlUDF, "sxmlUDF:")
            mWSEx.SetLogs(CPLogLevelType.Initial, needValidate, "needValidate:")
            mWSEx.SetLogs(CPLogLevelType.Initial, bypassMetadata, "bypassMetadata:")
            oLk.CPConnection = Me.getConnection
            ret.value = oLk.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
            mWSEx.CopyError(oLk.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            oLk = Nothing
            ret.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return ret
    End Function

    ''' <param name="sUDFField">Product UDF Field</param>
    ''' <param name="sUDFValue">Product UDF Value</param>
    ''' <summary>Return Product Guid of a particular Name</summary>
    ''' Sample:
    ''' <code>
    '''     Dim service As New Product
    '''     Dim s As WSString = service.GetIdByUDFText("DisplayLookup", "CPI1")
    '''     Console.WriteLine(s.value) 
    ''' </code>
    <WebMethod()> _
   Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString
        ' The same frame is given to both mWSEx and ret's exception, so either log points at this
        ' method.
        Dim trackFrame As StackFrame = New StackFrame()
        mWSEx.SetSource(trackFrame)
        Dim ret As New WSString
        ret.WSException.SetSource(trackFrame)
        Dim oPrd As New CysaLia.ApiProduct

        Try
            mWSEx.SetLogs(CPLogLevelType.Initial, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.Initial, sUDFValue, "sUDFValue:")
            oPrd.CPConnection = Me.getConnection
            ' The looked-up id is returned as is. Unlike GetProductIdByName, an empty result is
            ' not replaced with EMPTY_GUID.
            ret.value = oPrd.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(oPrd.CPException)
        Catch ex As Exception
            mWSEx.CopyError(ex)
            ' On an exception the value is reset to String.Empty, so the client never receives a
            ' partially assigned result.
            ret.value = String.Empty
        Finally
            ' mWSEx is merged into ret only when it holds an error, so a clean call leaves ret's
            ' exception with just the source set above.
            If mWSEx.HasError() Then
                ret.WSException.CopyError(mWSEx)
            End If
            mWSEx.WriteLogs()
            oPrd = Nothing
        End Try
        Return ret
    End Function

#End Region

#Region " Derived class for the return Object "
    ''' <summary>
    ''' Inherits 'WSReturnBase' Base class
    ''' </summary>
    Public Class WSProduct
        Inherits WSReturnBase
        ''' <summary>
        ''' Typed payload for the envelope. ASMX serializes public properties, so the ApiProduct
        ''' appears as the value element of responses from GetProductById and GetProductByName.
        ''' </summary>
        Public Property value As CysaLia.ApiProduct
    End Class

    ''' <summary>
    ''' Inherits 'WSReturnBase' Base class
    ''' </summary>
    Public Class WSProductTeam
        Inherits WSReturnBase
        ''' <summary>
        ''' Typed payload holding a single ApiProductTeamMember, serialized as the envelope's value
        ''' element.
        ''' </summary>
        Public Property value As CysaLia.ApiProductTeamMember
    End Class

    ''' <summary>
    ''' Inherits 'WSReturnBase' Base class
    ''' </summary>
    Public Class WSProductCurrency
        Inherits WSReturnBase
        ''' <summary>
        ''' Typed payload holding a single ApiProductCurrency, serialized as the envelope's value
        ''' element.
        ''' </summary>
        Public Property value As CysaLia.ApiProductCurrency
    End Class

#End Region


End Class

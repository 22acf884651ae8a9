' Exposes knowledge-management records as SOAP web methods that log and check their arguments,
' hand the work to an ApiKnowledgeManagement instance connected through getConnection, and return
' the result inside a WS* wrapper. Each web method records its stack frame on mWSEx, calls the
' API, and copies the API's CPException into mWSEx. In Finally it copies everything mWSEx gathered
' into the wrapper's WSException and writes the logs. Binary content travels outside the XML body
' as a WSE DIME attachment: the by-name and by-id reads put the record's bytes into the response
' context, while create and update read the first request attachment into the record before saving
' it. AssignKMCTF turns the API's two-dimensional field arrays into CPCodes and CPTexts
' collections.
Imports System
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CysaLia
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Attachments
Imports Microsoft.Web.Services2.Dime
Imports System.IO
Imports System.IdentityModel.Tokens
Imports System.ServiceModel.Security.Tokens
Imports Albezo.Base.UIBase


''' <summary>
''' The web methods below are published as SOAP operations under this XML namespace, so changing it
''' changes the contract that clients bind to.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/KnowledgeManagement")> _
Public Class KnowledgeManagement
    Inherits BrareLia.WSBase

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
    End Sub

    'This call is required by the Web Services Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    'Required by the Web Services Designer 
    Private components As IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region
    ''' <summary>
    ''' Working object for a single call: each web method assigns a new or caller-supplied instance,
    ''' sets its CPConnection, and sets the field back to Nothing in Finally, so no value is relied
    ''' on between calls.
    ''' </summary>
    Private apiObj As ApiKnowledgeManagement

#Region " Web Services "
    <WebMethod()> _
    Public Function GetCPLinkList(ByVal sRefType As String) As WSDataSet
        Dim ws As New WSDataSet
        ' New StackFrame() with no arguments captures the current method's frame, which is handed
        ' to mWSEx as the source for errors and logs before anything can fail.
        mWSEx.SetSource(New StackFrame())

        Try

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ws.value = apiObj.GetCPLinkList(sRefType)
            ' The API reports errors it does not throw in CPException; copying them here, before
            ' Finally clears apiObj, is what carries them back to the caller.
            mWSEx.CopyError(apiObj.CPException, False)


        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ' Whatever mWSEx collected, from the API or from the Catch, is copied to the returned
            ' wrapper, so callers must check WSException because value can be unset after an
            ' error.
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return ws
    End Function

    <WebMethod()> _
    Public Function GetKMByName(ByVal KMName As String) As WSKnowledgeManagement

        Dim oDataset As New ApiKnowledgeManagement
        Dim wsReturn As New WSKnowledgeManagement

        mWSEx.SetSource(New StackFrame())

        Try

            mWSEx.SetLogs(CPLogLevelType.High, KMName, "KMName")

            ' Trim reduces an all-blank name such as "   " to length 0, so it is rejected the same
            ' way as "".
            If Trim(KMName).Length = 0 Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            oDataset = apiObj.GetKMByName(KMName)

            ' A Nothing result leaves wsReturn.value unset and adds no error at this point.
            If Not IsNothing(oDataset) Then 'Make sure that resource name is vaild
                ' ResponseSoapContext.Current is Nothing outside a WSE SOAP pipeline; without it
                ' the attachment cannot be sent, so error -9 is recorded and value stays unset.
                If Not IsNothing(ResponseSoapContext.Current) Then
                    ' The record's attachment bytes go into the response's DIME attachments before
                    ' the record itself is set as value.
                    WriteToDimeAttachment(ResponseSoapContext.Current, oDataset)
                    wsReturn.value = oDataset
                Else
                    mWSEx.SetError(-9, " This Knowledge Attachment could only run on a soap site", False, "")
                End If
            End If

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsReturn

    End Function

    <WebMethod()> _
    Public Overloads Function GetKMById(ByVal KMId As String) As WSKnowledgeManagement

        Dim oDataset As New ApiKnowledgeManagement
        Dim wsReturn As New WSKnowledgeManagement

        mWSEx.SetSource(New StackFrame())

        Try

            mWSEx.SetLogs(CPLogLevelType.High, KMId, "KMId")

            ' KMId is replaced by the validated form, and that form is what the API receives; an
            ' empty result means the id was rejected.
            KMId = COMUtility.ValidatedId(KMId, False, False)
            If Len(KMId) = 0 Then
                ' This error goes straight onto wsReturn instead of mWSEx; the Return below still
                ' runs Finally, which adds mWSEx's contents and writes the logs.
                wsReturn.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "", False)
                Return wsReturn
            End If

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            oDataset = apiObj.GetKMById(KMId)

            ' oDataset is not checked for Nothing here; WriteToDimeAttachment returns -1 for
            ' Nothing, so value is simply set to Nothing.
            If Not IsNothing(ResponseSoapContext.Current) Then
                WriteToDimeAttachment(ResponseSoapContext.Current, oDataset)
                wsReturn.value = oDataset
            Else
                wsReturn.WSException.SetError(-9, " This Knowledge Attachment could only run on a soap site", False)
            End If

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsReturn.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsReturn

    End Function

    <WebMethod()> _
    Public Function GetKMs(ByVal SearchString As String, ByVal KMCategory As String, ByVal KMSubCategory As String, ByVal KMCode1 As String, ByVal KMCode2 As String, ByVal KMCode3 As String) As WSDataSet
        Dim ws As New WSDataSet
        mWSEx.SetSource(New StackFrame())

        Try

            ' All six filters are logged at High level, and none is checked here, so empty strings
            ' reach GetKMs unchanged.
            mWSEx.SetLogs(CPLogLevelType.High, SearchString, "SearchString")
            mWSEx.SetLogs(CPLogLevelType.High, KMCategory, "KMCategory")
            mWSEx.SetLogs(CPLogLevelType.High, KMSubCategory, "KMSubCategory")
            mWSEx.SetLogs(CPLogLevelType.High, KMCode1, "KMCode1")
            mWSEx.SetLogs(CPLogLevelType.High, KMCode2, "KMCode2")
            mWSEx.SetLogs(CPLogLevelType.High, KMCode3, "KMCode3")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ws.value = apiObj.GetKMs(SearchString, KMCategory, KMSubCategory, KMCode1, KMCode2, KMCode3)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function


    <WebMethod()> _
    Public Function GetKMCategories() As WSDataSet
        Dim ws As New WSDataSet
        mWSEx.SetSource(New StackFrame())

        Try

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ' This method takes no input, so nothing is logged or checked before the call.
            ws.value = apiObj.GetKMCategories()
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function

    <WebMethod()> _
    Public Function GetKMSubCategories(ByVal KMCategory As String) As WSDataSet
        Dim ws As New WSDataSet
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, KMCategory, "KMCategory")
            ' The category is checked before getConnection is called.
            If Not COMUtility.IsValidId(KMCategory, True) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ws.value = apiObj.GetKMSubCategories(KMCategory)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function

    <WebMethod()> _
    Public Function GetKMCodeFields(ByVal ResourceId As String) As WSCodes
        Dim oKMDetails As Object, oFields As New CPCodes, ws As New WSCodes, dummyObj As Object = Nothing, dummyObj2 As CPTexts = Nothing
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, ResourceId, "ResourceId")
            If Not COMUtility.IsValidId(ResourceId, True) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ' The API returns the code-field definitions as a late-bound object. AssignKMCTF,
            ' using its default "IN" direction, reads it as a four-row array and fills oFields,
            ' while the text-list slots are given dummies.
            oKMDetails = apiObj.GetKMCodeFields(ResourceId)
            AssignKMCTF(oKMDetails, dummyObj, oFields, dummyObj2)
            ws.value = oFields
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function

    <WebMethod()> _
    Public Function GetResourcesForKM(ByVal ResourceId As String) As WSDataSet
        Dim ws As New WSDataSet
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, ResourceId, "ResourceId")
            ' Same check as GetKMSubCategories; the id goes to the API unchanged, unlike
            ' GetKMById, which passes on ValidatedId's result.
            If Not COMUtility.IsValidId(ResourceId, True) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ws.value = apiObj.GetResourcesForKM(ResourceId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function

    <WebMethod()> _
    Public Function GetTextFields(ByVal ResourceId As String) As WSTexts
        Dim oKMDetails As Array, oFields As New CPTexts, ws As New WSTexts, dummyObj As Object = Nothing, dummyObj2 As CPCodes = Nothing
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, ResourceId, "ResourceId")
            If Not COMUtility.IsValidId(ResourceId, True) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ' Here the returned array is placed in the text-list slot, so AssignKMCTF fills only
            ' the CPTexts collection.
            oKMDetails = apiObj.GetKMTextFields(ResourceId)
            AssignKMCTF(dummyObj, oKMDetails, dummyObj2, oFields)
            ws.value = oFields
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function

    <WebMethod()> _
    Public Function GetWorkgroupForKM(ByVal ResourceId As String) As WSDataSet
        Dim ws As New WSDataSet
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, ResourceId, "ResourceId")
            If Not COMUtility.IsValidId(ResourceId, True) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            ws.value = apiObj.GetWorkgroupForKM(ResourceId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ws.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return ws

    End Function

    <WebMethod()> _
    Public Overloads Function CreateKM(ByVal KM As ApiKnowledgeManagement) As WSInt32
        Dim wsInt As New WSInt32
        mWSEx.SetSource(New StackFrame())

        Try
            ' The caller's log level is copied onto the returned exception object only when
            ' logging is switched on.
            If mWSEx.LogLevel > CPLogLevelType.None Then
                wsInt.WSException.LogLevel = mWSEx.LogLevel
            End If
            ' The full record is serialized to XML for the log only when the level is above
            ' Medium.
            If mWSEx.LogLevel > CPLogLevelType.Medium Then
                mWSEx.SetLogs(CPLogLevelType.High, "KM = " & vbCrLf _
                    & ApiException.SerializeToXML(KM), "KM")
            End If


            ' A Nothing KM presets value to -1 and records error -1.
            If IsNothing(KM) Then
                wsInt.value = -1
                mWSEx.SetError(-1, "", True, "")
            End If

            apiObj = New ApiKnowledgeManagement
            ' The caller's own KM object becomes apiObj. The connection and any attachment bytes
            ' are therefore set on that record, which is then passed to CreateKM as both the
            ' target and the argument.
            apiObj = KM
            apiObj.CPConnection = getConnection()

            ' ReadDimeAttachToDB returns 0 (False) after a successful read or when no attachment
            ' came, and -1 (True) only when reading threw. The entry is therefore logged only for
            ' a failed read, and creation still goes ahead.
            If ReadDimeAttachToDB(RequestSoapContext.Current, apiObj) Then
                mWSEx.SetLogs(CPLogLevelType.Medium, "Error in reading attachment", "Attachment Error")
            End If

            wsInt.value = apiObj.CreateKM(apiObj)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

        Finally
            apiObj = Nothing
            wsInt.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsInt

    End Function

    <WebMethod()> _
    Public Function UpdateKMByName(ByVal KMName As String, ByVal KM As ApiKnowledgeManagement) As WSInt32
        Dim wsInt As New WSInt32
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, KMName, "KMName")
            If mWSEx.LogLevel > CPLogLevelType.Medium Then
                mWSEx.SetLogs(CPLogLevelType.High, ApiException.SerializeToXML(KM), "KM")
            Else
                ' Below High detail only ToString is logged; if KM is Nothing, this call throws
                ' and the Catch turns the NullReferenceException into the returned error.
                mWSEx.SetLogs(CPLogLevelType.High, "CPKnowledgeManagement object: " & KM.ToString, "KM")
            End If

            If Trim(KMName).Length = 0 Then mWSEx.SetError(-10, "Invalid or missing parameter", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj = KM
            apiObj.CPConnection = getConnection()

            If ReadDimeAttachToDB(RequestSoapContext.Current, apiObj) Then
                mWSEx.SetLogs(CPLogLevelType.Medium, "Error reading attachment", "Attachment Error")
            End If

            wsInt.value = apiObj.UpdateKMByName(KMName, apiObj)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsInt.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsInt

    End Function

    <WebMethod()> _
    Public Overloads Function UpdateKMById(ByVal KMId As String, ByVal KM As ApiKnowledgeManagement) As WSInt32
        Dim wsInt As New WSInt32
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.High, KMId, "KMId")
            If mWSEx.LogLevel > CPLogLevelType.Medium Then
                mWSEx.SetLogs(CPLogLevelType.High, ApiException.SerializeToXML(KM), "KM")
            Else
                mWSEx.SetLogs(CPLogLevelType.High, "CPKnowledgeManagement object: " & KM.ToString, "KM")
            End If

            ' IsValidId gets True as its second argument here, as in the read methods, but False
            ' in DeleteKMById.
            If Not COMUtility.IsValidId(KMId, True) Then mWSEx.SetError(-10, "Invalid or missing parameter", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj = KM
            apiObj.CPConnection = getConnection()

            If ReadDimeAttachToDB(RequestSoapContext.Current, apiObj) Then
                mWSEx.SetLogs(CPLogLevelType.Medium, "Error reading attachment", "Attachment Error")
            End If

            wsInt.value = apiObj.UpdateKMById(KMId, apiObj)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsInt.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsInt

    End Function

    <WebMethod()> _
    Public Function DeleteKMByName(ByVal KMName As String) As WSInt32
        Dim wsInt As New WSInt32
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, KMName, "KMName")
            ' Same blank-name rule as GetKMByName, but reported with code -10 and its own message.
            If Trim(KMName).Length = 0 Then mWSEx.SetError(-10, "Missing or invalid parameter", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            wsInt.value = apiObj.DeleteKMByName(KMName)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsInt.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsInt

    End Function

    <WebMethod()> _
    Public Overloads Function DeleteKMById(ByVal KMId As String) As WSInt32
        Dim wsInt As New WSInt32
        mWSEx.SetSource(New StackFrame())

        Try
            mWSEx.SetLogs(CPLogLevelType.High, KMId, "KMId")
            If Not COMUtility.IsValidId(KMId, False) Then mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")

            apiObj = New ApiKnowledgeManagement
            apiObj.CPConnection = getConnection()
            wsInt.value = apiObj.DeleteKMById(KMId)
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            wsInt.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return wsInt

    End Function


#End Region
#Region " Private Method "

    ''' <summary>
    ''' Converts between the API's two-dimensional field arrays and CPCodes/CPTexts collections.
    ''' Each column i of an array is one field: row 0 is the item name, row 1 the caption, row 2 the
    ''' code items (codes only) and row 3 the mandatory flag. With sDirection "IN" (the default) the
    ''' arrays fill collections that must already exist. Any other value builds arrays from the
    ''' collections and replaces both array arguments, which is why they are ByRef.
    ''' </summary>
    Private Sub AssignKMCTF(ByRef arrCodeList As Object, _
                           ByRef arrTextList As Object, _
                            ByRef colCodeList As CPCodes, _
                            ByRef colTextList As CPTexts, _
                            Optional ByVal sDirection As String = "IN")

        Dim arrCodes(3, 1) As String, arrCodeLists(3, 1) As Object
        Dim arrTexts(3, 1) As String
        Dim arrCodeItems(2, 1) As String

        Dim i As Integer, j As Integer
        Dim oText As CPText, oCode As CPCode, oCodeItem As CodeItem, oCodeItems As CodeItems


        ' In the IN direction, an argument that is not an array leaves its collection untouched.
        If sDirection = "IN" Then
            If IsArray(arrTextList) Then
                For i = 0 To UBound(arrTextList, 2)
                    ' Len of Nothing is 0, so columns whose name is Nothing or empty are both
                    ' skipped.
                    If Len(arrTextList(0, i)) > 0 Then
                        oText = New CPText
                        oText.ItemName = arrTextList(0, i)
                        oText.Caption = arrTextList(1, i)
                        ' Row 2 is never read for text fields.
                        oText.Mandatory = arrTextList(3, i)
                        colTextList.Add(oText)
                    End If
                Next
            End If

            If IsArray(arrCodeList) Then
                For i = 0 To UBound(arrCodeList, 2)
                    If Len(arrCodeList(0, i)) > 0 Then
                        oCode = New CPCode
                        oCode.ItemName = arrCodeList(0, i)
                        oCode.Caption = arrCodeList(1, i)
                        oCode.Mandatory = arrCodeList(3, i)

                        ' Row 2 of a code column, when it is an array, holds two-element arrays:
                        ' element (j)(0) becomes the item text and (j)(1) its value. For example,
                        ' a column with two pairs yields a CodeItems of two entries, and a cell
                        ' that is not an array leaves CodeItems unset.
                        If IsArray(arrCodeList(2, i)) Then
                            oCodeItems = New CodeItems
                            For j = 0 To UBound(arrCodeList(2, i), 1)
                                oCodeItem = New CodeItem
                                oCodeItem.Text = arrCodeList(2, i)(j)(0)
                                oCodeItem.Value = arrCodeList(2, i)(j)(1)
                                oCodeItems.Add(oCodeItem)
                            Next
                            oCode.CodeItems = oCodeItems
                        End If

                        colCodeList.Add(oCode)
                    End If
                Next
            End If
        Else
            ' In the other direction, a Nothing or empty collection leaves its array at the
            ' initial 4-by-2 shape with every cell Nothing, so callers receive two blank columns
            ' rather than an empty array.
            If IsNothing(colTextList) = False Then
                If colTextList.Count > 0 Then
                    ' Worked example: 3 text fields give ReDim arrTexts(3, 2), which is 4 rows by
                    ' 3 columns, with row 2 set to "" in each column.
                    ReDim arrTexts(3, colTextList.Count - 1)
                    For i = 0 To colTextList.Count - 1
                        arrTexts(0, i) = colTextList.Item(i).ItemName
                        arrTexts(1, i) = colTextList.Item(i).Caption
                        arrTexts(2, i) = ""
                        arrTexts(3, i) = colTextList.Item(i).Mandatory
                    Next
                End If
            End If

            If IsNothing(colCodeList) = False Then
                If colCodeList.Count > 0 Then
                    ReDim arrCodeLists(3, colCodeList.Count - 1)
                    For i = 0 To colCodeList.Count - 1
                        arrCodeLists(0, i) = colCodeList.Item(i).ItemName
                        arrCodeLists(1, i) = colCodeList.Item(i).Caption
                        arrCodeLists(3, i) = colCodeList.Item(i).Mandatory
                        If IsNothing(colCodeList.Item(i).CodeItems) = False Then
                            If colCodeList.Item(i).CodeItems.Count > 0 Then
                                ' ReDim without Preserve allocates a new array for each code, so
                                ' the array already stored in arrCodeLists(2, i) is not
                                ' overwritten by the next code's items. The items come out as a
                                ' three-row array whose rows 0 and 1 hold text and value, not as
                                ' the pairs read in the IN direction. A code with no items leaves
                                ' its row-2 cell Nothing.
                                ReDim arrCodeItems(2, colCodeList.Item(i).CodeItems.Count - 1)
                                For j = 0 To colCodeList.Item(i).CodeItems.Count - 1
                                    arrCodeItems(0, j) = colCodeList.Item(i).CodeItems.Item(j).Text
                                    arrCodeItems(1, j) = colCodeList.Item(i).CodeItems.Item(j).Value
                                Next
                                arrCodeLists(2, i) = arrCodeItems
                            End If
                        End If
                    Next
                End If
            End If
            ' Both array arguments are replaced only in this direction; in the IN direction they
            ' are left as passed.
            arrCodeList = arrCodeLists
            arrTextList = arrTexts

        End If
    End Sub

    Private Function ReplaceDBNullToEmpty(ByVal s As String) As String
        'Make sure we don't change the empty string "" from cp database into nothing
        'Since UI already treats them the same way, this would only matter if we write into the cp 
        'database through webservices
        If Len(s) = 0 Or s Is Nothing Then
            ' Len(Nothing) is already 0 in Visual Basic, so both tests select the same inputs;
            ' non-empty strings are returned unchanged.
            Return ""
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Puts oKM's attachment bytes into the SOAP context as a single DIME attachment of type
    ''' application/octet-stream. Returns 0 when an attachment was written, and -1 when oKM is
    ''' Nothing, holds no byte array, or an exception occurred. Exceptions are copied into mWSEx,
    ''' not rethrown.
    ''' </summary>
    Private Function WriteToDimeAttachment(ByRef myContext As SoapContext, ByRef oKM As ApiKnowledgeManagement) As Integer
        Dim bytes() As Byte
        Dim dimeAttachment As DimeAttachment
        Dim mymemorystream As MemoryStream
        Dim iReturn As Integer = -1

        mWSEx.SetSource(New StackFrame())

        Try
            If Not IsNothing(oKM) Then
                With oKM
                    If IsArray(.attachment) Then
                        bytes = .attachment
                        mymemorystream = New MemoryStream(bytes)
                        dimeAttachment = New DimeAttachment("application/octet-stream", TypeFormat.MediaType, mymemorystream)
                        'Clean attachment before writing
                        myContext.Attachments.Clear()
                        ' After the Clear, the response carries only this attachment, even if one
                        ' was added earlier in the call.
                        myContext.Attachments.Add(dimeAttachment)
                        iReturn = 0
                    End If
                End With
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex, False)

        Finally
            mWSEx.WriteLogs(False)
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Copies the first DIME attachment of an incoming request into oKM.attachment. Returns 0 both
    ''' when an attachment was read and when none was sent, and -1 only when an exception was
    ''' caught. For example, a Nothing context makes Attachments throw, and a stream longer than
    ''' Integer.MaxValue bytes makes the CType conversion throw OverflowException.
    ''' </summary>
    Private Function ReadDimeAttachToDB(ByVal myContext As SoapContext, ByRef oKM As ApiKnowledgeManagement) As Integer
        Dim MO As DimeAttachment
        Dim MR As BinaryReader
        Dim oStream() As Byte
        Dim iReturn As Integer = 0

        mWSEx.SetSource(New StackFrame())

        Try
            If myContext.Attachments.Count > 0 Then
                MO = New DimeAttachment("application/octet-stream", TypeFormat.MediaType, myContext.Attachments.Item(0).Stream)
                MR = New BinaryReader(myContext.Attachments.Item(0).Stream)
                ' The whole stream length is requested in one call, and only attachment 0 is used;
                ' any further attachments are dropped by the Clear below.
                oStream = MR.ReadBytes(CType(myContext.Attachments.Item(0).Stream.Length, Integer))
                oKM.attachment = oStream

                myContext.Attachments.Clear()
                ' Closing the BinaryReader also closes the attachment stream it wraps.
                MR.Close()
                iReturn = 0
            End If


        Catch ex As Exception
            iReturn = -1
            mWSEx.CopyError(ex, False)

        Finally
            mWSEx.WriteLogs(False)
        End Try

        Return iReturn
    End Function

#End Region

    ' CLASSES FOR WSL DOCUMENTATION
    Public Class WSKnowledgeManagement
        Inherits BrareLia.WSReturnBase
        ''' <summary>
        ''' Backing field for value; the WSException that every web method fills in Finally comes
        ''' from WSReturnBase, since this class does not declare it.
        ''' </summary>
        Private _myKnowledgeManagement As ApiKnowledgeManagement
        Public Property value() As ApiKnowledgeManagement
            Get
                Return _myKnowledgeManagement
            End Get
            Set(ByVal Value As ApiKnowledgeManagement)
                _myKnowledgeManagement = Value
            End Set
        End Property

    End Class

End Class

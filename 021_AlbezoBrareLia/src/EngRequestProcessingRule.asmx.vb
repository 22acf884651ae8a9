Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase
Imports System.Xml
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngRequestProcessingRule")> _
Public Class EngRequestProcessingRule
    Inherits WSBase

#Region " Web Services Designer Generated Code "
    ' Web Services Designer Generated Data Types
    Public Class WSEngRequestProcessingRule
        Inherits WSReturnBase

        Public Property value() As ApiEngRequestProcessingRule
    End Class
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub
    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer and vice versa.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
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
    Private apiObj As ApiEngRequestProcessingRule
    '************************************************************************/
    '* Function  : Add()
    '*
    '* Inputs    : string, ApiEngRequestProcessingRule
    '* Returns   : integer as WSInt32
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to Add
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function Add(ByRef sId As String, ByVal oEngRPRule As ApiEngRequestProcessingRule) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As WSInt32 = New WSInt32
        Try
            RetVal.value = -1
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            mWSEx.SetLogs(CPLogLevelType.None, sId, "sId:")
            mWSEx.SetLogs(CPLogLevelType.None, ApiException.SerializeToXML(oEngRPRule), "oEngRPRule:")

            '/***********************************************************************
            '* Check the parameter and assign database connection to the object
            '***********************************************************************/
            If oEngRPRule Is Nothing Then
                RetVal.value = ErrorNumber.Missing_Invalid_Parameter
                '/***********************************************************************
                '* Set error and logs for given error condition
                '* Send fatal error email
                '***********************************************************************/
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngRPRule]", True, "")
            Else

                oEngRPRule.CPConnection = getConnection()

                '/***********************************************************************
                '* Call ApiEngRequestProcessingRule to add and save new data to table
                '***********************************************************************/
                RetVal.value = oEngRPRule.Add(sId)

                '/***********************************************************************
                '* Copy the error info from the data access layer to the web service layer
                '* CopyError and SetError does the following:
                '*    a. Places errors into an array
                '*    b. Sets Management variables - boolean, long, collections
                '*    c. Writes Error Messages to the log file
                '*    d. Writes Error Messages to the Event Log based upon Severity
                '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
                '***********************************************************************/
                mWSEx.CopyError(oEngRPRule.CPException)
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '/***********************************************************************
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : Delete
    '*
    '* Inputs    : string
    '* Returns   : integer as WSInt32
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to Delete
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function Delete(ByVal sId As String) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As WSInt32 = New WSInt32
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = -1
            mWSEx.SetLogs(CPLogLevelType.None, sId, "sId:")

            '/***********************************************************************
            '* Validate required parameter
            '* Validate param format
            '***********************************************************************/
            If COMUtility.IsValidId(sId) = False Then
                RetVal.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)
                Return RetVal
            End If

            '************************************************************************/
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            '************************************************************************/
            '* Call apiObj.Delete to delete the record
            '***********************************************************************/
            RetVal.value = apiObj.Delete(sId)

            '/***********************************************************************
            '* Copy the error info from the data access layer to the web service layer
            '* CopyError and SetError does the following:
            '*    a. Places errors into an array
            '*    b. Sets Management variables - boolean, long, collections
            '*    c. Writes Error Messages to the log file
            '*    d. Writes Error Messages to the Event Log based upon Severity
            '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
            '***********************************************************************/
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '/***********************************************************************
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : Exists
    '*
    '* Inputs    : string
    '* Returns   : True/False as WSBoolean
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to check EngRequestProcessingRule existance
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function Exists(ByVal sId As String) As WSBoolean
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSBoolean
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = False

            mWSEx.SetLogs(CPLogLevelType.None, sId, "sId:")

            '/***********************************************************************
            '* Validate required parameter
            '* Validate param format
            '***********************************************************************/
            If COMUtility.IsValidId(sId) = False Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)
            End If

            '************************************************************************/
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            '************************************************************************/
            '* Call apiObj.Exists to check existance 
            '***********************************************************************/
            RetVal.value = apiObj.Exists(sId)

            '************************************************************************/
            '* Copy the error info from the data access layer to the web service layer
            '* CopyError and SetError does the following:
            '*    a. Places errors into an array
            '*    b. Sets Management variables - boolean, long, collections
            '*    c. Writes Error Messages to the log file
            '*    d. Writes Error Messages to the Event Log based upon Severity
            '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
            '***********************************************************************/
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '***********************************************************************/
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : GetById
    '*
    '* Inputs    : string
    '* Returns   : ApiEngRequestProcessingRule as WSEngRequestProcessingRule
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to GetById
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function GetById(ByVal sId As String) As WSEngRequestProcessingRule
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSEngRequestProcessingRule
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.None, sId, "sId:")

            '/***********************************************************************
            '* Validate required parameter
            '* Validate param format
            '***********************************************************************/
            If COMUtility.IsValidId(sId) = False Then

                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)

            End If

            '************************************************************************/
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngRequestProcessingRule()

            apiObj.CPConnection = getConnection()

            '************************************************************************/
            '* Call apiObj.GetById to populate object 
            '***********************************************************************/
            Dim RetCode As Int32 = apiObj.GetById(sId)

            '************************************************************************/
            '* Copy the error info from the data access layer to the web service layer
            '* CopyError and SetError does the following:
            '*    a. Places errors into an array
            '*    b. Sets Management variables - boolean, long, collections
            '*    c. Writes Error Messages to the log file
            '*    d. Writes Error Messages to the Event Log based upon Severity
            '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
            '***********************************************************************/
            mWSEx.CopyError(apiObj.CPException)

            If RetCode = 0 Then
                RetVal.value = apiObj
            Else
                RetVal.WSException.SetError(RetCode, "")
            End If
        Catch ex As Exception
            mWSEx.CopyError(ex)
            RetVal.value = Nothing
        Finally
            If mWSEx.HasError = True Then
                RetVal.WSException.CopyError(mWSEx)
            End If
            '************************************************************************/
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
            apiObj = Nothing
        End Try
        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : GetList
    '*
    '* Inputs    : short
    '* Returns   : dataset as WSDataSet
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to GetList
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function GetList(ByVal iRetRows As Short) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSDataSet
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.None, CStr(CInt(iRetRows)), "iRetRows:")

            '************************************************************************/
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            '/***********************************************************************
            '* Call ApiEngRequestProcessingRule to GetList data
            '***********************************************************************/
            RetVal.value = apiObj.GetList(iRetRows)

            '/***********************************************************************
            '* Copy the error info from the data access layer to the web service layer
            '* CopyError and SetError does the following:
            '*    a. Places errors into an array
            '*    b. Sets Management variables - boolean, long, collections
            '*    c. Writes Error Messages to the log file
            '*    d. Writes Error Messages to the Event Log based upon Severity
            '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
            '***********************************************************************/
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '/***********************************************************************
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try
        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : Update
    '*
    '* Inputs    : ApiEngRequestProcessingRule
    '* Returns   : integer as WSInt32
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to Update
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function Update(ByVal oEngRPRule As ApiEngRequestProcessingRule) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As WSInt32 = New WSInt32
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = -1
            mWSEx.SetLogs(CPLogLevelType.None, ApiException.SerializeToXML(oEngRPRule), "oEngRPRule:")

            '/***********************************************************************
            '* Check if the parameter is not set or is set to nothing
            '***********************************************************************/
            If oEngRPRule Is Nothing Then
                RetVal.value = ErrorNumber.Missing_Invalid_Parameter
                '/***********************************************************************
                '* Set error and logs for given error condition
                '* Send fatal error email
                '***********************************************************************/
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngRPRule]", True, "")
            Else
                oEngRPRule.CPConnection = getConnection()


                '/***********************************************************************
                '* Call ApiEngRequestProcessingRule to update and save existing data
                '***********************************************************************/
                RetVal.value = oEngRPRule.Update()

                '/***********************************************************************
                '* Copy the error info from the data access layer to the web service layer
                '* CopyError and SetError does the following:
                '*    a. Places errors into an array
                '*    b. Sets Management variables - boolean, long, collections
                '*    c. Writes Error Messages to the log file
                '*    d. Writes Error Messages to the Event Log based upon Severity
                '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
                '***********************************************************************/
                mWSEx.CopyError(oEngRPRule.CPException)
            End If

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '/***********************************************************************
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : GetByEngagementId
    '*
    '* Inputs    : string
    '* Returns   : dataset as WSDataSet
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to GetByEngagementId
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSDataSet
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.None, sEngagementId, "sEngagementId:")

            '/***********************************************************************
            '* Validate required parameters
            '* Validate data type of the parameters
            '* Check if the parameters are not set or are set to nothing
            '***********************************************************************/
            If COMUtility.IsValidId(sEngagementId) = False Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True)

            End If


            '/***********************************************************************
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            '/***********************************************************************
            '* Call ApiEngRequestProcessingRule to GetByEngagementId data
            '***********************************************************************/
            RetVal.value = apiObj.GetByEngagementId(sEngagementId)

            '/***********************************************************************
            '* Copy the error info from the data access layer to the web service layer
            '* CopyError and SetError does the following:
            '*    a. Places errors into an array
            '*    b. Sets Management variables - boolean, long, collections
            '*    c. Writes Error Messages to the log file
            '*    d. Writes Error Messages to the Event Log based upon Severity
            '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
            '***********************************************************************/
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '/***********************************************************************
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    <WebMethod()> Public Function GetRequestTypes(ByVal sRequestTypeCode As String) As WSDataSet
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSDataSet

        Try
            RetVal.value = Nothing
            mWSEx.SetLogs(CPLogLevelType.None, sRequestTypeCode, "sRequestTypeCode:")


            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            RetVal.value = apiObj.GetRequestTypes(sRequestTypeCode)

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing

            RetVal.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    '************************************************************************/
    '* Function  : GetXmlByEngagementId
    '*
    '* Inputs    : string
    '* Returns   : xml as WSString
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to GetXmlByEngagementId
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function GetXmlByEngagementId(ByVal sEngagementId As String) As WSString
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSString
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = ""
            mWSEx.SetLogs(CPLogLevelType.None, sEngagementId, "sEngagementId:")

            '/***********************************************************************
            '* Validate required parameters
            '* Validate data type of the parameters
            '* Check if the parameters are not set or are set to nothing
            '***********************************************************************/
            If COMUtility.IsValidId(sEngagementId) = False Then
                '/***********************************************************************
                '* Set error and logs for given error condition
                '***********************************************************************/
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True)


            End If


            '/***********************************************************************
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            '/***********************************************************************
            '* Call ApiEngRequestProcessingRule to GetXmlByEngagementId data
            '***********************************************************************/
            RetVal.value = apiObj.GetXmlByEngagementId(sEngagementId)

            '/***********************************************************************
            '* Copy the error info from the data access layer to the web service layer
            '* CopyError and SetError does the following:
            '*    a. Places errors into an array
            '*    b. Sets Management variables - boolean, long, collections
            '*    c. Writes Error Messages to the log file
            '*    d. Writes Error Messages to the Event Log based upon Severity
            '*    e. Sends Email to pre-designated email addresses for a FATAL ERROR
            '***********************************************************************/
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing
            RetVal.WSException.CopyError(mWSEx)
            '/***********************************************************************
            '* Write error and logs records into their respective log files 
            '***********************************************************************/
            mWSEx.WriteLogs()
        End Try

        Return RetVal

    End Function
    <WebMethod()> Public Function GetXMLStructure() As WSString
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSString

        Try
            RetVal.value = ""

            '/*****************
            '* Declare api object and assign database connection to the object
            '*****************/
            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            '/*****************
            '* Call apiObj.GetXMLStructure to get the xml structure
            '*****************/
            RetVal.value = apiObj.GetXMLStructure()

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing

            RetVal.WSException.CopyError(mWSEx)

            mWSEx.WriteLogs()
        End Try

        Return RetVal
    End Function
    <WebMethod()> Public Function SaveByXml(ByVal sEngagementId As String, ByVal sXmlRPRules As String) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSInt32

        Try
            RetVal.value = -1

            mWSEx.SetLogs(CPLogLevelType.None, sEngagementId, "sEngagementId:")
            mWSEx.SetLogs(CPLogLevelType.None, sXmlRPRules, "sXmlRPRules:")

            If COMUtility.IsValidId(sEngagementId) = False Then
                RetVal.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sEngagementId]", True)
                Return RetVal
            End If
            If sXmlRPRules.Trim.Length = 0 Then
                RetVal.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sXmlRPRules]", True)
                Return RetVal
            End If


            apiObj = New ApiEngRequestProcessingRule

            apiObj.CPConnection = getConnection()

            RetVal.value = apiObj.SaveByXml(sEngagementId, sXmlRPRules)

            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)
        Finally
            apiObj = Nothing

            RetVal.WSException.CopyError(mWSEx)

            mWSEx.WriteLogs()
        End Try

        Return RetVal
    End Function
End Class

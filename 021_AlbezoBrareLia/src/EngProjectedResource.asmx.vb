Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase
<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/EngProjectedResource")> _
Public Class EngProjectedResource
    Inherits WSBase

#Region " Web Services Designer Generated Code "
    ' Web Services Designer Generated Data Types
    Public Class WSEngProjectedResource
        Inherits WSReturnBase

        Public Property value() As ApiEngProjectedResource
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
    Private apiObj As ApiEngProjectedResource
    '************************************************************************/
    '* Function  : Add()
    '*
    '* Inputs    : string, ApiEngProjectedResource
    '* Returns   : integer as WSInt32
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to Add
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function Add(ByRef sId As String, ByVal oEngProjectedResource As ApiEngProjectedResource) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As WSInt32 = New WSInt32
        Try
            RetVal.value = -1
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            mWSEx.SetLogs(CPLogLevelType.None, sId, "sId:")
            mWSEx.SetLogs(CPLogLevelType.None, ApiException.SerializeToXML(oEngProjectedResource), "oEngProjectedResource:")

            '/***********************************************************************
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            If oEngProjectedResource Is Nothing Then
                RetVal.value = ErrorNumber.Missing_Invalid_Parameter
                '/***********************************************************************
                '* Set error and logs for given error condition
                '* Send fatal error email
                '***********************************************************************/
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[oEngProjectedResource]", True, "")
            Else

                apiObj = oEngProjectedResource
                apiObj.CPConnection = getConnection()

                '/***********************************************************************
                '* Call ApiEngProjectedResource to add and save new data to table
                '***********************************************************************/
                RetVal.value = apiObj.Add(sId)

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
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True)
                Return RetVal
            End If

            '************************************************************************/
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = New ApiEngProjectedResource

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
    '* Purpose   : This function is used to check EngProjectedResource existance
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
            apiObj = New ApiEngProjectedResource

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
            apiObj = New ApiEngProjectedResource

            apiObj.CPConnection = getConnection()

            '/***********************************************************************
            '* Call ApiEngProjectedResource to GetByEngagementId data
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
    '************************************************************************/
    '* Function  : GetById
    '*
    '* Inputs    : string
    '* Returns   : ApiEngProjectedResource as WSEngProjectedResource
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to GetById
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function GetById(ByVal sId As String) As WSEngProjectedResource
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As New WSEngProjectedResource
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
            apiObj = New ApiEngProjectedResource()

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
            apiObj = New ApiEngProjectedResource

            apiObj.CPConnection = getConnection()

            '/***********************************************************************
            '* Call ApiEngProjectedResource to GetList data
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
    '* Inputs    : ApiEngProjectedResource
    '* Returns   : integer as WSInt32
    '*
    '* DLLs used : 1. BrareLia.dll
    '*
    '* Purpose   : This function is used to Update
    '*
    '* History:
    '* 04/09/2014	   Initial Release
    '************************************************************************/
    <WebMethod()> Public Function Update(ByVal oEngProjectedResource As ApiEngProjectedResource) As WSInt32
        mWSEx.SetSource(New StackFrame)
        Dim RetVal As WSInt32 = New WSInt32
        Try
            '/***********************************************************************
            '* Write input parameters into log file
            '***********************************************************************/
            RetVal.value = -1
            mWSEx.SetLogs(CPLogLevelType.None, ApiException.SerializeToXML(oEngProjectedResource), "oEngProjectedResource:")

            '/***********************************************************************
            '* Declare api object and assign database connection to the object
            '***********************************************************************/
            apiObj = oEngProjectedResource
            apiObj.CPConnection = getConnection()

            '/***********************************************************************
            '* Call ApiEngProjectedResource to update and save existing data
            '***********************************************************************/
            RetVal.value = apiObj.Update()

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
End Class

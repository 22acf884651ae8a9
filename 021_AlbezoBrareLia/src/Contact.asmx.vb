' Exposes contact operations as ASMX web methods. Each method checks its arguments, creates an
' ApiContact, gives it the connection from getConnection, calls the matching ApiContact method and
' wraps the outcome in a WSReturnBase-derived result that carries a value and a WSException. Two
' error paths are used. Exists, CreateByXML, UpdateByXML, GetIdByUDFText, GetXMLStructure,
' GetByXML and SetPropertiesByXml record into the inherited mWSEx and copy it into the result in
' Finally. The others build a fresh WSException on the result from a StackFrame and log through it
' directly.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

#Region " Schema "
#End Region

<WebService(Namespace:="http://albezo.com/albezo/BrareLia/Contact")> _
Public Class Contact
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    'Overrides dispose so that disposal occurs on the components container.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Holds the ApiContact for the call in progress in Exists, CreateByXML, UpdateByXML,
    ''' GetXMLStructure, GetByXML and SetPropertiesByXml; each of them creates it, sets its
    ''' connection and sets it back to Nothing in Finally.
    ''' </summary>
    Private apiObj As Albezo.CysaLia.ApiContact

    ''' <summary>
    ''' Result wrapper for methods that return a whole contact; value stays Nothing when the lookup
    ''' fails, and the error travels in the WSException the wrapper inherits.
    ''' </summary>
    Public Class WSContact
        Inherits WSReturnBase
        Public Property value As Albezo.CysaLia.ApiContact
    End Class

    <WebMethod()> Public Function Exists(ByVal sId As String) As WSBoolean
        Const METHOD_NAME As String = "Contact.asmx.vb.Exists: "
        ' One StackFrame is shared as the source of both mWSEx and the result's exception.
        Dim stackTrace As New System.Diagnostics.StackFrame
        mWSEx.SetSource(stackTrace)
        Dim oResult As New WSBoolean
        oResult.WSException.SetSource(stackTrace)
        Try
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sId]", True, "")
            End If

            apiObj = New Albezo.CysaLia.ApiContact()
            apiObj.CPConnection = getConnection()
            oResult.value = apiObj.Exists(sId)
            ' Any error ApiContact recorded in its CPException is merged into mWSEx after the
            ' call.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' Set explicitly so the returned value is False whenever the call threw.
            oResult.value = False
        Finally
            ' The result's exception is filled only when mWSEx recorded an error; otherwise it
            ' keeps just its source frame.
            If mWSEx.HasError() Then
                oResult.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            Exists = oResult
            apiObj = Nothing
        End Try
    End Function

    <WebMethod()> Public Function CheckCustomerReference(ByVal sCustomerId As String) As WSBoolean
        Const METHOD_NAME As String = "Contact.asmx.vb.CheckCustomerReference: "
        Dim oResult As New WSBoolean()
        ' This method does not use mWSEx; a new WSException built from the current StackFrame
        ' carries both its logs and its errors.
        oResult.WSException = New WSException(New StackFrame(True))
        oResult.WSException.SetLogs(CPLogLevelType.VerboseMode, "P1=" & sCustomerId, "")

        ' Preset to False so every error path returns False.
        oResult.value = False
        Try
            ' Len returns 0 for Nothing as well as for an empty string, so both skip the lookup;
            ' unlike GetContacts, the id is not passed through ValidatedId.
            If Len(sCustomerId) = 0 Then
                oResult.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "", False)
            Else
                Dim apiContact As New Albezo.CysaLia.ApiContact
                apiContact.CPConnection = getConnection()
                oResult.value = apiContact.CheckCustomerReference(sCustomerId)
                oResult.WSException.SetLogs(CPLogLevelType.DebugMode, oResult.value.ToString(), "")
            End If
        Catch e As Exception
            ' Both the generic Unknown_Exception code and the exception details are recorded.
            oResult.WSException.SetError(ErrorNumber.Unknown_Exception, "", False)
            oResult.WSException.CopyError(e, False)
        End Try
        ' Logs are written after the Try, on success and failure alike.
        oResult.WSException.WriteLogs(False)
        CheckCustomerReference = oResult
    End Function

    <WebMethod()> Public Function GetContacts(ByVal sCustomerId As String) As WSDataSet
        Const METHOD_NAME As String = "Contact.asmx.vb.GetContacts: "
        Dim oResult As New WSDataSet()
        oResult.WSException = New WSException(New StackFrame(True))
        Try
            oResult.WSException.SetLogs(CPLogLevelType.VerboseMode, "P1=" & sCustomerId, "")
            ' An empty result from ValidatedId is treated below as a missing or invalid id.
            sCustomerId = COMUtility.ValidatedId(sCustomerId, False, False)
            If Len(sCustomerId) = 0 Then
                oResult.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "", False)
            Else
                Dim apiContact As New Albezo.CysaLia.ApiContact
                apiContact.CPConnection = getConnection()
                Dim oContacts As DataSet = apiContact.GetContacts(sCustomerId)
                ' A Nothing DataSet, one with no tables, or one whose first table has no rows are
                ' all reported as Return_Datanull and leave value unset; OrElse keeps Tables(0)
                ' from being read when there are no tables.
                If IsNothing(oContacts) OrElse oContacts.Tables.Count = 0 OrElse oContacts.Tables(0).Rows.Count = 0 Then
                    oResult.WSException.SetError(ErrorNumber.Return_Datanull, "", False)
                Else
                    oResult.value = oContacts
                    ' The whole DataSet is serialized to XML for the debug log.
                    oResult.WSException.SetLogs(CPLogLevelType.DebugMode, WSException.SerializeToXML(oResult.value), "")
                End If
            End If
        Catch e As Exception
            oResult.WSException.CopyError(e, False)
        End Try
        oResult.WSException.WriteLogs(False)
        GetContacts = oResult
    End Function

    <WebMethod()> Public Function GetContact(ByVal sContactId As String) As WSContact
        Const METHOD_NAME As String = "Contact.asmx.vb.GetContact: "
        Dim nError As Long
        Dim oResult As New WSContact()
        oResult.WSException = New WSException(New StackFrame(True))
        Try
            oResult.WSException.SetLogs(CPLogLevelType.VerboseMode, "P1=" & sContactId, "")
            sContactId = COMUtility.ValidatedId(sContactId, False, False)
            If Len(sContactId) = 0 Then
                oResult.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sContactId]", False)
            Else
                Dim oApiContact As New Albezo.CysaLia.ApiContact
                oApiContact.CPConnection = getConnection()
                ' The loader instance is replaced by the returned contact; Nothing means no
                ' contact was found and yields Return_Datanull.
                oApiContact = oApiContact.GetContact(sContactId)
                If (Not oApiContact Is Nothing) Then
                    oResult.value = oApiContact
                    ' Serialization to XML happens only when the log level is above VerboseMode,
                    ' keeping its cost off ordinary calls.
                    If oResult.WSException.LogLevel > CPLogLevelType.VerboseMode Then oResult.WSException.SetLogs(CPLogLevelType.DebugMode, WSException.SerializeToXML(oApiContact), "")
                    oResult.WSException.SetError(CInt(nError), "", False)
                Else
                    oResult.WSException.SetError(ErrorNumber.Return_Datanull, "", False)
                End If
            End If
        Catch e As Exception
            oResult.WSException.SetError(ErrorNumber.Unknown_Exception, "", False)
            oResult.WSException.CopyError(e, False)
        Finally
            oResult.WSException.WriteLogs(False)
        End Try
        GetContact = oResult
    End Function

    <WebMethod()> Public Function AddContact(ByVal oContact As ApiContact, ByRef sId As String) As WSInt32
        Const METHOD_NAME As String = "Contact.asmx.vb.AddContact: "
        Dim oApiContact As ApiContact
        Dim oResult As New WSInt32()
        oResult.WSException = New WSException(New StackFrame(True))
        ' The service-level log level overrides the result's own only when it is above None.
        If mWSEx.LogLevel > CPLogLevelType.None Then oResult.WSException.LogLevel = mWSEx.LogLevel
        ' The incoming contact is serialized only above Normal, avoiding the serialization cost at
        ' lower levels.
        If oResult.WSException.LogLevel > CPLogLevelType.Normal Then
            oResult.WSException.SetLogs(CPLogLevelType.VerboseMode, "P1=" & WSException.SerializeToXML(oContact), "")
        End If

        ' A Nothing contact returns at once with error -1, before any connection is opened and
        ' without writing logs; sId is left as the caller sent it.
        If IsNothing(oContact) Then
            oResult.WSException.SetError(-1, "", False)
            Return oResult
        End If

        Try
            oApiContact = New ApiContact
            ' oApiContact now refers to the caller's deserialized contact itself, so the
            ' connection is set on that object and it is passed both as the instance and as the
            ' argument.
            oApiContact = oContact
            oApiContact.CPConnection = getConnection()
            ' sId is ByRef and cleared before the call, so the caller gets back only what
            ' AddContact writes into it.
            sId = String.Empty
            Dim nTemp As Long = oApiContact.AddContact(oApiContact, sId)
            ' CInt throws OverflowException for a Long outside the Int32 range, which the Catch
            ' below records.
            oResult.value = CInt(nTemp)
            ' A nonzero code is taken as failure and the API object's CPException is copied; zero
            ' leaves the result free of errors.
            If nTemp <> 0 Then
                oResult.WSException.CopyError(oApiContact.CPException, False)
            End If
            If oResult.WSException.LogLevel > CPLogLevelType.VerboseMode Then
                oResult.WSException.SetLogs(CPLogLevelType.DebugMode, oResult.value.ToString(), "")
            End If
        Catch e As Exception
            oResult.WSException.CopyError(e, False)
        Finally
            oApiContact = Nothing
        End Try
        ' Logs are written only when logging is enabled on the result.
        If oResult.WSException.LogLevel > CPLogLevelType.None Then
            oResult.WSException.WriteLogs(False)
        End If
        AddContact = oResult
    End Function

    <WebMethod()> Public Function UpdateContact(ByVal oContact As ApiContact) As WSInt32
        Const METHOD_NAME As String = "Contact.asmx.vb.UpdateContact: "
        Dim oApiContact As ApiContact
        Dim oResult As New WSInt32()
        oResult.WSException = New WSException(New StackFrame(True))
        Try
            ' Unlike AddContact, the contact is serialized for the log on every call, whatever the
            ' log level.
            oResult.WSException.SetLogs(CPLogLevelType.VerboseMode, "P1=" & WSException.SerializeToXML(oContact), "")
            ' A Nothing contact is reported with error -1 and no update is tried.
            If IsNothing(oContact) Then
                oResult.WSException.SetError(-1, "", False)
            Else
                oApiContact = New ApiContact
                oApiContact = oContact
                oApiContact.ContactExists = True 'PSS ID #20564
                oApiContact.CPConnection = getConnection()
                ' As in AddContact, the same object is both instance and argument, and a nonzero
                ' code pulls in CPException.
                Dim nTemp As Long = oApiContact.UpdateContact(oApiContact)
                oResult.value = CInt(nTemp)
                If nTemp <> 0 Then
                    oResult.WSException.CopyError(oApiContact.CPException, False)
                End If
                oResult.WSException.SetLogs(CPLogLevelType.DebugMode, oResult.value.ToString(), "")
            End If
        Catch e As Exception
            oResult.WSException.CopyError(e, False)
        Finally
            oApiContact = Nothing
            ' Logs are written in Finally, so the Nothing-contact branch is logged too.
            oResult.WSException.WriteLogs(False)
        End Try
        UpdateContact = oResult
    End Function

    <WebMethod()> Public Function DeleteContact(ByVal sContactId As String) As WSInt32
        Const METHOD_NAME As String = "Contact.asmx.vb.DeleteContact: "
        Dim oResult As New WSInt32()
        oResult.WSException = New WSException(New StackFrame(True))
        Try
            oResult.WSException.SetLogs(CPLogLevelType.VerboseMode, "P1=" & sContactId, "")
            sContactId = COMUtility.ValidatedId(sContactId, False, False)
            If Len(sContactId) = 0 Then
                oResult.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "", False)
            Else
                Dim oApiContact As New Albezo.CysaLia.ApiContact
                oApiContact.CPConnection = getConnection()
                Dim nTemp As Long = oApiContact.DeleteContact(sContactId)
                oResult.value = CInt(nTemp)
                ' Here the returned code itself becomes the error number instead of CPException
                ' being copied; a return of 5 is reported as error 5 with value 5.
                If nTemp <> 0 Then
                    oResult.WSException.SetError(CInt(nTemp), "", False)
                End If
                oResult.WSException.SetLogs(CPLogLevelType.DebugMode, oResult.value.ToString(), "")
            End If
        Catch e As Exception
            oResult.WSException.CopyError(e, False)
        End Try
        oResult.WSException.WriteLogs(False)
        DeleteContact = oResult
    End Function

    <WebMethod()> Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        Const METHOD_NAME As String = "Contact.asmx.vb.CreateByXML : "
        Dim oResult As New WSInt32()
        ' Uses the inherited mWSEx and copies it into the result only at the end.
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, sXML, "sXML String:")
            ' A Nothing sXML throws NullReferenceException on Length, which lands in the Catch; an
            ' empty string is recorded as a missing parameter.
            If sXML.Length = 0 Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If
            apiObj = New Albezo.CysaLia.ApiContact()
            apiObj.CPConnection = getConnection()
            ' sId is ByRef, so whatever CreateByXML writes to it is returned to the caller.
            oResult.value = apiObj.CreateByXML(sXML, sId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            ' apiObj can still be Nothing if the exception came before it was created, hence the
            ' check; otherwise its recorded error is merged as well.
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ' On failure value carries mWSEx's error number, so the failure code can be read from
            ' value alone.
            oResult.value = mWSEx.Number
        Finally
            apiObj = Nothing
            ' Copied unconditionally, unlike Exists, which copies only when an error exists.
            oResult.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oResult
    End Function

    <WebMethod()> Public Function UpdateByXML(ByVal sXML As String, ByVal sContactId As String) As WSInt32
        Const METHOD_NAME As String = "Contact.asmx.vb.UpdateByXML : "
        Dim oResult As New WSInt32()
        mWSEx.SetSource(New StackFrame())
        Try
            ' Only a placeholder is logged, not the XML content.
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, "XML String", "sXML:")
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, "Value: " & sContactId, "sContactId:")
            ' Or and And evaluate both sides, so a Nothing sXML throws on Length and lands in the
            ' Catch. Trim of Nothing gives an empty string, so a missing or blank contact id
            ' passes, while a non-blank id must pass IsValidId; sXML "<x/>" with sContactId ""
            ' passes, and an empty sXML fails.
            If sXML.Length = 0 Or (Trim(sContactId).Length > 0 And Not COMUtility.IsValidId(sContactId, False)) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Missing or invalid parameter", True, "")
            End If

            apiObj = New Albezo.CysaLia.ApiContact()
            apiObj.CPConnection = getConnection()
            ' The possibly empty contact id is handed to UpdateByXML unchanged.
            oResult.value = apiObj.UpdateByXML(sXML, sContactId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            If apiObj IsNot Nothing AndAlso apiObj.CPException.HasError() Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            oResult.value = mWSEx.Number
        Finally
            apiObj = Nothing
            oResult.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oResult
    End Function

    <WebMethod()> Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        Const METHOD_NAME As String = "Contact.asmx.vb.GetIdByUDFText: "
        Dim stackTrace As StackFrame = New StackFrame()
        mWSEx.SetSource(stackTrace)

        Dim oResult As New WSString()
        oResult.WSException.SetSource(stackTrace)

        ' This local apiObj hides the class field and is created before Try, so the Catch can read
        ' its CPException without a Nothing check.
        Dim apiObj As New Albezo.CysaLia.ApiContact()
        Try
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, sUDFField, "sUDFField:")
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, sUDFValue, "sUDFValue:")
            apiObj.CPConnection = getConnection()
            oResult.value = apiObj.GetIdByUDFText(sUDFField, sUDFValue)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
            If apiObj.CPException.HasError() = True Then
                mWSEx.CopyError(apiObj.CPException, False)
            End If
            ' Any exception yields an empty id string.
            oResult.value = String.Empty
        Finally
            If mWSEx.HasError() Then
                oResult.WSException.CopyError(mWSEx, False)
            End If
            mWSEx.WriteLogs(False)
            apiObj = Nothing
        End Try
        Return oResult
    End Function

    <WebMethod()> Public Function GetXMLStructure() As WSString
        Const METHOD_NAME As String = "Contact.asmx.vb.GetXMLStructure : "
        Dim oResult As New WSString()
        mWSEx.SetSource(New StackFrame())
        Try
            apiObj = New Albezo.CysaLia.ApiContact()
            apiObj.CPConnection = getConnection()
            ' Takes no input; the structure text comes entirely from ApiContact.GetXMLStructure.
            oResult.value = apiObj.GetXMLStructure()
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oResult.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oResult
    End Function

    <WebMethod()> Public Function GetByXML(ByVal sXML As String, ByVal sContactId As String) As WSString
        Const METHOD_NAME As String = "Contact.asmx.vb.GetByXML : "
        Dim oResult As New WSString()
        mWSEx.SetSource(New StackFrame())
        Try
            ' Both arguments are logged as one comma-joined string, and neither is checked before
            ' the API call.
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, sXML & "," & sContactId, "sXML, sContactId:")
            apiObj = New Albezo.CysaLia.ApiContact()
            apiObj.CPConnection = getConnection()
            oResult.value = apiObj.GetByXML(sXML, sContactId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oResult.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        GetByXML = oResult
    End Function

    <WebMethod()> Public Function SetPropertiesByXml(ByVal sXML As String) As WSContact
        Const METHOD_NAME As String = "Contract.asmx.vb.SetPropertiesByXml : "
        ' oResult only holds the status code from SetPropertiesByXML, with -1 until the call
        ' returns; the method returns oContact instead.
        Dim oResult As New WSInt32()
        oResult.value = -1

        Dim oContact As New WSContact()
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.VerboseMode, sXML, "sXML:")
            ' Trim of Nothing yields an empty string, so a Nothing sXML is reported as missing
            ' rather than throwing.
            If Trim(sXML).Length = 0 Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "[sXML]", True, "")
            End If
            apiObj = New Albezo.CysaLia.ApiContact()
            apiObj.CPConnection = getConnection()
            ' A return of 0 means success, and the populated apiObj itself becomes the returned
            ' contact; clearing the field in Finally does not affect oContact.value. Any other
            ' code, say 3, is recorded as error 3.
            oResult.value = apiObj.SetPropertiesByXML(sXML, True)
            If oResult.value = 0 Then
                oContact.value = apiObj
            Else
                mWSEx.SetError(oResult.value, "Error in SetPropertiesByXML", True, "")
            End If

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oResult.WSException.CopyError(mWSEx, False)
            ' The internal status result and the returned contact both receive the same error.
            oContact.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oContact
    End Function

End Class

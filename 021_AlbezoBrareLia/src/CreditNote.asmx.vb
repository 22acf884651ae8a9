' Exposes credit-note lookups as ASMX web methods. Each method creates an ApiCreditNote, gives it
' the connection from getConnection, calls the matching lookup and wraps the outcome in a result.
' Errors are gathered in the inherited mWSEx and merged with the API object's CPException. In
' Finally they are copied into the result's WSException and the shared apiObj field is cleared.
Imports System.Web
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

''' <summary>
''' Result wrapper for a single credit note, used by both single-note lookups; value stays Nothing
''' when nothing is found.
''' </summary>
Public Class WSCreditNote
    Inherits WSReturnBase
    Public Property value As ApiCreditNote
End Class

<WebService(Namespace:="http://albezo.com/albezo/BrareLia/CreditNote")>
Public Class CreditNote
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
    <System.Diagnostics.DebuggerStepThrough()>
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
    ''' Holds the ApiCreditNote for the call in progress; each method creates it and sets it back to
    ''' Nothing in Finally.
    ''' </summary>
    Private apiObj As ApiCreditNote

    <WebMethod()>
    Public Function GetCreditNotes(ByVal status As ApiInvoice.ObraVanStatus) As WSDataSet
        Const METHOD_NAME As String = "CreditNote.asmx.vb.GetCreditNotes : "

        Dim oResult As New WSDataSet()
        mWSEx.SetSource(New StackFrame())
        Try
            If IsNothing(status) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Misssing or invalid parameter", True, "")
            End If

            mWSEx.SetLogs(CPLogLevelType.VerboseMode, status, "status:")

            apiObj = New ApiCreditNote()
            apiObj.CPConnection = getConnection()

            Dim oARCreditNotes As Data.DataSet
            oARCreditNotes = apiObj.GetCreditNotes(status)

            ' Only a Nothing DataSet or one with no tables counts as Return_Datanull; a table with
            ' zero rows is still returned, unlike Contact.GetContacts.
            If oARCreditNotes Is Nothing OrElse oARCreditNotes.Tables.Count = 0 Then
                mWSEx.SetError(ErrorNumber.Return_Datanull, "", False, "")
            Else
                oResult.value = oARCreditNotes
            End If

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

    <WebMethod()>
    Public Function GetCreditNoteById(ByVal sCreditNoteId As String) As WSCreditNote
        Const METHOD_NAME As String = "CreditNote.asmx.vb.GetCreditNoteById: "

        Dim oResult As New WSCreditNote()
        mWSEx.SetSource(New StackFrame())
        Try
            ' IsValidId is called with True as its second argument here, while the contact id
            ' checks pass False.
            If Not COMUtility.IsValidId(sCreditNoteId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "Misssing or invalid parameter", True, "")
            End If

            apiObj = New ApiCreditNote()
            apiObj.CPConnection = getConnection()

            oResult.value = apiObj.GetCreditNoteById(sCreditNoteId)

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

    <WebMethod()>
    Public Function GetCreditNote(ByVal sCreditNoteNumber As String) As WSCreditNote
        Const METHOD_NAME As String = "CreditNote.asmx.vb.GetCreditNote : "

        Dim oResult As New WSCreditNote
        mWSEx.SetSource(New StackFrame())

        Try
            ' A number shorter than two characters is flagged on the result's own exception rather
            ' than on mWSEx; a Nothing number throws on Length and is handled by the Catch.
            If sCreditNoteNumber.Length < 2 Then
                oResult.WSException.SetError(ErrorNumber.Missing_Invalid_Parameter, "Misssing or invalid parameter", True)
            End If

            apiObj = New ApiCreditNote()
            apiObj.CPConnection = getConnection()

            oResult.value = apiObj.GetCreditNote(sCreditNoteNumber)

            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing

            ' mWSEx errors are then copied into the same exception that may already hold the
            ' parameter error.
            oResult.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oResult
    End Function
End Class

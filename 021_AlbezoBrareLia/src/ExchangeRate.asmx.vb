' Offers web methods to add, update and look up currency exchange rates. Each method checks its
' arguments and records failures on the shared mWSEx with codes such as -1 or -10. It then creates
' a fresh ApiExchangeRate, connects it through getConnection and delegates the work. In Finally it
' clears apiObj, copies mWSEx into the reply wrapper unconditionally and writes the logs.
Imports System.Web.Services
Imports Albezo.BrareLia.mBrareLia
Imports Albezo.CysaLia

<System.Web.Services.WebService(Namespace:="http://albezo.example/albezo/BrareLia/ExchangeRate")> _
Public Class ExchangeRate
    Inherits WSBase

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
    Private components As System.ComponentModel.IContainer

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
    ''' Shared working object; every method creates its own and sets it back to Nothing in Finally.
    ''' </summary>
    Private apiObj As ApiExchangeRate

    <WebMethod()> _
    Function Add(ByVal oExchangeRate As ApiExchangeRate) As WSString
        Dim sReturn As String = ""
        Dim returnObj As New WSString

        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            ' A missing rate object is recorded as error -1.
            If (IsNothing(oExchangeRate)) Then mWSEx.SetError(-1, , True)

            apiObj = New ApiExchangeRate
            apiObj.CPConnection = getConnection()
            ' Add returns a string that is passed back as the reply value; an empty string is
            ' treated as failure and recorded as -1.
            sReturn = apiObj.Add(oExchangeRate)
            returnObj.value = sReturn

            If sReturn.Length = 0 Then
                mWSEx.SetError(-1, , True)
            End If
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)

        Finally
            apiObj = Nothing
            returnObj.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return returnObj
    End Function

    <WebMethod()> _
    Function Update(ByVal oExchangeRate As ApiExchangeRate) As WSInt32
        Dim returnObj As New WSInt32

        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            If (IsNothing(oExchangeRate)) Then mWSEx.SetError(-1, , True)

            apiObj = New ApiExchangeRate
            apiObj.CPConnection = getConnection()
            ' Update returns 0 on success. Any other value becomes the error code as-is while also
            ' staying in the reply: a result of 3 gives value 3 and error 3.
            returnObj.value = apiObj.Update(oExchangeRate)
            If (returnObj.value <> 0) Then mWSEx.SetError(returnObj.value)
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)

        Finally
            apiObj = Nothing
            returnObj.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return returnObj
    End Function

    <WebMethod()> _
    Function GetExchangeRateId(ByVal BaseCurrencyCode As String, ByVal ToCurrencyCode As String, ByVal SDate As Date) As WSString
        Dim returnObj As New WSString

        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            ' The two codes must total at least six characters, for example "USD" plus "EUR" is 6
            ' and passes while "US" plus "EUR" is 5 and records -10. Dates on or before 1/1/1753
            ' are also rejected. A Nothing code makes .Length throw, and the Catch turns that into
            ' the reply's error.
            If (BaseCurrencyCode.Length + ToCurrencyCode.Length) < 6 OrElse Not IsDate(SDate) OrElse SDate <= #1/1/1753# Then mWSEx.SetError(-10, , True)

            apiObj = New ApiExchangeRate
            apiObj.CPConnection = getConnection()
            returnObj.value = apiObj.GetExchangeRateId(BaseCurrencyCode, ToCurrencyCode, SDate)
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)

        Finally
            apiObj = Nothing
            returnObj.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return returnObj
    End Function

    <WebMethod()> _
   Function GetExchangeRateByDate(ByVal BaseCurrencyCode As String, ByVal ToCurrencyCode As String, ByVal SDate As Date) As WSString
        Dim returnObj As New WSString

        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            ' Same argument rule as GetExchangeRateId: combined code length of at least 6 and a
            ' date after 1/1/1753, otherwise -10.
            If (BaseCurrencyCode.Length + ToCurrencyCode.Length) < 6 OrElse Not IsDate(SDate) OrElse SDate <= #1/1/1753# Then mWSEx.SetError(-10, , True)

            apiObj = New ApiExchangeRate
            apiObj.CPConnection = getConnection()
            returnObj.value = apiObj.GetExchangeRateByDate(BaseCurrencyCode, ToCurrencyCode, SDate)
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)

        Finally
            apiObj = Nothing
            returnObj.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return returnObj
    End Function

    <WebMethod()> _
    Function GetExRate(ByVal sBaseCurr As String, ByVal sToCurr As String, ByVal ActionDate As Date) As WSExchangeRate
        Dim returnObj As New WSExchangeRate

        mWSEx.SetSource(New System.Diagnostics.StackFrame())

        Try
            ' An unset Date (1/1/0001) falls on or before 1/1/1753 and is rejected with -1.
            If ActionDate <= #1/1/1753# Then mWSEx.SetError(-1, , True)
            ' Len returns 0 for Nothing, so a missing target code is rejected without throwing.
            ' The base code must be exactly 3 characters ("USD" passes, "US" fails), while the
            ' target only needs to be non-empty.
            If (Len(sBaseCurr) <> 3) OrElse (Len(sToCurr) = 0) Then mWSEx.SetError(-1, , True)

            apiObj = New ApiExchangeRate
            apiObj.CPConnection = getConnection()
            returnObj.value = apiObj.GetExRate(sBaseCurr, sToCurr, ActionDate)
            ' A lookup that finds no rate returns Nothing and is reported as -10.
            If returnObj.value Is Nothing Then
                mWSEx.SetError(-10)
            End If
            mWSEx.CopyError(apiObj.CPException)

        Catch ex As Exception
            mWSEx.CopyError(ex)

        Finally
            apiObj = Nothing
            returnObj.WSException.CopyError(mWSEx)
            mWSEx.WriteLogs()
        End Try
        Return returnObj
    End Function

    ''' <summary>
    ''' Reply wrapper for GetExRate: value holds the rate object found, or Nothing, with error
    ''' details from WSReturnBase.
    ''' </summary>
    Public Class WSExchangeRate
        Inherits WSReturnBase

        Private _value As ApiExchangeRate

        Public Property value() As ApiExchangeRate
            Get
                Return _value
            End Get
            Set(ByVal Value As ApiExchangeRate)
                _value = Value
            End Set
        End Property
    End Class

End Class

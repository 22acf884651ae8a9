Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Contract for a control that builds its own HTML string for a browser language.
''' </summary>
Public Interface IWebControl

#Region " Properties "

    ''' <summary>
    ''' Http Accept Language. Ex: "en-US".
    ''' </summary>
    Property HttpAcceptLanguage() As String

#End Region

#Region " Methods "

    ''' <summary>
    ''' Build the HTML
    ''' </summary>
    Function ToHTML() As String

#End Region

End Interface

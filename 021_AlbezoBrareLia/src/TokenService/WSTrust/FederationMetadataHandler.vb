Imports System.Web
Imports System.Web.Services

Namespace TokenService.WSTrust
    Public Class FederationMetadataHandler
        Implements System.Web.IHttpHandler

        ''' <summary>
        ''' False makes ASP.NET use a fresh handler for each request rather than reusing this
        ''' instance.
        ''' </summary>
        Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
            Get
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
            Dim oApiException As New CysaLia.ApiException

            oApiException.SetSource(New System.Diagnostics.StackFrame)

            Try
                ' Metadata is published only when the application runs in SSO mode.
                If CommonServices.SSO.SSOUtility.IsSSO Then
                    ' Serializes the token service configuration's federation metadata directly
                    ' into the response stream.
                    CustomSecurityTokenServiceConfiguration.Current.SerializeMetadata(context.Response.OutputStream)
                Else
                    ' Headers and any buffered output are cleared first, so the explanation is
                    ' sent on its own as HTML.
                    context.Response.ClearHeaders()
                    context.Response.Clear()
                    context.Response.ContentType = "text/html"
                    context.Response.Write("Federation metadata is not valid - BrareLias must be set to SSO")
                End If
            Catch ex As Exception
                ' Errors are logged but not rethrown, so the client gets whatever had already been
                ' written to the response before the failure.
                oApiException.CopyError(ex)
            Finally
                If oApiException.HasError Then
                    oApiException.WriteLogs()
                End If
            End Try
        End Sub
    End Class
End Namespace

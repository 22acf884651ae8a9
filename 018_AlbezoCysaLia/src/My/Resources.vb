Namespace My.Resources

    ''' <summary>
    ''' The part's resources: the API error catalog (Resources/cpExceptions.txt, embedded).
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property cpExceptions() As String
            Get
                ' Each access reopens and rereads the embedded resource; nothing is cached between
                ' calls.
                Using oStream As System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("Albezo.CysaLia.cpExceptions.txt")
                    ' If the manifest resource name is not found, the stream is Nothing and
                    ' callers get an empty catalog rather than an exception.
                    If oStream Is Nothing Then Return String.Empty
                    Using oReader As New System.IO.StreamReader(oStream)
                        Return oReader.ReadToEnd()
                    End Using
                End Using
            End Get
        End Property

    End Module

End Namespace

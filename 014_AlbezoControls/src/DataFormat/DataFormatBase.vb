' Defines the shared settings for value formatters: a format string, a flag choosing between the
' current and installed UI culture, and an optional fixed culture. Subclasses override both Format
' overloads and read these protected fields directly.
Namespace DataFormat

    Public MustInherit Class DataFormatBase
        Implements IDataFormat

        Protected m_sFormatString As String
        ''' <summary>
        ''' Defaults to True, so subclasses fall back to the current UI culture unless this is
        ''' cleared.
        ''' </summary>
        Protected m_bFormatByLocalSetting As Boolean = True
        Protected m_Culture As System.Globalization.CultureInfo

        Public Property FormatString() As String Implements IDataFormat.FormatString
            Get
                Return m_sFormatString
            End Get
            Set(ByVal Value As String)
                m_sFormatString = Value
            End Set
        End Property

        Public Property FormatByLocalSetting() As Boolean Implements IDataFormat.FormatByLocalSetting
            Get
                Return m_bFormatByLocalSetting
            End Get
            Set(ByVal Value As Boolean)
                m_bFormatByLocalSetting = Value
            End Set
        End Property

        Public Property Culture() As System.Globalization.CultureInfo Implements IDataFormat.Culture
            Get
                Return m_Culture
            End Get
            Set(ByVal Value As System.Globalization.CultureInfo)
                m_Culture = Value
            End Set
        End Property

        ''' <summary>
        ''' Both Format overloads here have empty bodies and return Nothing; only a subclass
        ''' override produces text.
        ''' </summary>
        Public Overridable Function Format(ByVal Value As Object) As String Implements IDataFormat.Format
        End Function

        Public Overridable Function Format(ByVal Value As Object, ByVal Culture As System.Globalization.CultureInfo) As String Implements IDataFormat.Format
        End Function

    End Class

End Namespace

' Formats date values with the stored format string. It returns an empty string for values whose
' text is empty, and otherwise picks a culture in this order: the argument, then the stored
' culture, then the current or installed UI culture depending on the flag.
Namespace DataFormat

    Public Class DatetimeFormat
        Inherits DataFormatBase

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' FormatByLocalSetting arrives as a String and is converted to Boolean on assignment, so
        ''' "True" or "False" work and other text throws InvalidCastException.
        ''' </summary>
        Public Sub New(ByVal FormatString As String, ByVal FormatByLocalSetting As String)
            MyBase.FormatString = FormatString
            MyBase.FormatByLocalSetting = FormatByLocalSetting
        End Sub

        Public Sub New(ByVal FormatString As String, ByVal FormatByLocalSetting As String, ByVal Culture As System.Globalization.CultureInfo)
            MyBase.FormatString = FormatString
            MyBase.FormatByLocalSetting = FormatByLocalSetting
            MyBase.Culture = Culture
        End Sub

        Public Overrides Function Format(ByVal Value As Object) As String
            Return Format(Value, m_Culture)
        End Function

        Public Overrides Function Format(ByVal Value As Object, ByVal Culture As System.Globalization.CultureInfo) As String
            Dim ret As String

            ' A value of Nothing throws here, because ToString is called on it before any check.
            If Value.ToString.Equals(String.Empty) Then
                ret = String.Empty
            Else
                ' Implicit conversion; a value that cannot become a DateTime throws
                ' InvalidCastException.
                Dim temp As DateTime = Value

                If Culture Is Nothing Then
                    If m_bFormatByLocalSetting Then
                        Culture = System.Globalization.CultureInfo.CurrentUICulture
                    Else
                        Culture = System.Globalization.CultureInfo.InstalledUICulture
                    End If
                End If
                ret = temp.ToString(m_sFormatString, Culture)
            End If
            Return ret
        End Function

    End Class

End Namespace

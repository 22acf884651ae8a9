' Formats numeric values with the stored format string and a resolved culture. Values whose text
' is empty give an empty string. Otherwise the culture comes from the argument, then the stored
' culture, then the current or installed UI culture depending on the flag. The value is then
' formatted by its exact runtime type name. For example, Int32 1234 with "N2" under en-US gives
' "1,234.00".
Namespace DataFormat

    Public Class NumericFormat
        Inherits DataFormatBase

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' As in DatetimeFormat, the String flag is converted to Boolean, so only "True" or "False"
        ''' text is accepted.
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

            ' This check runs before anything else, so a value of Nothing throws
            ' NullReferenceException here.
            If Value.ToString.Equals(String.Empty) Then
                ret = String.Empty
            Else
                If Culture Is Nothing Then
                    If m_bFormatByLocalSetting Then
                        Culture = System.Globalization.CultureInfo.CurrentUICulture
                    Else
                        Culture = System.Globalization.CultureInfo.InstalledUICulture
                    End If
                End If

                ' Matching is by exact type name, so each numeric type needs its own case; a Byte,
                ' for example, does not match any of them.
                Select Case Value.GetType.ToString
                    Case "System.Int16"
                        ret = CType(Value, Int16).ToString(m_sFormatString, Culture)
                    Case "System.Int32"
                        ret = CType(Value, Int32).ToString(m_sFormatString, Culture)
                    Case "System.Int64"
                        ret = CType(Value, Int64).ToString(m_sFormatString, Culture)
                    Case "System.UInt16"
                        ret = CType(Value, UInt16).ToString(m_sFormatString, Culture)
                    Case "System.UInt32"
                        ret = CType(Value, UInt32).ToString(m_sFormatString, Culture)
                    Case "System.UInt64"
                        ret = CType(Value, UInt64).ToString(m_sFormatString, Culture)
                    Case "System.Decimal"
                        ret = CType(Value, Decimal).ToString(m_sFormatString, Culture)
                    Case "System.Single"
                        ret = CType(Value, [Single]).ToString(m_sFormatString, Culture)
                    Case "System.Double"
                        ret = CType(Value, [Double]).ToString(m_sFormatString, Culture)
                    Case "System.DBNull"
                        ret = String.Empty
                    Case Else
                        ' Unmatched types are converted to plain text with no format applied, so a
                        ' Byte 5 comes out as "5" whatever the format string says.
                        ret = CType(Value, String)
                End Select
            End If
            Return ret
        End Function

    End Class

End Namespace

' Turns a value into text using FormatString and a culture, held in Culture or passed per call;
' FormatByLocalSetting is a flag implementers read.
Namespace DataFormat
    Public Interface IDataFormat

#Region " Properties "

        Property FormatString() As String
        Property FormatByLocalSetting() As Boolean
        Property Culture() As System.Globalization.CultureInfo

#End Region

#Region " Methods "

        Function Format(ByVal Value As Object) As String
        Function Format(ByVal Value As Object, ByVal Culture As System.Globalization.CultureInfo) As String

#End Region

    End Interface
End Namespace

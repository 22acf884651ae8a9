' Stand-in for Microsoft.VisualBasic.Compatibility.VB6.Format, which Mono does not have (nor is it
' served as a package). Mono's own Strings.Format does not read a string as a number or date (it
' gives back the format itself), so it does not serve for VB6.Format("1234.5", "#,##0.00").
' This file is compiled into 016 (AlbezoLegacyInterface) as source, as a Friend module, where
' Export.vb calls it through its import alias VB6. Only the member the suite calls is here.
' VB6 rules: text that reads as a number is formatted as a number and text that reads as a date
' as a date, with VB6's date letters (m month, n minute, AM/PM); other text takes > (upper case)
' and < (lower case).
Imports System.Text

Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    Friend Module Support

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Style = ">" Then Return UCase(CStr(Expression))
            If Style = "<" Then Return LCase(CStr(Expression))
            If TypeOf Expression Is String Then
                If IsNumeric(Expression) Then
                    Expression = CDbl(Expression)
                ElseIf IsDate(Expression) Then
                    Expression = CDate(Expression)
                Else
                    Return Expression
                End If
            End If
            If TypeOf Expression Is Date Then
                Return Strings.Format(Expression, DateStyle(Style))
            End If
            Return Strings.Format(Expression, Style)
        End Function

        ' VB6 date letters in .NET's terms: m/mm after an hour are minutes, otherwise months; n is
        ' the minute; AM/PM and A/P the designator. Quoted text and named formats stay as they are.
        Private Function DateStyle(ByVal sStyle As String) As String
            Dim sb As New StringBuilder()
            Dim bAfterHour As Boolean
            Dim i As Integer = 0
            While i < Len(sStyle)
                Dim c As Char = sStyle(i)
                If c = """"c OrElse c = "'"c Then
                    Dim iEnd As Integer = sStyle.IndexOf(c, i + 1)
                    If iEnd < 0 Then iEnd = Len(sStyle) - 1
                    sb.Append(sStyle, i, iEnd - i + 1)
                    i = iEnd
                ElseIf String.Compare(sStyle, i, "AM/PM", 0, 5, True) = 0 Then
                    sb.Append("tt")
                    i += 4
                ElseIf String.Compare(sStyle, i, "A/P", 0, 3, True) = 0 Then
                    sb.Append("t")
                    i += 2
                ElseIf c = "h"c OrElse c = "H"c Then
                    sb.Append(c)
                    bAfterHour = True
                ElseIf c = "m"c OrElse c = "M"c Then
                    sb.Append(If(bAfterHour, "m"c, "M"c))
                    If i + 1 >= Len(sStyle) OrElse Char.ToLower(sStyle(i + 1)) <> "m"c Then bAfterHour = False
                ElseIf c = "n"c OrElse c = "N"c Then
                    sb.Append("m"c)
                ElseIf Char.IsLetter(c) Then
                    sb.Append(c)
                    bAfterHour = False
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

    End Module

End Namespace

Imports System.EnterpriseServices
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Web
Imports System.Math

''' <summary>
''' The fixed Guid is the identity COM clients use for this class, so changing it breaks existing
''' registrations.
''' </summary>
<ComVisible(True)> _
<Guid("D708E1CE-9DEC-44a1-B71E-84161C880AF1")> _
Public Class CPDecimal_Base
    Const msOBJECT_NAME As String = "CPDecimal Class"
    Public Function USNumStringToLocalNumStr(ByVal Num As String) As String
        ' 1033 is en-US, so input strings must always use a period decimal separator. The result
        ' is rendered in the server culture so that a later CDec, which reads the current culture,
        ' parses it back. For example, "1234.5" on a server using comma decimals gives "1234,5",
        ' which CDec reads as 1234.5.
        Return Convert.ToString(Decimal.Parse(Num, System.Globalization.CultureInfo.GetCultureInfo(1033)), System.Globalization.CultureInfo.CurrentCulture)
    End Function
    'This function is called when the Server passes a (formatted) number
    'to be displayed in the Browser. i.e. A query (server-side) wishes to
    'display a number in a spreadsheet grid control (Browser-side).
    'The Browser prefers the number formatted according to is the local format -
    'passthe Browser's Locale.
    Function ServerNumStrToBrowserNumStr(ByVal Num As String, ByVal UserLCID As Integer) As String
        'Attempt to change the number already sent to us formatted according to the
        'server's regional numeric format variables to the same number formatted
        'according to the browser's formatting conventions

        On Error GoTo L0
        ServerNumStrToBrowserNumStr = Convert.ToString(Decimal.Parse(Num, System.Globalization.CultureInfo.CurrentCulture), System.Globalization.CultureInfo.GetCultureInfo(UserLCID))

        Exit Function
L0:
        ServerNumStrToBrowserNumStr = Num
        ' Resume Next lands on Exit Function, so any parse failure returns the input string
        ' unchanged.
        Resume Next
    End Function
    'This function is called when the Browser wishes to return a formatted
    'number to the server. The number was originally formatted according to the
    'local format, but the server expects the number to be formatted according
    'to the server's regional format variables.
    Function BrowserNumStrToServerNumStr(ByVal Num As String, ByVal UserLCID As Integer) As String
        'Attempt to change the number already sent to us formatted according to the
        'browser's regional numeric format variables to the same number formatted
        'according to the server's formatting conventions
        Return Convert.ToString(Decimal.Parse(Num, System.Globalization.CultureInfo.GetCultureInfo(UserLCID)), System.Globalization.CultureInfo.CurrentCulture)

        BrowserNumStrToServerNumStr = Num
        Resume Next
    End Function
    Public Function CP_Add(ByVal Num1 As Object, ByVal Num2 As Object, Optional ByVal nRound As Short = -1) As Object
        Dim vFinalNumber As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)
        Num2 = COMUtils.SimplifyField(Num2)

        'Assume that both parameters are still string type
        'Convert them to numeric values so the mathemetics
        'work properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Or (TypeOf Num1 Is String AndAlso String.IsNullOrEmpty(Num1)) Then Num1 = 0
        ' An empty or missing operand counts as 0, so the sum is the other operand.
        If IsNothing(Num2) Or IsDBNull(Num2) Or (TypeOf Num2 Is String AndAlso String.IsNullOrEmpty(Num2)) Then Num2 = 0

        ' Strings go through the US-format conversion, other numerics convert directly, and
        ' anything else falls back to Val.
        Dim nNum1 As Object = If(TypeName(Num1) = "String", CDec(USNumStringToLocalNumStr(Num1)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))
        Dim nNum2 As Object = If(TypeName(Num2) = "String", CDec(USNumStringToLocalNumStr(Num2)), If(IsNumeric(Num2), CDec(Num2), CObj(Val(Num2))))

        vFinalNumber = nNum1 + nNum2
        ' The default nRound of -1 skips rounding, while 0 rounds to a whole number.
        If nRound > -1 Then CP_Add = CP_Round(vFinalNumber, nRound) Else CP_Add = vFinalNumber
        Exit Function
L0:
        ' Overflow or an unparsable operand ends here, and the function value is left unset.
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
    End Function
    Public Function CP_Subtract(ByVal Num1 As Object, ByVal Num2 As Object, Optional ByVal nRound As Short = -1) As Object
        Dim vFinalNumber As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)
        Num2 = COMUtils.SimplifyField(Num2)

        'Assume that both parameters are still string type
        'Convert them to numeric values so the mathemetics
        'work properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Or (TypeOf Num1 Is String AndAlso String.IsNullOrEmpty(Num1)) Then Num1 = 0
        If IsNothing(Num2) Or IsDBNull(Num2) Or (TypeOf Num2 Is String AndAlso String.IsNullOrEmpty(Num2)) Then Num2 = 0

        Dim nNum1 As Object = If(TypeName(Num1) = "String", CDec(USNumStringToLocalNumStr(Num1)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))
        Dim nNum2 As Object = If(TypeName(Num2) = "String", CDec(USNumStringToLocalNumStr(Num2)), If(IsNumeric(Num2), CDec(Num2), CObj(Val(Num2))))

        vFinalNumber = nNum1 - nNum2
        If nRound > -1 Then CP_Subtract = CP_Round(vFinalNumber, nRound) Else CP_Subtract = vFinalNumber
        Exit Function
L0:
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
    End Function
    Public Function CP_Multiply(ByVal Num1 As Object, ByVal Num2 As Object, Optional ByVal nRound As Short = -1) As Object
        Dim vFinalNumber As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)
        Num2 = COMUtils.SimplifyField(Num2)

        'Assume that both parameters are still string type
        'Convert them to numeric values so the mathemetics
        'work properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Or (TypeOf Num1 Is String AndAlso String.IsNullOrEmpty(Num1)) Then Return 0
        ' A missing factor returns 0 at once, before any rounding.
        If IsNothing(Num2) Or IsDBNull(Num2) Or (TypeOf Num2 Is String AndAlso String.IsNullOrEmpty(Num2)) Then Return 0

        Dim nNum1 As Object = If(TypeName(Num1) = "String", CDec(USNumStringToLocalNumStr(Num1)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))
        Dim nNum2 As Object = If(TypeName(Num2) = "String", CDec(USNumStringToLocalNumStr(Num2)), If(IsNumeric(Num2), CDec(Num2), CObj(Val(Num2))))

        vFinalNumber = nNum1 * nNum2
        If nRound > -1 Then CP_Multiply = CP_Round(vFinalNumber, nRound) Else CP_Multiply = vFinalNumber
        Exit Function
L0:
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
    End Function
    Public Function CP_Divide(ByVal Num1 As Object, ByVal Num2 As Object, Optional ByVal nRound As Short = -1) As Object
        Dim vFinalNumber As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)
        Num2 = COMUtils.SimplifyField(Num2)

        'Assume that both parameters are still string type
        'Convert them to numeric values so the mathemetics
        'work properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Or (TypeOf Num1 Is String AndAlso String.IsNullOrEmpty(Num1)) Then Return 0
        ' A missing divisor becomes 0, so the division below raises an error and goes to L0.
        If IsNothing(Num2) Or IsDBNull(Num2) Or (TypeOf Num2 Is String AndAlso String.IsNullOrEmpty(Num2)) Then Num2 = 0

        Dim nNum1 As Object = If(TypeName(Num1) = "String", CDec(USNumStringToLocalNumStr(Num1)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))
        Dim nNum2 As Object = If(TypeName(Num2) = "String", CDec(USNumStringToLocalNumStr(Num2)), If(IsNumeric(Num2), CDec(Num2), CObj(Val(Num2))))

        vFinalNumber = CDec(nNum1 / nNum2)
        If nRound > -1 Then CP_Divide = CP_Round(vFinalNumber, nRound) Else CP_Divide = vFinalNumber
        Exit Function
L0:
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
    End Function
    Public Function CP_Round(ByVal Num1 As Object, Optional ByVal nRound As Short = -1) As Object
        Dim vFinalNumber As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)

        'Assume that both parameters are still string type
        'Convert them to numeric values so the mathemetics
        'work properly. Also, handle null values.
        Dim sTemp As String = String.Empty
        If IsNothing(Num1) Or IsDBNull(Num1) Or (TypeOf Num1 Is String AndAlso String.IsNullOrEmpty(Num1)) Then Return 0

        Dim nNum1 As Object = If(TypeName(Num1) = "String", CDec(USNumStringToLocalNumStr(Num1)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))
        ' Any nRound below 1, including the default -1, rounds to whole numbers. For example,
        ' 1234.567 with nRound 0 gives "1235", which becomes 1235.
        If nRound < 1 Then
            sTemp = FormatNumber(nNum1, 0, TriState.True, TriState.False, TriState.False)
        Else
            ' Grouping is off and negatives use a minus sign, so the text holds only a sign,
            ' digits and the decimal separator when CDec reads it back in the same culture.
            sTemp = FormatNumber(nNum1, nRound, TriState.True, TriState.False, TriState.False)
        End If
        vFinalNumber = CDec(sTemp)
        CP_Round = vFinalNumber
        Exit Function
L0:
        ' On failure the simplified input is returned unrounded, and nothing is logged.
        CP_Round = Num1
    End Function
    Public Function CP_FormatBigNumber(ByVal usrLCID As Integer, ByVal Num1 As Object, Optional ByVal NumDigitsAfterDecimal As Integer = -1, Optional ByRef IncludeLeadingDigit As TriState = TriState.UseDefault, Optional ByRef UseParensForNegativeNumbers As TriState = TriState.UseDefault, Optional ByRef GroupDigits As TriState = TriState.UseDefault) As String
        Dim sFinalNumStr As String
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)

        'Assume that the parameter is multi-type
        'Convert it to Decimal so the formatting 
        'works properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Then Return ""

        Dim dNum1 As Decimal
        If TypeName(Num1) = "String" Then
            dNum1 = CDec(USNumStringToLocalNumStr(Num1))
        Else
            dNum1 = CDec(Num1)
        End If

        'At this point, dNum1 is a Decimal
        Dim NumberFormat As NumberFormatInfo = CType(System.Globalization.CultureInfo.GetCultureInfo(usrLCID).NumberFormat.Clone, System.Globalization.NumberFormatInfo)
        ' Cultures from GetCultureInfo are read-only, hence the clone before any setting changes.
        ' NumberDecimalDigits accepts only 0 to 99.
        If NumDigitsAfterDecimal >= 0 Then NumberFormat.NumberDecimalDigits = max(0, min(99, NumDigitsAfterDecimal))
        ' New Integer(0) {} is a one-element array holding 0, not an empty array. A group size of
        ' 0 turns grouping off.
        If GroupDigits = TriState.False Then NumberFormat.NumberGroupSizes = New Integer(0) {}
        If GroupDigits = TriState.True Then NumberFormat.NumberGroupSizes = New Integer() {3}
        If UseParensForNegativeNumbers = TriState.False Then NumberFormat.NumberNegativePattern = 1
        If UseParensForNegativeNumbers = TriState.True Then NumberFormat.NumberNegativePattern = 0

        ' With NumDigitsAfterDecimal at -1, the culture's own digit count applies. For example,
        ' 1234567.891 with 1033 and 2 digits gives "1,234,567.89".
        Return dNum1.ToString("N", NumberFormat)
L0:
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
    End Function
    Public Function CP_parseBigLocalNumber(ByVal usrLCID As Integer, ByVal Num1 As Object, Optional ByVal bToStr As Integer = -1) As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)

        'Convert it to Decimal so the formatting 
        'works properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Or String.IsNullOrEmpty(Num1) Then Return 0

        ' Strings are read in the browser culture and re-rendered in the server culture for CDec.
        ' A string that does not parse ends at L0.
        Dim nNum As Object = If(TypeName(Num1) = "String", CDec(BrowserNumStrToServerNumStr(Num1, usrLCID)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))

        ' Str always uses a period decimal separator and adds a leading space for non-negative
        ' values.
        If bToStr > 0 Then CP_parseBigLocalNumber = Str(nNum) Else CP_parseBigLocalNumber = nNum
        Exit Function
L0:
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
        ' The result is then the string "NaN" rather than a number, so callers must check its
        ' type.
        CP_parseBigLocalNumber = "NaN"
    End Function
    Public Function Compare(ByVal Num1 As Object, ByVal Num2 As Object) As Short
        Dim nResult As Object
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)
        Num2 = COMUtils.SimplifyField(Num2)

        'Assume that both parameters are still string type
        'Convert them to numeric values so the comparison 
        'works properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Then Num1 = 0
        If IsNothing(Num2) Or IsDBNull(Num2) Then Num2 = 0

        ' Unlike CP_Add, an empty string is not mapped to 0 here. It reaches the US-format parse,
        ' fails, and goes to L0.
        Dim nNum1 As Object = If(TypeName(Num1) = "String", CDec(USNumStringToLocalNumStr(Num1)), If(IsNumeric(Num1), CDec(Num1), CObj(Val(Num1))))
        Dim nNum2 As Object = If(TypeName(Num2) = "String", CDec(USNumStringToLocalNumStr(Num2)), If(IsNumeric(Num2), CDec(Num2), CObj(Val(Num2))))

        ' Only the sign of the difference matters. For example, "2.5" against 3 gives -1.
        nResult = nNum1 - nNum2
        If nResult > 0 Then
            Compare = 1
        ElseIf nResult < 0 Then
            Compare = -1
        Else
            Compare = 0
        End If

        Exit Function
L0:
        If Err.Number Then COMUtils.RaiseErrorToEventLog(True)
        Compare = "NaN"
    End Function
    Public Function CP_Str(ByVal Num1 As Object) As String
        On Error GoTo L0

        Num1 = COMUtils.SimplifyField(Num1)

        'Convert it to Decimal so the formatting 
        'works properly. Also, handle null values.
        If IsNothing(Num1) Or IsDBNull(Num1) Then Return ""

        ' Strings pass through untouched, with no culture conversion.
        If TypeName(Num1) = "String" Then Return CStr(Num1)

        ' Trim removes the leading space that Str adds. For example, Str(1.5) is " 1.5", which
        ' becomes "1.5".
        Return Trim(Str(Num1))
L0:
        CP_Str = ""
    End Function
End Class

Imports System.Globalization
Imports System.Threading
Imports Xunit

Public Class CPDecimalTests

    <Fact>
    Public Sub ArithmeticIsExactAndReadsUSNumbersInAnyCulture()
        Dim saved = Thread.CurrentThread.CurrentCulture
        Try
            ' A French thread culture, whose decimal separator is a comma, shows that text is
            ' still read as US-formatted.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
            Dim oDecimal As Object = CreateObject("CPUtility.CPDecimal")

            ' Text is read as US-formatted whatever the server's culture; the sums are Decimal.
            Assert.Equal(0.3D, oDecimal.CP_Add("0.1", "0.2"))
            ' "1,000.25" is read with its group separator: 1.5 + 1000.25 = 1001.75.
            Assert.Equal(1001.75D, oDecimal.CP_Add("1.5", "1,000.25"))
            Assert.Equal(-0.5D, oDecimal.CP_Subtract("2.5", 3))
            Assert.Equal(2.5D, oDecimal.CP_Divide("10", "4"))
            ' 1.005 × 3 = 3.015, kept to two decimals as 3.02.
            Assert.Equal(3.02D, oDecimal.CP_Multiply("1.005", 3, 2))
            Assert.Equal(1235D, oDecimal.CP_Round("1234.567"))
            Assert.Equal(-1S, oDecimal.Compare("2.5", 3))
            ' Numbers typed in the browser's culture come back as numbers.
            Assert.Equal(1234.5D, oDecimal.CP_parseBigLocalNumber(1031, "1.234,5"))
        Finally
            ' The culture is restored so later tests, run one at a time, do not inherit fr-FR.
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub FormatsForTheUsersCulture()
        Dim oDecimal As Object = CreateObject("ObraVan.CPDecimal")
        Assert.Equal("1,234,567.89", oDecimal.CP_FormatBigNumber(1033, "1234567.891", 2))
        Assert.Equal("1.234.567,89", oDecimal.CP_FormatBigNumber(1031, "1234567.891", 2))
        ' The fifth argument set to True puts a negative number in parentheses.
        Assert.Equal("(1,234.50)", oDecimal.CP_FormatBigNumber(1033, -1234.5D, 2, TriState.UseDefault, TriState.True))
        ' The sixth argument set to False turns off digit grouping, giving 1234567.9 with one
        ' decimal.
        Assert.Equal("1234567.9", oDecimal.CP_FormatBigNumber(1033, 1234567.891D, 1, TriState.UseDefault, TriState.UseDefault, TriState.False))
        ' DBNull formats as an empty string.
        Assert.Equal("", oDecimal.CP_FormatBigNumber(1033, DBNull.Value))
    End Sub

    <Fact>
    Public Sub DivisionByZeroIsRaisedToTheCaller()
        Dim oDecimal As Object = CreateObject("CPContractor.CPDecimal")
        ' Dividing by zero reaches the test as an exception whose message carries the description.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() oDecimal.CP_Divide("1", "0"))
        Assert.Contains("Description: Attempted to divide by zero.", ex.Message)
    End Sub

End Class

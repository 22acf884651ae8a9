Imports Xunit

''' <summary>
''' ApiResource's configurable fields: SaveUDF saves the XML it is given, else the object's own UDF
''' data, and reports that there is nothing to save when it has neither.
''' </summary>
Public Class ApiResourceTests

    <Fact>
    Public Sub SaveUDF_WithNoXmlAndNoUDFData_ReportsNothingToSave()
        Dim res As New ApiResource()

        Assert.Equal(-15, res.SaveUDF())
        Assert.False(res.CPException.HasError())
    End Sub

End Class

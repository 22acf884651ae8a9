''' <summary>
''' CPTax.TaxLink: UpdateTaxLink's result is 0 for success and anything else for an error.
''' </summary>
Public Class TaxLinkTests

    ''' <summary>
    ''' An update that writes nothing (an id missing, or no columns) reports failure before it
    ''' reaches the database.
    ''' </summary>
    <Xunit.Fact>
    Public Sub AnUpdateThatWritesNothingReportsFailure()
        Dim oTaxLink As Object = CreateObject("CPTax.TaxLink")
        Xunit.Assert.Equal(-1, CInt(oTaxLink.UpdateTaxLink(Nothing, "TaxLink", "", "{00000000-0000-0000-0000-000000000013}")))
        Xunit.Assert.Equal(-1, CInt(oTaxLink.UpdateTaxLink(Nothing, "TaxLink", "{00000000-0000-0000-0000-000000000016}", "{00000000-0000-0000-0000-000000000013}")))
    End Sub

End Class

Imports Xunit

Public Class MetadataTests

    <Fact>
    Public Sub FieldRulesShapeTheControls()
        ' Rules as LoadMetadaValidation keeps them: mandatory|not editable|locked after entry|min|max|
        ' duplicate check|field format|hidden|caption.
        Dim oMetadata As New Metadata With {
            .EntityValidation = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Customer|Name", "1|0|1|0|50|0|0|0|Customer name"},
                {"Customer|Code", "0|1|0|0|10|0|0|0|Code"},
                {"Customer|Phone", "0|0|0|0|20|0|3|0|Phone"},
                {"Customer|Region", "1|0|0|0|0|0|0|1|Region|East"}}}

        ' The mandatory flag adds no attribute. Only the ID and MAXLENGTH, taken from the max
        ' field (50), are written.
        Assert.Equal("ID=""Customer|Name"" MAXLENGTH=50", oMetadata.SetFieldAttributes("Customer|Name", 0))
        ' The lookup ignores case, but the ID keeps the caller's spelling. With "locked after
        ' entry" set, level 5 disables the field while level 0 does not.
        Assert.Equal("ID=""customer|name"" DISABLED=TRUE  MAXLENGTH=50", oMetadata.SetFieldAttributes("customer|name", 5))
        ' Code is not editable, so it is always disabled. The True argument appends "TA" to the
        ' ID.
        Assert.Equal("ID=""Customer|CodeTA"" DISABLED=TRUE  MAXLENGTH=10", oMetadata.SetFieldAttributes("Customer|Code", 0, True))
        ' Field format 3 writes the ime-mode style in place of MAXLENGTH, even though max is 20.
        Assert.Equal("ID=""Customer|Phone"" STYLE=""ime-mode:disabled""", oMetadata.SetFieldAttributes("Customer|Phone", 0))
        Assert.Equal("ID=""Customer|Region"" STYLE='VISIBILITY:HIDDEN'", oMetadata.SetFieldAttributes("Customer|Region", 0))
        ' A field with no rule gives an empty string.
        Assert.Equal(String.Empty, oMetadata.SetFieldAttributes("Customer|Fax", 0))

        Assert.Equal("* ", oMetadata.IsMandatory("Customer|Name"))
        ' A hidden field gets no "* " marker even when mandatory, while IsFieldMandatory still
        ' reports true.
        Assert.Equal("", oMetadata.IsMandatory("Customer|Region"))
        Assert.True(oMetadata.IsFieldMandatory("Customer|Region"))
        Assert.True(oMetadata.IsHidden("Customer|Region"))
        Assert.True(oMetadata.IsDisabled("Customer|Code", 0))

        Dim label As New System.Web.UI.WebControls.Label
        ' For a hidden field the label itself is hidden, and the text comes back with the required
        ' marker span in front.
        Assert.Equal("<span class='asprequired'>*</span>Region", oMetadata.SetLabelAttributes(label, "Customer|Region", "Region", False))
        Assert.False(label.Visible)
    End Sub

    <Fact>
    Public Sub RulesAreLoadedFromTheDatabase()
        Dim oMetadata As New Metadata
        ' The rules are read from the database, so the unreachable server's network error (its
        ' message holds "SNI") comes through.
        Assert.Contains("SNI", Assert.ThrowsAny(Of Exception)(Function() oMetadata.LoadMetadaValidation("Customer,Project", "E")).Message)
    End Sub

End Class

Imports Xunit

''' <summary>
''' The lists the API reads through ADO (skills, invoices, knowledge items, ...) come back as
''' DataSets: COMUtility.Recordset2DataSet copies the recordset's rows, typed by the ADO field types.
''' </summary>
Public Class COMUtilityTests

    <Fact>
    Public Sub Recordset2DataSet_CopiesTheRecordsetRowsAndTypes()
        Dim rs As New ADODB.Recordset()
        rs.Fields.Append("SkillId", ADODB.DataTypeEnum.adGUID)
        rs.Fields.Append("Description", ADODB.DataTypeEnum.adVarWChar, 50)
        rs.Fields.Append("Hours", ADODB.DataTypeEnum.adNumeric)
        rs.Open()
        For Each sName As String In {"Design", "Testing"}
            rs.AddNew()
            rs.Fields("SkillId").Value = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"
            rs.Fields("Description").Value = sName
            rs.Fields("Hours").Value = 7.5D
            rs.Update()
        Next
        rs.MoveFirst()

        Dim ds As DataSet = COMUtility.Recordset2DataSet(rs, "Skills")

        Dim tbl As DataTable = ds.Tables("Skills")
        Assert.Equal(2, tbl.Rows.Count)
        Assert.Equal(New Guid("6F9619FF-8B86-D011-B42D-00C04FC964FF"), tbl.Rows(0)("SkillId"))
        Assert.Equal("Testing", tbl.Rows(1)("Description"))
        Assert.Equal(7.5D, tbl.Rows(1)("Hours"))
        Assert.Null(COMUtility.Recordset2DataSet("not a recordset"))
    End Sub

    ''' <summary>
    ''' A broken rule's API error code and field: the metadata rules name them in the rule's URI
    ''' (codes and fields in the same order), older rules in the rule name or the description.
    ''' </summary>
    <Fact>
    Public Sub GetApiErrorCode_PairsEachCodeWithItsField()
        StartWebRuntime()
        Dim sField As String = String.Empty

        Assert.Equal(-17S, COMUtility.GetApiErrorCode("rule://TimeEntity/Description?ApiErrorCode=-80;-81&ApiErrorField=Description;Comments", "Required.", sField))
        Assert.Equal("Required. -80: Description; -81: Comments", sField)

        ' A rule name that is no URI and starts with the code.
        Assert.Equal(-17S, COMUtility.GetApiErrorCode("ApiErrorCode=-80", "Required.", sField))
        Assert.Equal("Required. -80: ", sField)

        ' A description that starts with its code and field block.
        sField = Nothing
        Assert.Equal(-17S, COMUtility.GetApiErrorCode("Required", "{ApiErrorCode=-80;ApiErrorField=Phone}", sField))
        Assert.StartsWith("{ApiErrorCode=-80;ApiErrorField=Phone} -80:", sField)
    End Sub

    ''' <summary>
    ''' Every *ByXML call cleans its XML first: text and attribute values are written back encoded,
    ''' so the cleaned XML reads the same values; comments are dropped.
    ''' </summary>
    <Fact>
    Public Sub CleanXMLString_WritesTheValuesBackEncoded()
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(COMUtility.CleanXMLString("<contact id=""a&amp;b""><name>O'Brien &amp; Søn &lt;1&gt;</name><!-- note --></contact>"))

        Assert.Equal("a&b", doc.DocumentElement.GetAttribute("id"))
        Assert.Equal("O'Brien & Søn <1>", doc.DocumentElement("name").InnerText)
        Assert.Equal(1, doc.DocumentElement.ChildNodes.Count)
    End Sub

End Class

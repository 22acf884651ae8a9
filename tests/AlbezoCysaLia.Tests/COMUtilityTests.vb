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

End Class

Imports System.Xml
Imports Albezo.BusinessServices.ConfigurableFields
Imports Albezo.CommonServices.CPException
Imports Albezo.CommonServices.DataTypes
Imports Albezo.CommonServices.Enumerations
Imports Xunit

''' <summary>Configurable fields (UDFs) of a record: configuration, values, save, containers, formulas.</summary>
Public Class ConfigurableFieldsTests

    Private Const TaskId As String = "{30000003-0000-0000-0000-0000000000a1}"

    Private Shared Function TaskFields() As ConfigurableFields
        ' Builds a new object on each call, so no test shares fields or loaded sections with
        ' another. Entity, EntityId and ResourceId are the header values that
        ' RecordHeaderIsCheckedBeforeTheDatabase leaves out or spoils one at a time.
        Return New ConfigurableFields With {.Entity = CPEntity.Task, .EntityId = TaskId, .ResourceId = ResourceId}
    End Function

    Private Shared Function Errors(ByVal ex As CPException) As String()
        ' Keeps only error-level log entries whose message starts with "ErrorNo=", and returns the
        ' text after the first ": ", with repeats removed. For example, "ErrorNo=N: Text1 exceeds
        ' the maximum length." gives "Text1 exceeds the maximum length.". The tests compare these
        ' arrays in order, so they depend on the order in which the messages were logged. A
        ' message without ": " gets IndexOf -1, so the text is cut from index 1.
        Return ex.Logs.Where(Function(l) l.Level = CPLogLevelType.ErrorMessage AndAlso l.Message.StartsWith("ErrorNo=")).Select(Function(l) l.Message.Substring(l.Message.IndexOf(": ") + 2)).Distinct().ToArray()
    End Function

    Private Shared Function Field(ByVal name As String, ByVal format As CPFieldType, ByVal item As Object) As CPFieldItem
        ' Item is untyped: code fields carry a CPCode with its CodeItems, and text, numeric and
        ' date fields carry a CPText.
        Return New CPFieldItem With {.FieldName = name, .FieldFormat = format, .Item = item}
    End Function

    <Fact>
    Public Sub ConfigurationAndValuesAreReadFromTheDatabase()
        ' Each call is passed to ReachesServer as a lambda, so it runs inside ReachesServer and
        ' not here.
        Assert.True(ReachesServer(Sub() TaskFields().GetUDFConfigString("Edit", "")))
        Assert.True(ReachesServer(Sub() TaskFields().GetUDFValue("")))
    End Sub

    <Fact>
    Public Sub ContainerListIsReadForTheEntity()
        ' The record's own entity reuses the sections once loaded; before that, and for another
        ' entity, they are read.
        Dim udf As ConfigurableFields = TaskFields()
        Assert.True(ReachesServer(Sub() udf.GetUDFContainerList("Task")))
        ' Once Sections is set, asking for the record's own entity must return that very array
        ' instance, which Assert.Same checks. Asking for "Project" must still go on to be read.
        udf.Sections = {New String() {" TSK E", "1", "2"}}
        Assert.Same(udf.Sections, udf.GetUDFContainerList("Task"))
        Assert.True(ReachesServer(Sub() udf.GetUDFContainerList("Project")))
    End Sub

    <Fact>
    Public Sub RecordHeaderIsCheckedBeforeTheDatabase()
        ' Every invalid header value is recorded, and the call fails with the last one.
        Dim noHeader As CPException = Assert.Throws(Of CPException)(Function() New ConfigurableFields().GetUDFValue(""))
        ' With nothing set, both ResourceId and Entity are recorded, in that order, before the
        ' exception ends the call.
        Assert.Equal({"[ResourceId]", "[Entity]"}, Errors(noHeader))

        ' An EntityId that is not a GUID is refused.
        Dim badId As CPException = Assert.Throws(Of CPException)(Function() New ConfigurableFields With {.Entity = CPEntity.Task, .EntityId = "task 7", .ResourceId = ResourceId}.GetUDFValue(""))
        Assert.Contains("[EntityId]", badId.Message)

        ' An engagement's additional id is its billing office, and must be given.
        Dim engagement As CPException = Assert.Throws(Of CPException)(Function() New ConfigurableFields With {.Entity = CPEntity.Engagement, .EntityId = TaskId, .ResourceId = ResourceId}.GetUDFValue(""))
        ' The Engagement entity needs AdditionalId, which is left out here.
        Assert.Contains("[AdditionalId/BillingOfficeId]", engagement.Message)

        ' A save needs the record's id.
        Dim noRecord As CPException = Assert.Throws(Of CPException)(Function() New ConfigurableFields With {.Entity = CPEntity.Task, .ResourceId = ResourceId}.Save(False))
        ' Save refuses a header that has no EntityId.
        Assert.Contains("EntityId is not valid", noRecord.Message)
    End Sub

    <Fact>
    Public Sub SaveWritesTheValuesAsSaveXmlAndStoresThem()
        Dim udf As ConfigurableFields = TaskFields()
        Dim priority As New CPCode With {.ItemName = "Priority"}
        priority.CodeItems.Add(New CodeItem("High", "30000003-0000-0000-0000-0000000000c1", True))
        priority.CodeItems.Add(New CodeItem("Low", "30000003-0000-0000-0000-0000000000c2", False))
        udf.Fields = New CPFields From {
            {"Code1", Field("Code1", CPFieldType.Code, priority)},
            {"Code2", Field("Code2", CPFieldType.Code, New CPCode With {.ItemName = "Region"})},
            {"Text1", Field("Text1", CPFieldType.Text, New CPText With {.Value = "Blue & green"})},
            {"Text2", Field("Text2", CPFieldType.Text, New CPText With {.Value = ""})},
            {"Number1", Field("Number1", CPFieldType.Numeric, New CPText With {.Value = "1234.5"})},
            {"Date1", Field("Date1", CPFieldType.DateTime, New CPText With {.Value = "2024-03-05"})}}

        Dim save As New XmlDocument
        ' InternalXmlSaveString is built from Fields and the header without any database call, so
        ' the save document can be checked here.
        save.LoadXml(udf.InternalXmlSaveString)
        Dim element As XmlElement = CType(save.SelectSingleNode("/root/element"), XmlElement)
        Assert.Equal(TaskId, element.GetAttribute("elementid"))
        ' No AdditionalId was set, so the attribute carries the empty GUID.
        Assert.Equal("00000000-0000-0000-0000-000000000000", element.GetAttribute("additionalid"))
        ' A code field without a selection still gets one node, with the empty id.
        Assert.Equal({"Code1=30000003-0000-0000-0000-0000000000c1", "Code2=00000000-0000-0000-0000-000000000000"},
                     element.SelectNodes("codes/code").Cast(Of XmlElement)().Select(Function(c) c.GetAttribute("itemname") & "=" & c.GetAttribute("codeid")).ToArray())
        ' Text2's empty value is written with delete="1", and Text1 with delete="0". GetAttribute
        ' returns the decoded value, so "&" is compared as written.
        Assert.Equal({"Text1|Blue & green|0", "Text2||1"},
                     element.SelectNodes("texts/text").Cast(Of XmlElement)().Select(Function(t) t.GetAttribute("itemname") & "|" & t.GetAttribute("value") & "|" & t.GetAttribute("delete")).ToArray())
        ' The numeric value comes through as given, "1234.5".
        Assert.Equal("1234.5", CType(element.SelectSingleNode("numbers/number"), XmlElement).GetAttribute("value"))
        ' The date "2024-03-05" is written month first with no leading zeros, as "3/5/2024".
        Assert.Equal("3/5/2024", CType(element.SelectSingleNode("dates/date"), XmlElement).GetAttribute("value"))

        ' Save(True) is only expected to reach the server once the document above has been built.
        Assert.True(ReachesServer(Sub() udf.Save(True)))
    End Sub

    <Fact>
    Public Sub SaveWithValidationRejectsValuesOutOfFormat()
        Dim udf As ConfigurableFields = TaskFields()
        ' Two items are selected on a single-select code, which produces "Code1 is not
        ' multi-selected field.".
        Dim singleSelect As New CPCode With {.ItemName = "Priority", .MultiSelect = False}
        singleSelect.CodeItems.Add(New CodeItem("High", "30000003-0000-0000-0000-0000000000c1", True))
        singleSelect.CodeItems.Add(New CodeItem("Low", "30000003-0000-0000-0000-0000000000c2", True))
        ' Each field breaks one rule. Number1 has 26 digits and is too long. Text1 has 13
        ' characters against a Maximum of 5. Text2 has 2 characters against a Minimum of 3.
        udf.Fields = New CPFields From {
            {"Code1", Field("Code1", CPFieldType.Code, singleSelect)},
            {"Number1", Field("Number1", CPFieldType.Numeric, New CPText With {.Value = "12345678901234567890123456"})},
            {"Text1", Field("Text1", CPFieldType.Text, New CPText With {.Value = "Much too long", .Maximum = 5})},
            {"Text2", Field("Text2", CPFieldType.Text, New CPText With {.Value = "ab", .Minimum = 3})}}

        ' All four messages are logged before the exception is thrown, so the save refuses them
        ' together rather than stopping at the first.
        Dim ex As CPException = Assert.Throws(Of CPException)(Function() udf.Save(True))
        Assert.Equal({"Code1 is not multi-selected field.", "Number1 exceeds the maximum length.", "Text1 exceeds the maximum length.", "Text2 must exceed the minimum length."},
                     Errors(ex))

        ' A number that does not read as one fails the save.
        udf = TaskFields()
        udf.Fields = New CPFields From {{"Number1", Field("Number1", CPFieldType.Numeric, New CPText With {.Value = "twelve"})}}
        ' The messages are joined because the numeric message may sit among others, and only its
        ' presence is checked.
        Assert.Contains("Number1 is not Numeric.", String.Join("|", Errors(Assert.Throws(Of CPException)(Function() udf.Save(True)))))

        ' A date that does not read as one stops the check at once.
        udf = TaskFields()
        udf.Fields = New CPFields From {{"Date1", Field("Date1", CPFieldType.DateTime, New CPText With {.Value = "soon"})}}
        ' An unreadable date is checked on the exception's own Message, not through the logged
        ' entries.
        Assert.Contains("Date1 is not Date.", Assert.Throws(Of CPException)(Function() udf.Save(True)).Message)
    End Sub

    <Fact>
    Public Sub ConditionExpressionsAreCheckedAgainstThoseInScope()
        ' Only the name of the expression to validate is given; the lookup runs inside
        ' ReachesServer.
        Assert.True(ReachesServer(Sub() Call New UDFConditionExpression("Task", "").ValidateExpression("Big AND (Small OR Region)")))
    End Sub

    <Fact>
    Public Sub ConditionFormulaIsWrittenWithExpressionIds()
        ' The condition expressions in scope, as GetExpressions lists them.
        Dim expressions As New DataSet
        ' The columns stand in for the rows of condition expressions in scope: id, name, whether
        ' it is available to planning requests, and the field it reads.
        Dim table As DataTable = expressions.Tables.Add()
        table.Columns.Add("ConditionExpressionId", GetType(Guid))
        table.Columns.Add("ExpressionName", GetType(String))
        table.Columns.Add("AvailToPR", GetType(Boolean))
        table.Columns.Add("ExpressionField", GetType(String))
        Dim big As New Guid("30000003-0000-0000-0000-0000000000e1")
        Dim small As New Guid("30000003-0000-0000-0000-0000000000e2")
        Dim region As New Guid("30000003-0000-0000-0000-0000000000e3")
        table.Rows.Add(big, "Big", True, "Text4")
        table.Rows.Add(small, "Small", False, "Code2")
        table.Rows.Add(region, "Region", True, "Code7")

        Dim formula As New UDFConditionFormula("Task", "")
        ' Names become ids; Small is not available to planning requests, so neither is the formula.
        Assert.True(formula.ConvertDispFormulaToFormula("(Big AND Small) OR Big", "Code9", True, expressions, Nothing, New ArrayList From {"Code2"}))
        Assert.Equal("( {" & big.ToString().ToUpper() & "} AND {" & small.ToString().ToUpper() & "} ) OR {" & big.ToString().ToUpper() & "}", formula.Formula)
        ' Small has AvailToPR False, so the whole formula is not available to planning requests,
        ' even though Big is.
        Assert.False(formula.bUseInPR)

        ' A code expression is valid only on a code field laid out before the field it conditions.
        Assert.False(formula.ConvertDispFormulaToFormula("Big OR Region", "Code9", False, expressions, Nothing, New ArrayList From {"Code2"}))
    End Sub

End Class

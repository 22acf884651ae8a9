Imports Albezo.CommonServices.DataTypes
Imports Albezo.CommonServices.Enumerations
Imports Xunit

Public Class CPExceptionTests

    <Fact>
    Public Sub ErrorsCarryTheirMessageAndLeaveALog()
        Dim ex As New CPException.CPException
        Assert.False(ex.HasError())

        ex.SetError(-10, "Customer C-1")
        Assert.True(ex.HasError())
        Assert.Equal(-10, ex.Number)
        Assert.Equal("Record is not found: Customer C-1", ex.Message)
        Assert.Equal(CByte(CPLogLevelType.ErrorMessage), ex.Logs(0).Level)
        Assert.Equal("ErrorNo=-10; Message=Record is not found: Customer C-1", ex.Logs(0).Message)
        Assert.Same(ex, Assert.Throws(Of CPException.CPException)(Sub() ex.SetError(-13, "", True)))

        ' Copying from another layer's error keeps its number, message and logs.
        Dim caller As New CPException.CPException
        caller.SetLog(CPLogLevelType.InputParameters, "B073", "Feature")
        Assert.Equal(-13, caller.CopyError(ex))
        Assert.Equal("Invalid Id", caller.Message)
        Assert.Equal("Feature:B073", caller.Logs(0).Message)

        ' The same error held as a plain Exception is copied the same way; Nothing copies nothing.
        Dim general As New CPException.CPException
        Assert.Equal(-13, general.CopyError(CType(ex, Exception)))
        Assert.Equal("Invalid Id", general.Message)
        Assert.Equal(-1, general.CopyError(CType(Nothing, Exception)))

        ' It crosses a serialization boundary with its number and message.
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Using stream As New IO.MemoryStream
            formatter.Serialize(stream, ex)
            stream.Position = 0
            Dim copy As CPException.CPException = CType(formatter.Deserialize(stream), CPException.CPException)
            Assert.Equal(-13, copy.Number)
            Assert.Equal("Invalid Id", copy.Message)
        End Using

        ' A plain exception becomes error -1 with its message.
        Dim other As New CPException.CPException
        Assert.Equal(-1, other.CopyError(New InvalidOperationException("Timeout expired")))
        Assert.Equal(-1, other.Number)
        Assert.Equal("Timeout expired", other.Message)
    End Sub

    <Fact>
    Public Sub DataTypesKeepTheirRules()
        ' A log message set later is cut at 4000 characters.
        Dim logs As New CPLogs
        Assert.Equal(0, logs.AddLog(CPLogLevelType.Warning, "first"))
        Assert.Equal(1, logs.AddLog(CPLogLevelType.Checkpoint, "second"))
        logs(1).Message = New String("x"c, 5000)
        Assert.Equal(4000, logs(1).Message.Length)

        ' A code field's selected items keep the list order.
        Dim code As New CPCode
        code.CodeItems.AddRange({New CodeItem("Open", "O", True), New CodeItem("Held", "H", False), New CodeItem("Closed", "C", True)})
        Assert.Equal({"O", "C"}, code.SelectedItems.Select(Function(i) i.Value))
        Assert.Equal(CPFieldType.Code, code.FieldFormat)
    End Sub

End Class

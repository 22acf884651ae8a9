Imports Xunit

''' <summary>
''' ApiResourcePayroll.GetById reads the payroll settings of the resource through the resource entity;
''' without an id it reads those of the resource the object already holds, as SetValues asks it to.
''' </summary>
Public Class ApiResourcePayrollTests

    <Fact>
    Public Sub GetById_WithoutAnId_ReadsTheObjectsOwnResource()
        Dim payroll As New ApiResourcePayroll()
        payroll.CPConnection = ConnectedAsWebService()
        payroll.ResourceId = "{11111111-2222-3333-4444-555555555555}"

        ' The resource entity is read through the data portal, which fails here without its server.
        Assert.Throws(Of ApiException)(Function() payroll.GetById())
        Assert.Contains("Csla.DataPortal.Run", payroll.CPException.StackTrace)
    End Sub

End Class

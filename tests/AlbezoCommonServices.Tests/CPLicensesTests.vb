Imports System.IO
Imports Xunit

Public Class CPLicensesTests

    <Fact>
    Public Sub NoLicenceWithoutAUserOrARegistration()
        Dim oLicenses As New CPLicenses
        Dim file As New MemoryStream(Text.Encoding.UTF8.GetBytes("REGISTRATION_KEY=10000001-0000-0000-0000-000000000001;"))

        Assert.Equal(CInt(CPLicenses.CP_IMPORT_STATUS.INVALID_USER), oLicenses.ImportLicense(file, ""))
        ' The registration stands in the database; without it nothing is imported or counted.
        Assert.ThrowsAny(Of Exception)(Function() oLicenses.ImportLicense(file, "{10000001-0000-0000-0000-000000000002}"))
        Assert.ThrowsAny(Of Exception)(Function() oLicenses.IsRegistered())
        Assert.ThrowsAny(Of Exception)(Function() oLicenses.GetLicensesAvailable("B073"))
        ' Not a pilot installation: no pilot end date applies.
        Assert.False(oLicenses.CheckPilotExpired("01/01/2000"))
    End Sub

End Class

Imports Xunit

''' <summary>
''' ApiContact: the checks of its input run before any lookup, and a failed check ends the call with
''' its own code in the return value and in CPException.
''' </summary>
Public Class ApiContactTests

    <Fact>
    Public Sub GetIdByUDFText_StopsAtAnEmptyFieldOrValue()
        Dim contact As New ApiContact()

        Assert.Equal("", contact.GetIdByUDFText("", "PL-7"))

        Assert.Equal(-7, contact.CPException.Number)
    End Sub

    <Fact>
    Public Sub UpdateContact_ReturnsTheInvalidIdCode()
        Dim contact As New ApiContact()
        contact.ContactId = "C-1"
        contact.CPConnection = ConnectedAsWebService()
        ' The server settings the running service holds in its cache, so none is fetched from SQL Server.
        Albezo.CommonServices.CPCache.MemCacheExtension.CachePut(New Albezo.CommonServices.Shared.ServerSettingsInfoDTO With {.AlternateNameSeparator = ", ", .LoginServicesPath = "login", .SwaggerUIPath = "swagger/ui", .SwaggerPath = "swagger"},
                                   Albezo.CommonServices.CPCache.CacheKeys.ServerSettingsInfo, Albezo.CommonServices.CPCache.CacheRegion.EternalWithEvictionHigh, Nothing, False, True, Albezo.CommonServices.CPCache.CacheSerializer.Xml)

        Assert.Equal(-160, contact.UpdateContact(contact))
        Assert.Equal(-160, contact.CPException.Number)
    End Sub

End Class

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
        CacheServerSettings()

        Assert.Equal(-160, contact.UpdateContact(contact))
        Assert.Equal(-160, contact.CPException.Number)
    End Sub

End Class

Imports Albezo.Base.UIBase
Imports Xunit

''' <summary>
''' An API object's XML round trip and the errors its calls check, through ApiResourceRate:
''' SetPropertiesByXML fills the property bag from the template's elements (in the client's
''' culture), GetById needs a connection and a valid id and then reads through the common
''' services' name-value list from the configured database.
''' </summary>
Public Class ApiResourceRateTests

    Private Const RateXml As String =
        "<root><resourcerates><rate>" &
        "<active>false</active><comments>Senior &amp; lead</comments><currency>CAD</currency>" &
        "<dailybilling>1000,50</dailybilling><hourlybilling>125,75</hourlybilling><hourlycost>80</hourlycost>" &
        "<effectivedate>2024-03-01</effectivedate><rate1>1,5</rate1><overtimebilling></overtimebilling>" &
        "<resource><id>{6F9619FF-8B86-D011-B42D-00C04FC964FF}</id><name>Lee, Pat</name><alternatename>PL</alternatename></resource>" &
        "<bypassmetadatacheck>1</bypassmetadatacheck>" &
        "</rate></resourcerates></root>"

    <Fact>
    Public Sub SetPropertiesByXML_FillsThePropertyBagInTheClientCulture()
        Dim rate As New ApiResourceRate()
        rate.CPClientCulture = "fr-CA"
        rate.OverTimeBilling = 99

        Assert.Equal(0, rate.SetPropertiesByXML(RateXml))

        Assert.False(rate.Active)
        Assert.Equal("Senior & lead", rate.Comments)
        Assert.Equal("CAD", rate.Currency)
        Assert.Equal(1000.5D, rate.DailyBilling)
        Assert.Equal(125.75D, rate.HourlyBilling)
        Assert.Equal(80D, rate.HourlyCost)
        Assert.Equal(1.5D, rate.Rate1)
        Assert.Equal(99D, rate.OverTimeBilling) ' an empty decimal keeps its value
        Assert.Equal(New Date(2024, 3, 1), rate.EffectiveDate)
        Assert.Equal("{6F9619FF-8B86-D011-B42D-00C04FC964FF}", rate.Resource.Id)
        Assert.Equal("Lee, Pat", rate.Resource.Name)
        Assert.Equal(CPMetadataCheck.BypassAll, rate.BypassMetadataCheck)
    End Sub

    <Fact>
    Public Sub SetPropertiesByXML_ReadsTheBypassSwitchByName()
        Dim rate As New ApiResourceRate()
        rate.SetPropertiesByXML(RateXml.Replace("<bypassmetadatacheck>1</bypassmetadatacheck>", "<bypassmetadatacheck>CheckMandatoryOnly</bypassmetadatacheck>"))
        Assert.Equal(CPMetadataCheck.OnlyMandatory, rate.BypassMetadataCheck)
        rate.SetPropertiesByXML(RateXml.Replace("<bypassmetadatacheck>1</bypassmetadatacheck>", ""))
        Assert.Equal(CPMetadataCheck.CheckAll, rate.BypassMetadataCheck)
    End Sub

    <Fact>
    Public Sub SetPropertiesByXML_RefusesABadDocumentAndAnInvalidId()
        Dim rate As New ApiResourceRate()
        Assert.Throws(Of ApiException)(Function() rate.SetPropertiesByXML("<rate><currency>CAD</rate>"))
        Assert.Equal(-1, rate.CPException.Number)
        Assert.Contains("currency", rate.CPException.Message) ' the XML reader's complaint about the unclosed element

        Assert.Throws(Of ApiException)(Function() rate.SetPropertiesByXML("<rate><resourcerateid>R-1</resourcerateid></rate>"))
        Assert.Equal(-7, rate.CPException.Number)
        Assert.Equal("Missing or invalid parameter. Invalid ResourceRateId in xml string sXML", rate.CPException.Message)
    End Sub

    <Fact>
    Public Sub GetById_ReadsTheDatabase_AndLookupsRefuseWithoutConnection()
        Dim rate As New ApiResourceRate()
        rate.CPConnection = ConnectedAsWebService()

        ' The server settings and the rate are read from the server SQLSettings names, which does not
        ' answer. The object's CPException keeps the error (the exception thrown is disposed on the way out).
        Assert.Throws(Of ApiException)(Function() rate.GetById("{11111111-2222-3333-4444-555555555555}"))
        Assert.Equal(-1, rate.CPException.Number)
        Assert.Contains("DataPortal.Fetch failed", rate.CPException.Message)

        ' An object that was not handed a connection refuses before any query.
        Dim lookup As New ApiLookup()
        Assert.Equal("", lookup.GetUDF(Albezo.CommonServices.Enumerations.CPEntity.Expense, CPUDFReturnType.RetValues, "{11111111-2222-3333-4444-555555555555}"))
        Assert.Equal(-25, lookup.CPException.Number)
        Assert.Equal("No connection to the database.", lookup.CPException.Message)
    End Sub

End Class

Imports Albezo.BusinessServices.Product
Imports Albezo.CommonServices.CPCache
Imports Albezo.CommonServices.MetaDataV2
Imports Xunit

''' <summary>
''' ApiProduct.CreateProduct as the web service's Product.CreateProduct calls it: the API object runs its
''' own metadata validation, then hands the new product entity a bypass of the entity's metadata check.
''' The configured metadata makes the product's detail description (which CreateProduct does not write)
''' mandatory; it is put in the cache the business objects read before SQL Server, under the language,
''' company profile and application type the API object fills the context with.
''' </summary>
Public Class ApiProductTests

    Public Sub New()
        StartWebRuntime()
        Csla.ApplicationContext.GlobalContext.Clear()
        Csla.ApplicationContext.GlobalContext("CompanyProfile") = "ITD"
        Dim detail As New MetaDataEntityDTO With {
            .Entity = "Product", .BOName = "ProductEntity", .BOPropertyName = "ProductDetailDescription",
            .Field = "ProductDetailDescription", .FieldCaption = "Detail description", .Mandatory = "1",
            .SystemMandatory = "0", .DuplicateCheck = "0", .NotEditable = "0", .LockedAfterEntry = "0",
            .Hidden = "0", .Format = String.Empty}
        MemCache(Of List(Of MetaDataEntityDTO)).CachePut("EITDE~ProductEntity~", New List(Of MetaDataEntityDTO) From {detail}, CacheRegion.Metadata, Nothing, False, True, CacheSerializer.Json)
        CacheServerSettings()
    End Sub

    <Fact>
    Public Sub CreateProduct_SavesTheEntityWithoutItsOwnMetadataCheck()
        Dim product As New ApiProduct()
        product.ProductCategoryId = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"
        product.ProductStatus = "{11111111-2222-3333-4444-555555555555}"
        product.ProductName = "Widget"
        product.ProductCurrency = "USD"
        Dim api As New ApiProduct()
        api.CPConnection = ConnectedAsWebService()

        ' No broken rule held the entity back: it was saved, and the save failed at the server SQLSettings
        ' names (a broken rule would be listed, with -1 returned and nothing thrown).
        Dim thrown As ApiException = Assert.Throws(Of ApiException)(Function() api.CreateProduct(product, ""))
        Assert.Contains("DataPortal.Update failed", thrown.Message)
        Assert.DoesNotContain("RuleName:", api.CPException.Message)
    End Sub

    <Fact>
    Public Sub CreateProduct_StopsAtDataThatFailsValidation()
        Dim product As New ApiProduct()
        product.ProductCategoryId = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"
        product.ProductStatus = "{11111111-2222-3333-4444-555555555555}"
        product.ProductName = "Widget"
        product.ProductOpenDate = New Date(2024, 3, 1)
        product.ProductCloseDate = New Date(2024, 2, 1)
        Dim api As New ApiProduct()
        api.CPConnection = ConnectedAsWebService()
        Dim sProductId As String = ""

        ' Nothing is built or saved: no save reaches the server SQLSettings names.
        Assert.Equal(-7, api.CreateProduct(product, sProductId))
        Assert.Equal("", sProductId)
        Assert.Contains("The open date must be earlier than the close date.", api.CPException.Message)
    End Sub

    <Fact>
    Public Sub AFullMetadataCheckStillBreaksTheMandatoryRule()
        Csla.ApplicationContext.GlobalContext("Language") = "E"
        Csla.ApplicationContext.GlobalContext("CodeId") = "USA"
        Csla.ApplicationContext.GlobalContext("ApplicationType") = "E"
        Dim product As ProductEntity = ProductEntity.NewProduct()

        product.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)

        Assert.Contains("ApiErrorCode=-80", product.GetAllBrokenRules().Single().RuleName)
    End Sub

End Class

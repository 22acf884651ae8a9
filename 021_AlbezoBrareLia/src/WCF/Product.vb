' Publishes product operations as a service by delegating each method to one
' Albezo.BrareLia.Product instance created in the constructor. These operations cover lookups,
' team members, prices, currencies and user-defined fields. Every method forwards its arguments in
' the same order and returns the inner result untouched, so validation, logging and result values
' all come from that object. Some methods take the CysaLia.ApiProduct ByRef, so if the inner call
' assigns a different object, that object can reach the caller. Others identify a product by
' separate id strings.
Namespace WCF
Public Class Product
  Implements IProduct
  ''' <summary>
  ''' ReadOnly and set once in the constructor; every method below goes through this single
  ''' instance.
  ''' </summary>
  Private ReadOnly _product As Albezo.BrareLia.Product

  Public Sub New()
    _product = New Albezo.BrareLia.Product()

  End Sub

    ''' <summary>
    ''' GetProductIdByName returns only the id string, while GetProductByName and GetProductById
    ''' return the full BrareLia.Product.WSProduct.
    ''' </summary>
    Public Function GetProductIdByName(sName As String) As WSString Implements IProduct.GetProductIdByName
        Return _product.GetProductIdByName(sName)
    End Function

    ''' <summary>
    ''' Team, price and delete calls take the category id together with the product id and pass both
    ''' on unchanged.
    ''' </summary>
    Public Function GetProductTeam(sProductId As String, sProdCatId As String) As WSDataSet Implements IProduct.GetProductTeam
        Return _product.GetProductTeam(sProductId, sProdCatId)
    End Function

    Public Function GetProductPrice(sProductId As String, sProdCatId As String, sLang As String) As WSDataSet Implements IProduct.GetProductPrice
        Return _product.GetProductPrice(sProductId, sProdCatId, sLang)
    End Function

    Public Function GetPrefRes() As WSDataSet Implements IProduct.GetPrefRes
        Return _product.GetPrefRes()
    End Function

    Public Function GetProductByName(sProductName As String) As BrareLia.Product.WSProduct Implements IProduct.GetProductByName
        Return _product.GetProductByName(sProductName)
    End Function

    Public Function GetProductById(sProductId As String) As BrareLia.Product.WSProduct Implements IProduct.GetProductById
        Return _product.GetProductById(sProductId)
    End Function

    Public Function GetProducts(sCatId As String, sStatus As String) As WSDataSet Implements IProduct.GetProducts
        Return _product.GetProducts(sCatId, sStatus)
    End Function

    Public Function GetProductCategories() As WSDataSet Implements IProduct.GetProductCategories
        Return _product.GetProductCategories()
    End Function

    Public Function GetProductStatus() As WSDataSet Implements IProduct.GetProductStatus
        Return _product.GetProductStatus()
    End Function

    Public Function GetProductCurrency(sLang As String) As WSDataSet Implements IProduct.GetProductCurrency
        Return _product.GetProductCurrency(sLang)
    End Function

    Public Function GetResource() As WSDataSet Implements IProduct.GetResource
        Return _product.GetResource()
    End Function

    ''' <summary>
    ''' vProductId is ByRef so that an id assigned by the inner CreateProduct can come back to the
    ''' caller alongside the WSInt32 result.
    ''' </summary>
    Public Function CreateProduct(oCPProd As CysaLia.ApiProduct, ByRef vProductId As String) As WSInt32 Implements IProduct.CreateProduct
        Return _product.CreateProduct(oCPProd, vProductId)
    End Function

    ''' <summary>
    ''' ByRef lets the inner UpdateProduct replace the caller's ApiProduct reference.
    ''' </summary>
    Public Function UpdateProduct(ByRef oCPProd As CysaLia.ApiProduct) As WSInt32 Implements IProduct.UpdateProduct
        Return _product.UpdateProduct(oCPProd)
    End Function

    Public Function DeleteProduct(sProductId As String, sProdCatId As String) As WSInt32 Implements IProduct.DeleteProduct
        Return _product.DeleteProduct(sProductId, sProdCatId)
    End Function

    ''' <summary>
    ''' The member is added through the product object, passed ByRef, plus a resource id.
    ''' DelTeamMember below uses plain ids instead.
    ''' </summary>
    Public Function AddTeamMember(ByRef oCPProd As CysaLia.ApiProduct, sResourceId As String) As WSBoolean Implements IProduct.AddTeamMember
        Return _product.AddTeamMember(oCPProd, sResourceId)

    End Function


    ''' <summary>
    ''' The argument order here is category, product, resource. GetProductTeam and DeleteProduct
    ''' take product before category, so keep each order when calling.
    ''' </summary>
    Public Function DelTeamMember(sProdCatId As String, sProductId As String, sResourceId As String) As WSBoolean Implements IProduct.DelTeamMember
        Return _product.DelTeamMember(sProdCatId, sProductId, sResourceId)
    End Function

    ''' <summary>
    ''' curPrice goes through as a Decimal with no rounding or conversion in this layer. The product
    ''' object is ByRef, as in AddTeamMember.
    ''' </summary>
    Public Function AddProdPrice(ByRef oCPProd As CysaLia.ApiProduct, sProdCurId As String, sCurCode As String, curPrice As Decimal) As WSBoolean Implements IProduct.AddProdPrice
        Return _product.AddProdPrice(oCPProd, sProdCurId, sCurCode, curPrice)
    End Function

    ''' <summary>
    ''' The price row is identified by sProdCurId alone; no product id is passed.
    ''' </summary>
    Public Function UpdProdPrice(sProdCurId As String, sCurCode As String, curPrice As Decimal) As WSBoolean Implements IProduct.UpdProdPrice
        Return _product.UpdProdPrice(sProdCurId, sCurCode, curPrice)
    End Function

    ''' <summary>
    ''' Deletion takes the product id plus the price-currency id, in that order.
    ''' </summary>
    Public Function DelProdPrice(sProductId As String, sProdCurId As String) As WSBoolean Implements IProduct.DelProdPrice
        Return _product.DelProdPrice(sProductId, sProdCurId)
    End Function

    ''' <summary>
    ''' Takes the whole ApiProduct, ByVal, while GetProductTeam takes separate product and category
    ''' ids. Each forwards to its own inner method.
    ''' </summary>
    Public Function GetProdTeam(oCPProd As CysaLia.ApiProduct) As WSDataSet Implements IProduct.GetProdTeam
        Return _product.GetProdTeam(oCPProd)
    End Function

    ''' <summary>
    ''' GetProdCur and GetProductCurrency both take only a language code, yet each calls a different
    ''' inner method.
    ''' </summary>
    Public Function GetProdCur(sLang As String) As WSDataSet Implements IProduct.GetProdCur
        Return _product.GetProdCur(sLang)
    End Function

    ''' <summary>
    ''' Unlike the other wrappers' GetUDF, this one also takes the CPEntity value. The entity and
    ''' the CPUDFReturnType are forwarded unchanged.
    ''' </summary>
    Public Function GetUDF(entity As Albezo.CommonServices.Enumerations.CPEntity, retOption As Base.UIBase.CPUDFReturnType, entityId As String, actionResourceId As String) As WSString Implements IProduct.GetUDF
        Return _product.GetUDF(entity, retOption, entityId, actionResourceId)
    End Function

    Public Function GetUDFCodeOptions(sProductId As String, codeName As String, searchString As String) As WSString Implements IProduct.GetUDFCodeOptions
        Return _product.GetUDFCodeOptions(sProductId, codeName, searchString)
    End Function

    ''' <summary>
    ''' The UDF XML, the validate flag and the metadata-check option are forwarded together. This
    ''' class does no parsing of the XML.
    ''' </summary>
    Public Function SaveUDF(sxmlUDF As String, needValidate As Boolean, bypassMetadata As Base.UIBase.CPMetadataCheck) As WSInt32 Implements IProduct.SaveUDF
        Return _product.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
    End Function

    ''' <summary>
    ''' Looks up an id from a UDF field name and its text value; both strings are passed through as
    ''' given.
    ''' </summary>
    Public Function GetIdByUDFText(sUDFField As String, sUDFValue As String) As WSString Implements IProduct.GetIdByUDFText
        Return _product.GetIdByUDFText(sUDFField, sUDFValue)
    End Function
End Class
End Namespace

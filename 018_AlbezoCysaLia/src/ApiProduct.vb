' Exposes product records to COM clients as a flat object whose public properties mirror a
' ProductEntity business object, with functions that read, list, create, update and delete
' products, their team members, prices and user-defined fields. Reads copy an entity into a fresh
' ApiProduct and rebuild DicTeam and DicPrice through AddTeamMember and AddProdPrice. Writes run
' ValidateProductData, copy the fields into an entity, save it, and only then save the UDF XML.
' List functions turn name-value lists or ADO recordsets into DataSets. Each public function works
' on a clone of mCPEx and copies its errors back into mCPEx in Finally, where callers read them.
Imports System.EnterpriseServices
Imports System.Xml
Imports ADODB
Imports System.Runtime.InteropServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.BusinessServices.Product
Imports System.Data.SqlClient
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BB
Imports Albezo.LegacyInterface
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
''' <summary>
''' AutoDual makes COM publish a dual interface built from this class's public members, so adding,
''' removing or reordering public properties and functions changes the interface that early-bound
''' COM clients were compiled against.
''' </summary>
<System.Runtime.InteropServices.Guid(ApiProduct.ClassId), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class ApiProduct
    Inherits APIBase

    ''' <summary>
    ''' COM class identifier consumed by the Guid attribute above; registered COM clients find the
    ''' class by this value, so it has to stay the same from build to build.
    ''' </summary>
    Friend Const ClassId As String = "442BFFB9-E93E-4335-8DB8-3DBB25F07F9C"

    ''' <summary>
    ''' Backing fields for the public properties; ids such as category, status, manager and
    ''' developers are held as Guid text rather than Guid values and are converted back to identity
    ''' or code fields when written to a ProductEntity.
    ''' </summary>
    Dim msProductCategoryId As String
    Dim msProductId As String
    Dim msProductName As String
    Dim msProductDescription As String
    Dim msProductStatus As String
    Dim msProductNumber As String
    ''' <summary>
    ''' An unset Date holds Date.MinValue, written #12:00:00 AM# in VB; ValidateProductData takes
    ''' that close-date value to mean no close date was given and skips the open/close comparison.
    ''' </summary>
    Dim mvarProductOpenDate As Date
    Dim mvarProductCloseDate As Date
    Dim msProductManager As String
    Dim msProductDevelopers As String
    ''' <summary>
    ''' Held as Double for COM callers; CreateProduct and UpdateProduct convert it to Decimal with
    ''' CType, and the read functions convert the entity's value back to Double.
    ''' </summary>
    Dim mvarProductUnitCost As Double
    Dim mbProductFixedUnitCost As Boolean
    Dim msProductCurrency As String
    Dim mbDeleted As Boolean
    Dim mbShowOnOpp As Boolean
    Dim mbShowOnEng As Boolean
    Dim mbShowOnReq As Boolean
    Dim msProductDetailDescription As String
    Dim mbConvertOnCurrChg As Boolean
    Dim msDR_RevRec_GL As String
    Dim msCR_RevRec_GL As String
    Dim msWorkgroupid As String
    ''' <summary>
    ''' Team members as an array, with Nothing meaning no entries. AddTeamMember grows it one slot
    ''' at a time with ReDim Preserve, and on write each entry's Deleted flag decides whether it is
    ''' skipped (create) or removed (update).
    ''' </summary>
    Dim mDicTeam() As ApiProductTeamMember
    ''' <summary>
    ''' Price entries identified by ProdCurId and CurCode, with Nothing meaning no entries. The read
    ''' functions rebuild it through AddProdPrice; validateDuplicateProductPrice and UpdateProduct
    ''' match its entries against stored prices by ProdCurId.
    ''' </summary>
    Dim mDicPrice() As ApiProductCurrency
    Dim mAvailToGuest As Boolean

#Region "New/Get/Set properties"
    ''' <summary>
    ''' UDF values as an XML string: filled by getUDF when a product is read, passed to ValidateUDF
    ''' and SaveUDF on create and update, and used by getUDFCodeOptions as the current UDF values
    ''' when it is not empty.
    ''' </summary>
    Dim msxmlUDF As String

    ''' <summary>
    ''' Created in initial and recreated in OnDeserialized when deserialization leaves them Nothing.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    Private Const _mVersion As String = "15.00"
    Private Const _ExternalClient As Boolean = True

    Public Property sxmlUDF() As String
        Get
            sxmlUDF = msxmlUDF
        End Get
        Set(ByVal Value As String)
            msxmlUDF = Value
        End Set
    End Property
    Public Property ProductCategoryId() As String
        Get
            ProductCategoryId = msProductCategoryId
        End Get
        Set(ByVal Value As String)
            msProductCategoryId = Value
        End Set
    End Property
    Public Property ProductId() As String
        Get
            ProductId = msProductId
        End Get

        Set(ByVal Value As String)
            msProductId = Value
        End Set
    End Property
    Public Property ProductName() As String
        Get
            ProductName = msProductName
        End Get

        Set(ByVal Value As String)
            msProductName = Value
        End Set
    End Property
    Public Property ProductDescription() As String
        Get
            ProductDescription = msProductDescription
        End Get

        Set(ByVal Value As String)
            msProductDescription = Value
        End Set
    End Property
    Public Property ProductStatus() As String
        Get
            ProductStatus = msProductStatus
        End Get

        Set(ByVal Value As String)
            msProductStatus = Value
        End Set
    End Property
    Public Property ProductNumber() As String
        Get
            ProductNumber = msProductNumber
        End Get

        Set(ByVal Value As String)
            msProductNumber = Value
        End Set
    End Property
    Public Property ProductOpenDate() As Date
        Get
            ProductOpenDate = mvarProductOpenDate
        End Get

        Set(ByVal Value As Date)
            mvarProductOpenDate = Value
        End Set
    End Property
    Public Property ProductCloseDate() As Date
        Get
            ProductCloseDate = mvarProductCloseDate
        End Get

        Set(ByVal Value As Date)
            mvarProductCloseDate = Value
        End Set
    End Property
    Public Property ProductManager() As String
        Get
            ProductManager = msProductManager
        End Get

        Set(ByVal Value As String)
            msProductManager = Value
        End Set
    End Property
    ''' <summary>
    ''' On reads this holds one id as text, the Id of the entity's ProductDevelopers field;
    ''' ValidateProductData checks it only when it is not blank.
    ''' </summary>
    Public Property ProductDevelopers() As String
        Get
            ProductDevelopers = msProductDevelopers
        End Get

        Set(ByVal Value As String)
            msProductDevelopers = Value
        End Set
    End Property
    Public Property ProductUnitCost() As Double
        Get
            ProductUnitCost = mvarProductUnitCost
        End Get

        Set(ByVal Value As Double)
            mvarProductUnitCost = Value
        End Set
    End Property
    Public Property ProductFixedUnitCost() As Boolean
        Get
            ProductFixedUnitCost = mbProductFixedUnitCost
        End Get

        Set(ByVal Value As Boolean)
            mbProductFixedUnitCost = Value
        End Set
    End Property
    Public Property ProductCurrency() As String
        Get
            ProductCurrency = msProductCurrency
        End Get

        Set(ByVal Value As String)
            msProductCurrency = Value
        End Set
    End Property
    Public Property Deleted() As Boolean
        Get
            Deleted = mbDeleted
        End Get

        Set(ByVal Value As Boolean)
            mbDeleted = Value
        End Set
    End Property

    Public Property ShowOnOpp() As Boolean
        Get
            ShowOnOpp = mbShowOnOpp
        End Get

        Set(ByVal Value As Boolean)
            mbShowOnOpp = Value
        End Set
    End Property

    Public Property ShowOnEng() As Boolean
        Get
            ShowOnEng = mbShowOnEng
        End Get

        Set(ByVal Value As Boolean)
            mbShowOnEng = Value
        End Set
    End Property

    Public Property ShowOnReq() As Boolean
        Get
            ShowOnReq = mbShowOnReq
        End Get

        Set(ByVal Value As Boolean)
            mbShowOnReq = Value
        End Set
    End Property

    Public Property ProductDetailDescription() As String
        Get
            ProductDetailDescription = msProductDetailDescription
        End Get

        Set(ByVal Value As String)
            msProductDetailDescription = Value
        End Set
    End Property

    Public Property ConvertOnCurrChg() As Boolean
        Get
            ConvertOnCurrChg = mbConvertOnCurrChg
        End Get

        Set(ByVal Value As Boolean)
            mbConvertOnCurrChg = Value
        End Set
    End Property

    Public Property CR_RevRec_GL() As String
        Get
            CR_RevRec_GL = msCR_RevRec_GL
        End Get

        Set(ByVal Value As String)
            msCR_RevRec_GL = Value
        End Set
    End Property

    Public Property DR_RevRec_GL() As String
        Get
            DR_RevRec_GL = msDR_RevRec_GL
        End Get

        Set(ByVal Value As String)
            msDR_RevRec_GL = Value
        End Set
    End Property

    Public Property WorkgroupId() As String
        Get
            WorkgroupId = msWorkgroupid
        End Get
        Set(ByVal Value As String)
            msWorkgroupid = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the array itself, not a copy, so a caller who edits its elements edits this object's
    ''' team list directly.
    ''' </summary>
    Public Property DicTeam() As ApiProductTeamMember()
        Get
            DicTeam = mDicTeam
        End Get
        Set(ByVal Value As ApiProductTeamMember())
            mDicTeam = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the array itself; note that AddProdPrice trims and upper-cases the CurCode of
    ''' existing elements in place while checking a new entry.
    ''' </summary>
    Public Property DicPrice() As ApiProductCurrency()
        Get
            DicPrice = mDicPrice
        End Get
        Set(ByVal Value As ApiProductCurrency())
            mDicPrice = Value
        End Set
    End Property
    Public Property AvailToGuest() As Boolean
        Get
            AvailToGuest = mAvailToGuest
        End Get
        Set(ByVal value As Boolean)
            mAvailToGuest = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Looks a product up by name through ProductEntity.GetProductByName and returns its ProductId
    ''' as Guid text. An empty name reports -604, a name that matches no product returns an empty
    ''' string without setting an error, and a name that hits the MaxRecords limit reports -11.
    ''' </summary>
    Public Function GetProductIdByName(ByVal sName As String) As String
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim lErrNo As Integer = -1

        ' Set first so that every path that does not reach the assignment below, including the
        ' MaxRecords Catch, returns an empty string.
        GetProductIdByName = ""

        Try
            InitializeGlobalContext()

            'validate parameter
            If Len(sName) = 0 Then
                lErrNo = -604
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            ' Guid.ToString uses the default format, 32 hex digits in hyphenated groups without
            ' braces, and that is the text handed back to the caller.
            Dim oProduct As System.Guid = Albezo.BusinessServices.Product.ProductEntity.GetProductByName(sName).ProductId

            GetProductIdByName = oProduct.ToString

        Catch objCPCP As Csla.DataPortalException When TypeOf objCPCP.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException

            ' A DataPortalException carrying RecordNotFoundException means no product has this
            ' name; no error is set on mErrEx for it, so the caller sees only the empty string.
            GetProductIdByName = ""

        Catch objCPCA As Csla.DataPortalException When TypeOf objCPCA.BusinessException Is Albezo.CommonServices.BO.MaxRecordsException

            'too many product returned
            lErrNo = -11
            mErrEx.SetError(lErrNo, "", True, "")

        Catch ex As Exception
            GetProductIdByName = ""
            mErrEx.CopyError(ex, True)

        Finally
            ' mErrEx is a per-call clone that is released on the next lines, so its errors are
            ' copied into the shared mCPEx first; callers inspect mCPEx after the function
            ' returns.
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the team of the product loaded by Guid as a DataSet with one table of columns
    ''' ResourceId, Name and AlternateName, one row per ProductTeam entry; any exception, including
    ''' a malformed id rejected by New Guid, leaves the result Nothing.
    ''' </summary>
    Public Function GetProductTeam(ByVal sProductId As String, ByVal sProdCatId As String) As DataSet
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim lErrNo As Integer = -1

        GetProductTeam = Nothing

        Try
            InitializeGlobalContext()

            'validate connection
            validateConnection()

            'product id
            If IsValidId(sProductId, False) = False Then
                lErrNo = -7
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            Dim oProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(sProductId))

            ' An empty team returns Nothing rather than an empty table, so callers must test for
            ' Nothing before reading Tables(0).
            If oProduct.ProductTeam.Count > 0 Then

                'create a new dataset
                Dim ds As New DataSet
                'create a new datatable
                Dim tbl As New DataTable
                'create a new column object for data table
                Dim ResourceIdColumn As New DataColumn("ResourceId")
                ' Columns created with only a name are String columns, which is why each value
                ' below is stored through ToString.
                Dim NameColumn As New DataColumn("Name")
                Dim AlternateNameColumn As New DataColumn("AlternateName")
                'add the columns into data table
                tbl.Columns.Add(ResourceIdColumn)
                tbl.Columns.Add(NameColumn)
                tbl.Columns.Add(AlternateNameColumn)

                'to add data row
                For Each resource As Albezo.BusinessServices.Product.ProductTeamEntity In oProduct.ProductTeam
                    Dim row As DataRow
                    'create a new row item
                    row = tbl.NewRow
                    'add the data into columns
                    row("ResourceId") = resource.ResourceId.Id.ToString
                    row("Name") = resource.ResourceId.Name.ToString
                    row("AlternateName") = resource.ResourceId.AlternateName.ToString
                    'add the row into data table
                    tbl.Rows.Add(row)
                Next
                'add the persisted datatable into dataset.
                ds.Tables.Add(tbl)
                ' The DataSet is assigned only after every row has been added, so an exception
                ' part way through the loop leaves the result Nothing instead of a partial table.
                GetProductTeam = ds
            End If

        Catch ex As Exception
            GetProductTeam = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the product's prices as one table with columns ProductCurrencyId, Code (the currency
    ''' code's id), Price (as text) and Description (the currency code's name), or Nothing when the
    ''' product has no prices or any step throws.
    ''' </summary>
    Public Function GetProductPrice(ByVal sProductId As String, ByVal sProdCatId As String, ByVal sLangId As String) As DataSet
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim lErrNo As Integer = 0

        GetProductPrice = Nothing

        Try
            InitializeGlobalContext()

            'validate connection
            validateConnection()

            'product id
            If IsValidId(sProductId, False) = False Then
                lErrNo = -7
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            Dim oProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(sProductId))

            If oProduct.ProductCurrencies.Count > 0 Then

                'create a new dataset
                Dim ds As New DataSet
                'create a new datatable
                Dim tbl As New DataTable
                'create a new column object for data table
                Dim ProductCurrencyId As New DataColumn("ProductCurrencyId")
                Dim Code As New DataColumn("Code")
                Dim Price As New DataColumn("Price")
                Dim Description As New DataColumn("Description")
                'add the columns into data table
                tbl.Columns.Add(ProductCurrencyId)
                tbl.Columns.Add(Code)
                tbl.Columns.Add(Price)
                tbl.Columns.Add(Description)

                'to add data row
                For Each price_code As Albezo.BusinessServices.Product.ProductCurrencyEntity In oProduct.ProductCurrencies
                    Dim row As DataRow
                    'create a new row item
                    row = tbl.NewRow
                    'add the data into columns
                    row("ProductCurrencyId") = price_code.ProductCurrencyId.ToString
                    row("Code") = price_code.Code.Id.ToString
                    ' The price is stored as text produced by ToString, so its decimal separator
                    ' follows the current culture.
                    row("Price") = price_code.Price.Value.ToString
                    row("Description") = price_code.Code.Name.ToString
                    'add the row into data table
                    tbl.Rows.Add(row)
                Next
                'add the persisted datatable into dataset.
                ds.Tables.Add(tbl)
                GetProductPrice = ds
            End If

        Catch ex As Exception
            GetProductPrice = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    'get preferred resources list
    Public Function GetPrefRes() As DataSet
        ' Gets the preferred resources for the connected user from the legacy PreferredResource
        ' component, passing the ADO connection string and user id held in mCPCon, and converts
        ' the returned ADODB recordset into a DataSet whose table is named NewTable; any exception
        ' returns Nothing.
        Dim objPrefRes As New LegacyInterface.Utility.PreferredResource
        Dim rs As ADODB.Recordset

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        GetPrefRes = Nothing

        Try
            'validate connection
            validateConnection()

            objPrefRes = New LegacyInterface.Utility.PreferredResource

            rs = objPrefRes.GetPreferredResources(mCPCon.ADOConnectionString, mCPCon.AlbezoUserId, "", "")
            GetPrefRes = Recordset2DataSet(rs, "NewTable")

        Catch ex As Exception
            GetPrefRes = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    'get product object by product name
    Public Function GetProductByName(ByVal sProductName As String) As ApiProduct
        'retrieve product object
        Dim objTmpProd As New ApiProduct

        ' Builds a detached ApiProduct from the entity found by name: scalar fields are copied
        ' with ids as Guid text, team and prices are rebuilt through AddTeamMember and
        ' AddProdPrice, and the UDF XML comes from getUDF. An empty name reports -9999, no match
        ' -10, and the MaxRecords case -11.
        Dim lErrNo As Integer = 0

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        GetProductByName = Nothing

        Try
            'initialize context
            InitializeGlobalContext()

            'product name
            If Len(sProductName) = 0 Then
                lErrNo = -9999
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            Dim objProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProductByName(sProductName)

            ' Identity fields are flattened to their Id as text and the unit cost is converted to
            ' Double; the detail description, revenue GL accounts and workgroup are copied here,
            ' although CreateProduct and UpdateProduct do not write those back to the entity.
            With objTmpProd
                .ProductId = objProduct.ProductId.ToString
                .ProductCategoryId = objProduct.ProductCategoryId.Id.ToString
                .ProductName = objProduct.ProductName
                .ProductDescription = objProduct.ProductDescription
                .ProductStatus = objProduct.ProductStatus.Id.ToString
                .ProductNumber = objProduct.ProductNumber
                .ProductOpenDate = objProduct.ProductOpenDate
                .ProductCloseDate = objProduct.ProductCloseDate
                .ProductManager = objProduct.ProductManager.Id.ToString
                .ProductDevelopers = objProduct.ProductDevelopers.Id.ToString
                .ProductUnitCost = CType(objProduct.ProductUnitCost, Double)
                .ProductFixedUnitCost = objProduct.ProductFixedUnitCost
                .ProductCurrency = objProduct.ProductCurrency.Id.ToString
                .Deleted = objProduct.Deleted
                .ShowOnEng = objProduct.ShowOnEng
                .ShowOnOpp = objProduct.ShowOnOpp
                .ShowOnReq = objProduct.ShowOnReq
                .ProductDetailDescription = objProduct.ProductDetailDescription
                .ConvertOnCurrChg = objProduct.ConvertOnCurrChg
                .DR_RevRec_GL = objProduct.DR_RevRec_GL.ToString
                .CR_RevRec_GL = objProduct.CR_RevRec_GL.ToString
                .WorkgroupId = objProduct.WorkgroupId.ToString 'TFS Bug#33205
                .AvailToGuest = objProduct.AvailToGuest

                'add teams
                .DicTeam = Nothing
                ' DicTeam was cleared just above, so AddTeamMember starts a one-element array on
                ' the first member and appends after that. Because the call is made on objTmpProd,
                ' its validation errors go to objTmpProd's mCPEx, not to this object's.
                For Each team As Albezo.BusinessServices.Product.ProductTeamEntity In objProduct.ProductTeam
                    .AddTeamMember(objTmpProd, team.ResourceId.Id.ToString)
                Next

                'add prices
                .DicPrice = Nothing
                ' Prices are appended one by one through AddProdPrice, which rejects a second
                ' entry with the same ProdCurId or currency code, so the rebuilt array has no
                ' duplicates.
                For Each curr As Albezo.BusinessServices.Product.ProductCurrencyEntity In objProduct.ProductCurrencies
                    .AddProdPrice(objTmpProd, curr.ProductCurrencyId.ToString, curr.Code.Id, curr.Price.Value)
                Next

                'get udf
                .sxmlUDF = getUDF(.ProductId, 1, "")

            End With

            ' The object is returned only after team, prices and UDF XML are all filled; an
            ' exception in any of them leaves the result Nothing.
            GetProductByName = objTmpProd

        Catch objCPCP As Csla.DataPortalException When TypeOf objCPCP.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
            'record not found

            'invalid product
            lErrNo = -10
            ' -10 marks a name with no matching product; -11 below marks a name that hit the
            ' MaxRecords limit.
            mErrEx.SetError(lErrNo, "", True, "")

        Catch objCPCA As Csla.DataPortalException When TypeOf objCPCA.BusinessException Is Albezo.CommonServices.BO.MaxRecordsException

            'too many product returned
            lErrNo = -11
            mErrEx.SetError(lErrNo, "", True, "")

        Catch ex As Exception
            GetProductByName = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'get product object by id
    Public Function GetProductById(ByVal sProductId As String) As ApiProduct
        'retrieve product object
        Dim objTmpProd As New ApiProduct

        ' Copies the product loaded by Guid in the same way as GetProductByName, with different
        ' failure handling: not-found sets -10 with the business exception's message, other
        ' DataPortal errors and all other exceptions are copied as they are, and each failure
        ' returns Nothing. validateDuplicateProductPrice and ValidateMetadata call this to get the
        ' stored state of a product being updated.
        Dim lErrNo As Integer = 0

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        GetProductById = Nothing

        Try
            'initialize context
            InitializeGlobalContext()

            'validate product id parameter
            If IsValidId(sProductId, False) = False Then
                lErrNo = -7
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            'initiallize temp object
            objTmpProd = New ApiProduct

            Dim objProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(sProductId))

            With objTmpProd
                .ProductId = objProduct.ProductId.ToString
                .ProductCategoryId = objProduct.ProductCategoryId.Id.ToString
                .ProductName = objProduct.ProductName
                .ProductDescription = objProduct.ProductDescription
                .ProductStatus = objProduct.ProductStatus.Id.ToString
                .ProductNumber = objProduct.ProductNumber
                .ProductOpenDate = objProduct.ProductOpenDate
                .ProductCloseDate = objProduct.ProductCloseDate
                .ProductManager = objProduct.ProductManager.Id.ToString
                .ProductDevelopers = objProduct.ProductDevelopers.Id.ToString
                .ProductUnitCost = CType(objProduct.ProductUnitCost, Double)
                .ProductFixedUnitCost = objProduct.ProductFixedUnitCost
                .ProductCurrency = objProduct.ProductCurrency.Id.ToString
                .Deleted = objProduct.Deleted
                .ShowOnEng = objProduct.ShowOnEng
                .ShowOnOpp = objProduct.ShowOnOpp
                .ShowOnReq = objProduct.ShowOnReq
                .ProductDetailDescription = objProduct.ProductDetailDescription
                .ConvertOnCurrChg = objProduct.ConvertOnCurrChg
                .DR_RevRec_GL = objProduct.DR_RevRec_GL.ToString
                .CR_RevRec_GL = objProduct.CR_RevRec_GL.ToString
                .WorkgroupId = objProduct.WorkgroupId.ToString 'TFS #33205
                .AvailToGuest = objProduct.AvailToGuest

                'add teams
                .DicTeam = Nothing
                For Each team As Albezo.BusinessServices.Product.ProductTeamEntity In objProduct.ProductTeam
                    .AddTeamMember(objTmpProd, team.ResourceId.Id.ToString)
                Next

                'add prices
                .DicPrice = Nothing
                For Each curr As Albezo.BusinessServices.Product.ProductCurrencyEntity In objProduct.ProductCurrencies
                    .AddProdPrice(objTmpProd, curr.ProductCurrencyId.ToString, curr.Code.Id, curr.Price.Value)
                Next

                'get udf
                .sxmlUDF = getUDF(.ProductId, 1, "")

            End With

            GetProductById = objTmpProd

        Catch objDPCP As Csla.DataPortalException When TypeOf objDPCP.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
            ' The filtered Catch has to stay ahead of the unfiltered DataPortalException Catch,
            ' because VB tries Catch blocks in order and the unfiltered one would otherwise take
            ' not-found errors as well.
            GetProductById = Nothing

            'pass csla exception
            mErrEx.SetError(-10, objDPCP.BusinessException.Message, False, "")

        Catch objDPCP As Csla.DataPortalException
            GetProductById = Nothing

            'pass csla exception
            mErrEx.CopyError(objDPCP, False)

        Catch ex As Exception
            GetProductById = Nothing
            mErrEx.CopyError(ex, False)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'get products list on load
    Public Function GetProducts(Optional ByVal sCatId As String = "", Optional ByVal sStatus As String = "") As DataSet
        ' Lists products as a DataSet with columns ProductId and ProductName, filled by Csla's
        ' ObjectAdapter from an anonymous-type projection. sCatId and sStatus are optional filters
        ' passed on to GetAPIProducts; an empty filter is not validated.
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim productList As ProductNameValueList
        Dim objOA As New Csla.Data.ObjectAdapter
        Dim outputDs As New DataSet
        Dim inputlst As Object = Nothing
        Dim lErrNo As Integer = 0

        GetProducts = Nothing

        Try
            'validate connection
            InitializeGlobalContext()
            validateConnection()

            'if id is passed, validate it
            If sCatId.Length > 0 And IsValidId(sCatId, False) = False Then
                lErrNo = -7
                mErrEx.SetError(lErrNo, "", True, "")
            End If
            ' As with sCatId above, And rather than AndAlso evaluates both sides, so IsValidId
            ' also runs on an empty filter while the length test decides the outcome; a Nothing
            ' argument throws on .Length and is caught below, returning Nothing.
            If sStatus.Length > 0 And IsValidId(sStatus, False) = False Then
                lErrNo = -7
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            'get list of products
            productList = ProductNameValueList.GetAPIProducts(sCatId, sStatus)
            If Not productList Is Nothing Then
                ' The projection keeps only ProductId and ProductName from each list value;
                ' ObjectAdapter.Fill takes the table's columns from these property names, so
                ' renaming them in the projection renames the output columns.
                inputlst = (From item In productList Select New With {item.Value.ProductId, item.Value.ProductName}).ToList

                objOA.Fill(outputDs, inputlst)
                GetProducts = outputDs
            End If

        Catch ex As Exception
            GetProducts = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'Used to get all product categories
    Public Function GetProductCategories() As DataSet
        ' Lists all product categories as a DataSet with columns ProductCategoryId and
        ' ProductCategoryName, built by copying each Guid-to-name pair into a typed list for
        ' ObjectAdapter.Fill; Nothing when the list is missing or anything throws.
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim productCategoryList As ProductCategoryNameValueList
        Dim objOA As New Csla.Data.ObjectAdapter
        Dim outputDs As New DataSet
        Dim inputlst As New List(Of Csla.NameValueListBase(Of System.Guid, String).NameValuePair)

        GetProductCategories = Nothing

        Try
            'validate connection
            InitializeGlobalContext()
            validateConnection()

            productCategoryList = ProductCategoryNameValueList.GetAllProductCategories()
            If Not productCategoryList Is Nothing Then
                For Each ProdCat As Csla.NameValueListBase(Of Guid, String).NameValuePair In productCategoryList
                    inputlst.Add(ProdCat)
                Next

                objOA.Fill(outputDs, inputlst)
                ' The pairs are filled from their Key and Value properties and the columns are
                ' renamed by position, so this relies on Fill producing the key column first and
                ' the value column second.
                outputDs.Tables(0).Columns(0).ColumnName = "ProductCategoryId"
                outputDs.Tables(0).Columns(1).ColumnName = "ProductCategoryName"

                Return outputDs
            End If

        Catch ex As Exception
            GetProductCategories = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'Used to get all product statuses
    Public Function GetProductStatus() As DataSet
        ' Lists product status codes as columns Code and Description for the connected user's
        ' workgroups. The legacy Resource component supplies the user's workgroup row, and its
        ' GlobalWorkgroupId and WorkgroupId choose which ProductStatus lookup values apply; a user
        ' with no workgroup row gets Nothing.
        Dim objResource As New LegacyInterface.Resource.Resource

        Dim objResWG As ADODB.Recordset
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)
        Dim objOA As New Csla.Data.ObjectAdapter
        Dim outputDs As New DataSet
        Dim inputlst As New List(Of Csla.NameValueListBase(Of System.Guid, String).NameValuePair)

        GetProductStatus = Nothing

        Try
            'validate connection
            InitializeGlobalContext()
            validateConnection()

            'get resource workgroupid
            objResWG = objResource.GetResourceWorkgroup(mCPCon.ADOConnectionString, mCPCon.AlbezoUserId)
            ' Only the first row of the recordset is read; EOF on an empty recordset means the
            ' user belongs to no workgroup.
            If Not objResWG.EOF Then

                ' Field values pass through ToString into New Guid, so a database null (empty
                ' text) or any non-Guid value throws FormatException, which the Catch below turns
                ' into a Nothing result.
                Dim prodstatlist As LookUpCodeNameValueList = LookUpCodeNameValueList.GetLookUpValues("ProductStatus", New System.Guid(objResWG.Fields("GlobalWorkgroupId").Value.ToString), New System.Guid(objResWG.Fields("WorkgroupId").Value.ToString))
                For Each prodstat As Csla.NameValueListBase(Of Guid, String).NameValuePair In prodstatlist
                    inputlst.Add(prodstat)
                Next

                objOA.Fill(outputDs, inputlst)
                outputDs.Tables(0).Columns(0).ColumnName = "Code"
                outputDs.Tables(0).Columns(1).ColumnName = "Description"

                Return outputDs
            Else
                'resource does not belong to any work group
                Return Nothing
            End If

        Catch ex As Exception
            GetProductStatus = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'Used to get all products currencies for the specified language
    Public Function GetProductCurrency(Optional ByVal sLang As String = "") As DataSet
        ' Lists currencies as columns Code and Description from
        ' CurrencyNameValueList.GetCurrencies; these keys are strings, not Guids, so the pair list
        ' is typed with String keys to match.
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim currencyList As CurrencyNameValueList
        Dim objOA As New Csla.Data.ObjectAdapter
        Dim outputDs As New DataSet
        Dim inputlst As New List(Of Csla.NameValueListBase(Of String, String).NameValuePair)

        GetProductCurrency = Nothing

        Try
            'validate connection
            InitializeGlobalContext()
            validateConnection()

            currencyList = CurrencyNameValueList.GetCurrencies(Nothing, 0)
            If Not currencyList Is Nothing Then

                For Each currencyNVP As Csla.NameValueListBase(Of String, String).NameValuePair In currencyList
                    inputlst.Add(currencyNVP)
                Next

                objOA.Fill(outputDs, inputlst)
                outputDs.Tables(0).Columns(0).ColumnName = "Code"
                outputDs.Tables(0).Columns(1).ColumnName = "Description"

                Return outputDs
            End If

        Catch ex As Exception
            GetProductCurrency = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try
    End Function

    'Used to get all available external resources
    Public Function GetResource() As DataSet
        ' Lists the resources returned by GetResources for the "E" selector. Only each pair's
        ' Value, a ResourceResult, is kept; its properties become columns that are renamed by
        ' position to ResourceId, Name, AlternateName and BaseCurrency, so a ResourceResult with
        ' fewer than four properties throws (returned as Nothing) and a different property order
        ' mislabels the columns.
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim resourceList As ResourcesNameValueList
        Dim objOA As New Csla.Data.ObjectAdapter
        Dim outputDs As New DataSet
        Dim inputlst As New List(Of Albezo.CommonServices.Shared.NameValueLists.ResourcesNameValueList.ResourceResult)

        GetResource = Nothing

        Try
            'validate connection
            InitializeGlobalContext()
            validateConnection()

            resourceList = ResourcesNameValueList.GetResources("E") 'external resources

            If Not resourceList Is Nothing Then
                For Each res As Csla.NameValueListBase(Of Guid, ResourcesNameValueList.ResourceResult).NameValuePair In resourceList
                    inputlst.Add(res.Value)
                Next
                objOA.Fill(outputDs, inputlst)
                outputDs.Tables(0).Columns(0).ColumnName = "ResourceId"
                outputDs.Tables(0).Columns(1).ColumnName = "Name"
                outputDs.Tables(0).Columns(2).ColumnName = "AlternateName"
                outputDs.Tables(0).Columns(3).ColumnName = "BaseCurrency"

                Return outputDs
            End If

        Catch ex As Exception
            GetResource = Nothing
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'Function get User Defined Fields
    Public Function getUDF(ByVal sProductId As String, Optional ByVal retOption As Byte = 1, Optional ByVal actionResourceId As String = "") As String

        ' Returns the product's UDF XML from ApiLookup.GetUDF for the Product entity over this
        ' object's connection, passing retOption through. With retOption 2 or 3 the product id is
        ' not checked, so those options work without a valid id. An empty result is treated as
        ' failure and the lookup's error number is copied into this call's error.
        Dim objLookup As ApiLookup
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim lErrNo As Integer = 0

        getUDF = ""

        Try
            'validate parameters
            If IsValidId(sProductId, False) = False And retOption <> 2 And retOption <> 3 Then
                lErrNo = -7
                mErrEx.SetError(lErrNo, "", True, "")
            End If

            'validate connection
            validateConnection()

            ' A fresh ApiLookup gets this object's mCPCon so it runs on the same connection; its
            ' own errors stay in objLookup.CPException until copied below.
            objLookup = New ApiLookup
            objLookup.CPConnection = mCPCon
            getUDF = objLookup.GetUDF(CPEntity.Product, retOption, sProductId, "", actionResourceId)
            If Len(getUDF) = 0 Then
                'copy lookup's error
                lErrNo = objLookup.CPException.Number
                mErrEx.SetError(lErrNo, "", True, "")
            End If

        Catch ex As Exception
            getUDF = ""
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Returns the option list for the UDF code field codeName, taking the product from this
    ''' object's ProductId rather than a parameter. When the lookup reports no filter fields
    ''' ("&lt;root/&gt;") the options are fetched directly; otherwise the filter-field XML is filled
    ''' with this object's current values and their lookup ids, paired with UDF values, and sent
    ''' back to the lookup. lErrCode is written only when an exception is caught.
    ''' </summary>
    Public Function getUDFCodeOptions(ByVal codeName As String, Optional ByVal SearchString As String = "", Optional ByRef lErrCode As Integer = 0) As String

        Dim bOutOfRange As Boolean
        Dim bFieldNotFound As Boolean
        Dim objLookup As ApiLookup
        Dim sFilterFields As String = ""
        Dim flds As New XmlDocument
        Dim nflds As New XmlDocument
        Dim xmlTmp As XmlNode
        Dim flst As XmlNodeList
        Dim fCnt As Integer = 0
        Dim sField As String = ""
        Dim sfvalue As String = ""
        Dim sLookupId As String = ""
        Dim sxUDF As String = ""
        Dim EntityTecId As String = ""
        Dim lError As Integer = 0
        Dim sAddResId As String = ""

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)
        getUDFCodeOptions = ""
        Try
            ' A product without a valid id is handled as unsaved: EntityTecId stays empty and the
            ' object's own field values are not merged into the filter XML.
            If IsValidId(ProductId, False) Then
                EntityTecId = ProductId
            Else
                bFieldNotFound = True
            End If

            If Len(codeName) = 0 Then
                lError = -7
                mErrEx.SetError(lError, "", True, "")
            End If

            'validate connection
            If validateConnection() = False Then
                lError = -8
                mErrEx.SetError(lError, "", True, "")
            End If

            sAddResId = mCPCon.AlbezoUserId

            objLookup = New ApiLookup
            objLookup.CPConnection = mCPCon

            ' The filter-field XML is logged at debug level; an empty string counts as a lookup
            ' failure and reports -1.
            sFilterFields = objLookup.GetUDFFilterFields(CPEntity.Product, codeName, "", sAddResId)
            mErrEx.SetLogs(CPLogLevelType.COMDebug, sFilterFields, "Lookup.getFilterFields() returns")

            If Len(sFilterFields) = 0 Then
                lError = -1
                mErrEx.SetError(lError, "", True, "")
            End If
            ' "<root/>" is compared as exact text, so an empty root written any other way, with
            ' whitespace or an end tag, takes the conditional path instead.
            If sFilterFields = "<root/>" Then
                'no conditional fields
                objLookup.CPException.SetLogs(CPLogLevelType.COMDebug, "Non-conditional fields", "")
                getUDFCodeOptions = objLookup.GetUDFCodeOptions(CPEntity.Product, codeName, "", SearchString, "", EntityTecId, "", sAddResId)
            Else
                objLookup.CPException.SetLogs(CPLogLevelType.COMDebug, "Conditional fields", "")
                ' Filter Fields with values. So get the Ids.
                ' flds is a xmldoc containing the fields for this object.
                flds = New XmlDocument
                flds.LoadXml(sFilterFields)

                If bFieldNotFound = False Then
                    'TFS Bug#34917 adjust fields that have defaults via metadata
                    flst = flds.SelectNodes("root/entity/field")
                    ' Each root/entity/field node is used by position: its first child holds the
                    ' metadata tag, the following sibling receives the current value and its last
                    ' child receives the id from LookupFilterFieldsValue; with only two children
                    ' the value and the id go to the same node, the id last.
                    If Not flst Is Nothing Then
                        For fCnt = 0 To flst.Count - 1
                            sField = flst(fCnt).FirstChild.Value
                            If Len(sField) > 0 Then
                                ' GetEntityValueByMetaTag maps the tag to one of this object's
                                ' properties; CStr turns booleans into "True" or "False", dates
                                ' into their text form, and the Nothing returned for an unmapped
                                ' tag into an empty string.
                                sfvalue = CStr(GetEntityValueByMetaTag(sField, Me, bOutOfRange))
                                If bOutOfRange = False Then
                                    If Len(sfvalue) > 0 Then
                                        xmlTmp = flst(fCnt).FirstChild.NextSibling
                                        If Not xmlTmp Is Nothing Then
                                            xmlTmp.Value = sfvalue
                                        End If

                                        ' Only non-empty values are resolved to lookup ids, so
                                        ' fields this object leaves blank keep whatever the filter
                                        ' XML already held.
                                        sLookupId = objLookup.LookupFilterFieldsValue(CPEntity.Product, sField, sfvalue)
                                        If Len(sLookupId) > 0 Then
                                            xmlTmp = flst(fCnt).LastChild
                                            If Not xmlTmp Is Nothing Then
                                                xmlTmp.Value = sLookupId
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' This object's own UDF XML is preferred; when it is empty, or the product had
                    ' no valid id, the stored values are fetched below with
                    ' CPUDFReturnType.Values.
                    sxUDF = sxmlUDF
                End If ' end null field

                If Len(sxUDF) = 0 Then
                    sxUDF = objLookup.GetUDF(CPEntity.Product, CPUDFReturnType.Values, EntityTecId, "", sAddResId)
                End If

                objLookup.CPException.SetLogs(CPLogLevelType.COMDebug, sxUDF, "UDF values in CPUDF.getCodeOptions()")
                objLookup.CPException.SetLogs(CPLogLevelType.COMDebug, flds.InnerXml, "Filter fields in CPUDF.getCodeOptions()")

                ' The filled filter XML, search text, UDF values and entity id go to the lookup
                ' together, and its text result is returned unchanged.
                getUDFCodeOptions = objLookup.GetUDFCodeOptions(CPEntity.Product, codeName, flds.InnerXml, SearchString, sxUDF, EntityTecId, "", sAddResId)
            End If


        Catch ex As Exception
            getUDFCodeOptions = ""
            ' lErrCode reports the last validation code set before the exception, or 0 when none
            ' was set; on the normal path it keeps the value the caller passed in.
            lErrCode = lError
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    'create product
    Public Function CreateProduct(ByVal oTmpProd As ApiProduct, Optional ByRef vProductId As String = "") As Integer

        ' Creates a product from oTmpProd and returns 0 on success or an error code; vProductId
        ' receives the new id. The order matters: the UDF XML gets its action entries,
        ' ValidateProductData must pass, a new Guid is assigned, fields, team and prices go into a
        ' new ProductEntity, the entity is saved, and only then are the UDFs saved under the new
        ' id.
        Dim sAddMsg As String = ""
        Dim ret As Integer = -1
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Try
            'validate connection
            InitializeGlobalContext()
            If validateConnection() = False Then
                ret = CPERR_CONNECTION_NOT_VALID
                mErrEx.SetError(ret, "", True, "")
            End If

            'initiallize object
            Dim objLookup As New ApiLookup
            objLookup.CPConnection = mCPCon

            'add udf Action resource Id
            With oTmpProd
                ' The UDF XML is rewritten by AddActionForUDF before validation, so
                ' ValidateProductData and SaveUDF both see the rewritten form; an empty string is
                ' left as it is.
                If .sxmlUDF <> "" Then
                    .sxmlUDF = AddActionForUDF(.sxmlUDF, mCPEx)
                End If
            End With

            'validate data
            ret = ValidateProductData(oTmpProd, sAddMsg, True)
            ' ValidateProductData was called with bNew True. Prices are compared only within
            ' DicPrice, and UDFs are validated without a product id. A validation failure
            ' returns before the product is built, so nothing is saved.
            If ret <> 0 Then
                mErrEx.SetError(ret, sAddMsg, False, "")
                Return ret
            End If

            ' The new id is generated here and written into the caller's object, since oTmpProd is
            ' a reference and ByVal does not shield its properties; it is then parsed back into a
            ' Guid for NewProduct, so Guid2String's output must be text New Guid accepts.
            With oTmpProd
                'create new product id
                .ProductId = Guid2String(System.Guid.NewGuid())

                'create product 
                Dim oNewProduct As ProductEntity = ProductEntity.NewProduct(New Guid(.ProductId))
                ' Entity-side metadata checks are bypassed because ValidateProductData has already
                ' run ValidateMetadata over the same fields; without that earlier call no metadata
                ' rule would be applied on this path.
                oNewProduct.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
                oNewProduct.ProductCategoryId = Empty2IdentityField(.ProductCategoryId)
                oNewProduct.ProductName = .ProductName
                oNewProduct.ProductDescription = .ProductDescription
                oNewProduct.ProductStatus = Empty2IdentityField(.ProductStatus)
                oNewProduct.ProductNumber = .ProductNumber
                oNewProduct.ProductOpenDate = .ProductOpenDate
                oNewProduct.ProductCloseDate = .ProductCloseDate
                ' Manager and developers use the nullable conversion because ValidateProductData
                ' checks them only when non-blank, so empty text reaches this point for products
                ' without them.
                oNewProduct.ProductManager = Empty2IdentityFieldNullable(.ProductManager)
                oNewProduct.ProductDevelopers = Empty2IdentityFieldNullable(.ProductDevelopers)
                oNewProduct.ProductUnitCost = CType(.ProductUnitCost, Decimal)
                oNewProduct.ProductFixedUnitCost = .ProductFixedUnitCost
                oNewProduct.ProductCurrency = Empty2CodeField(.ProductCurrency)
                oNewProduct.ShowOnOpp = .ShowOnOpp
                oNewProduct.ShowOnEng = .ShowOnEng
                oNewProduct.ShowOnReq = .ShowOnReq
                oNewProduct.AvailToGuest = .AvailToGuest 'TFS bug#37147
                'Team
                Dim objTeam As IEnumerator
                Dim objTmpTeam As ApiProductTeamMember
                ' The first MoveNext only tests that the array yields an element; Reset rewinds
                ' the enumerator so the While loop still sees that first element. Nothing elements
                ' and entries flagged Deleted are skipped, so on create Deleted simply means leave
                ' the member out.
                If Not .DicTeam Is Nothing AndAlso .DicTeam.Length > 0 Then
                    objTeam = .DicTeam.GetEnumerator
                    If objTeam.MoveNext Then
                        objTeam.Reset()
                        While objTeam.MoveNext
                            If Not objTeam.Current Is Nothing Then
                                objTmpTeam = New ApiProductTeamMember
                                objTmpTeam = CType(objTeam.Current, ApiProductTeamMember)
                                If objTmpTeam.Deleted = True Then
                                    'do not add to team member list
                                Else
                                    Dim team As ProductTeamEntity = oNewProduct.ProductTeam.NewProductTeamItem
                                    team.ResourceId = Empty2IdentityField(objTmpTeam.ResourceId)
                                End If
                            End If
                        End While
                    End If
                End If
                'Product Price
                Dim objPrice As IEnumerator
                Dim objTmpPrice As ApiProductCurrency
                ' Prices follow the same pattern as the team: Nothing and Deleted entries are
                ' skipped, and each remaining entry becomes a new currency item with its code and
                ' price; ProdCurId is not copied, as a new product has no stored price ids to
                ' refer to.
                If Not .DicPrice Is Nothing AndAlso .DicPrice.Length > 0 Then
                    objPrice = .DicPrice.GetEnumerator
                    If objPrice.MoveNext Then
                        objPrice.Reset()
                        While objPrice.MoveNext
                            If Not objPrice.Current Is Nothing Then
                                objTmpPrice = New ApiProductCurrency
                                objTmpPrice = CType(objPrice.Current, ApiProductCurrency)
                                If objTmpPrice.Deleted = True Then
                                    'do not add to currency list
                                Else
                                    Dim curr As ProductCurrencyEntity = oNewProduct.ProductCurrencies.NewProductCurrencyItem
                                    curr.Code = Empty2CodeField(objTmpPrice.CurCode)
                                    curr.Price = objTmpPrice.Price
                                End If
                            End If
                        End While
                    End If
                End If

                oNewProduct.ExternalClient = True
                ' When IsSavable is false the save is skipped; each broken rule's name and
                ' description are joined one per line into the error text and the result is -1.
                If oNewProduct.IsSavable Then
                    Try
                        oNewProduct.Save()
                        ret = 0
                    Catch ex As Exception
                        CreateProduct = ret
                        mErrEx.CopyError(ex, True)
                    End Try
                Else
                    ret = -1
                    Dim objStr As New Text.StringBuilder
                    For Each brokenRule As Csla.Rules.BrokenRule In oNewProduct.GetAllBrokenRules
                        objStr.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        objStr.AppendLine()
                    Next
                    mErrEx.SetError(-1, objStr.ToString, False, "")
                End If
                ' UDFs are saved only after the product save set ret to 0, because SaveUDF stores
                ' them under the new ProductId; SaveUDF's result then becomes the return value.
                If ret = 0 Then
                    ret = objLookup.SaveUDF(CPEntity.Product, .ProductId, .sxmlUDF, "", False, Albezo.Base.UIBase.CPMetadataCheck.Check)
                End If

                ' vProductId is set whenever execution reaches this line, whatever the save
                ' results were, so callers should check the return value before using the id.
                vProductId = .ProductId
            End With

            CreateProduct = ret

        Catch ex As Exception
            CreateProduct = ret
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    'save product
    Public Function UpdateProduct(ByVal oTmpProd As ApiProduct) As Integer
        ' Applies oTmpProd to the stored product and returns 0 on success, -1 for a failed or
        ' unsavable save, or a validation code. Scalar fields are overwritten, while DicTeam and
        ' DicPrice work as change lists merged into the stored team and prices. Fields this method
        ' does not copy, such as the detail description, revenue GL accounts and workgroup, keep
        ' their stored values.
        Dim ret As Integer = -1
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Try
            'validate connection
            InitializeGlobalContext()

            'validate parameter
            With oTmpProd
                If IsValidId(.ProductId, False) = False Then
                    ret = -7
                    mErrEx.SetError(ret, "", False, "")
                End If
            End With
            If validateConnection() = False Then
                ret = CPERR_CONNECTION_NOT_VALID
                mErrEx.SetError(ret, "", False, "")
            End If

            Dim sErrField As String = String.Empty
            ' Validation in update mode compares prices with the stored ones, validates UDFs
            ' against this product id and lets ValidateMetadata load the stored product as the
            ' previous values for its rules; a failure returns before the entity is loaded for
            ' saving.
            ret = ValidateProductData(oTmpProd, sErrField, False)
            If ret <> 0 Then
                mErrEx.SetError(ret, sErrField, False, "")
                Return ret
            End If

            Dim objLookup As New ApiLookup
            objLookup.CPConnection = mCPCon

            Dim oProduct As Albezo.BusinessServices.Product.ProductEntity
            With oTmpProd
                ' The entity is loaded fresh and each assignment below overwrites the stored
                ' value, so a string property left blank on oTmpProd is written as blank rather
                ' than skipped.
                oProduct = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(.ProductId))
                oProduct.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)
                oProduct.ProductCategoryId = Empty2IdentityField(.ProductCategoryId)
                oProduct.ProductName = .ProductName
                oProduct.ProductDescription = .ProductDescription
                oProduct.ProductStatus = Empty2IdentityField(.ProductStatus)
                oProduct.ProductNumber = .ProductNumber
                oProduct.ProductCloseDate = .ProductCloseDate
                oProduct.ProductOpenDate = .ProductOpenDate
                oProduct.ProductManager = Empty2IdentityFieldNullable(.ProductManager)
                oProduct.ProductDevelopers = Empty2IdentityFieldNullable(.ProductDevelopers)
                oProduct.ProductUnitCost = CType(.ProductUnitCost, Decimal)
                oProduct.ProductFixedUnitCost = .ProductFixedUnitCost
                oProduct.ProductCurrency = Empty2CodeField(.ProductCurrency)
                oProduct.ShowOnOpp = .ShowOnOpp
                oProduct.ShowOnEng = .ShowOnEng
                oProduct.ShowOnReq = .ShowOnReq
                oProduct.AvailToGuest = .AvailToGuest 'TFS bug#37147

                ' Team merge: each caller entry is looked up in the stored team by ResourceId
                ' Guid. Found and Deleted removes the member; found and not Deleted changes
                ' nothing; not found and not Deleted adds it; not found and Deleted is ignored.
                ' Stored members missing from DicTeam stay, so DicTeam lists changes rather than
                ' the full team.
                Dim prodTeam As ProductTeamEntityList = oProduct.ProductTeam
                Dim team As ProductTeamEntity
                Dim userTeam As New ApiProductTeamMember
                Dim fFound As Boolean = False
                If Not .DicTeam Is Nothing Then
                    For Each userTeam In .DicTeam
                        fFound = False
                        For Each team In prodTeam
                            ' New Guid throws on ResourceId text that is not a Guid; the outer
                            ' Catch then returns -1 before anything is saved.
                            If team.ResourceId.Id = New Guid(userTeam.ResourceId) Then
                                fFound = True
                                If userTeam.Deleted = True Then
                                    ' The removal inside For Each is followed at once by Exit For,
                                    ' so the loop never advances over the list it just changed.
                                    prodTeam.Remove(team)
                                    Exit For
                                End If
                                Exit For
                            End If
                        Next
                        If Not fFound AndAlso userTeam.Deleted = False Then
                            team = oProduct.ProductTeam.NewProductTeamItem
                            team.ResourceId = New IdentityField(Of Guid)(New Guid(userTeam.ResourceId))
                        End If
                    Next
                End If
                prodTeam = Nothing
                userTeam = Nothing
                team = Nothing

                ' Price merge by ProdCurId, with the same found/Deleted rules as the team except
                ' that a found entry that is not Deleted has its code and price overwritten.
                ' Example: an entry with ProdCurId "", CurCode EUR and Price 10 matches nothing
                ' and is added as a new price; an entry carrying an existing ProdCurId with
                ' Deleted True removes that stored price.
                Dim prodPrice As ProductCurrencyEntityList = oProduct.ProductCurrencies
                Dim curr As ProductCurrencyEntity
                Dim objPrice As New ApiProductCurrency
                If Not .DicPrice Is Nothing Then
                    For Each objPrice In .DicPrice
                        fFound = False
                        For Each curr In prodPrice
                            ' An empty ProdCurId leaves the inner loop before any comparison, so
                            ' fFound stays False and the entry is handled as a new price.
                            If String.IsNullOrEmpty(objPrice.ProdCurId) Then
                                Exit For
                            End If
                            If curr.ProductCurrencyId = New Guid(objPrice.ProdCurId) Then
                                fFound = True
                                If objPrice.Deleted = True Then
                                    prodPrice.Remove(curr)
                                    Exit For
                                Else
                                    curr.Code = Empty2CodeField(objPrice.CurCode)
                                    curr.Price = objPrice.Price
                                    Exit For
                                End If
                            End If
                        Next
                        If Not fFound AndAlso objPrice.Deleted = False Then
                            Dim product As ProductCurrencyEntity = oProduct.ProductCurrencies.NewProductCurrencyItem
                            product.Code = Empty2CodeField(objPrice.CurCode)
                            product.Price = objPrice.Price
                        End If
                    Next
                End If
                prodPrice = Nothing
                curr = Nothing
                objPrice = Nothing

                oProduct.ExternalClient = True

                ' A save exception sets ret to -1, which also stops the UDF save below; an
                ' unsavable entity reports its broken rules one per line in the error text.
                If oProduct.IsSavable Then
                    Try
                        oProduct.Save()
                        ret = 0
                    Catch ex As Exception
                        ret = -1
                        mErrEx.CopyError(ex, False)
                    End Try
                Else
                    ret = -1
                    Dim objStr As New Text.StringBuilder
                    For Each brokenRule As Csla.Rules.BrokenRule In oProduct.GetAllBrokenRules
                        objStr.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                        objStr.AppendLine()
                    Next
                    mErrEx.SetError(-1, objStr.ToString, False, "")
                End If
                ' UDFs are saved only after the product save returned 0, and SaveUDF's result
                ' becomes the return value.
                If ret = 0 Then
                    ret = objLookup.SaveUDF(CPEntity.Product, .ProductId, .sxmlUDF, "", False, Albezo.Base.UIBase.CPMetadataCheck.Check)
                End If

            End With

        Catch ex As Exception
            ret = -1
            mErrEx.CopyError(ex, False)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

        Return ret

    End Function

    'delete product
    Public Function DeleteProduct(ByVal sProductId As String, ByVal sProdCatId As String) As Integer

        ' Deletes the product and then its UDFs, returning 0 on success. Both the product id and
        ' the category id must pass IsValidId, but the product is loaded by its own id alone.
        Dim ret As Integer = -1
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Try
            InitializeGlobalContext()

            'validate parameter
            If IsValidId(sProductId, False) = False Then
                ret = -7
                mErrEx.SetError(ret, "ProductId is missing", True, "")
            End If
            If IsValidId(sProdCatId, False) = False Then
                ret = -7
                mErrEx.SetError(ret, "ProductCategoryId is missing", True, "")
            End If

            'validate connection
            If validateConnection() = False Then
                ret = CPERR_CONNECTION_NOT_VALID
                mErrEx.SetError(ret, "", True, "")
            End If

            'local vars
            Dim oProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(sProductId))
            ' Delete marks the entity and IsDeleted reports that mark; the deletion itself is
            ' carried out by the Save call inside the check.
            oProduct.Delete()

            If oProduct.IsDeleted Then
                Try
                    oProduct.Save()
                    ret = 0
                Catch ex As Exception
                    DeleteProduct = -1
                    mErrEx.CopyError(ex, True)
                End Try
            End If
            ' ret is 0 only after the product save succeeded, so a failed delete leaves the UDFs
            ' in place; DeleteUDF's result becomes the return value.
            If ret = 0 Then
                'delete udf
                Dim objLookup As New ApiLookup
                objLookup.CPConnection = mCPCon
                ret = objLookup.DeleteUDF(CPEntity.Product, sProductId, "")
            End If

            DeleteProduct = ret

        Catch ex As Exception
            DeleteProduct = ret
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Appends a team member with this resource id to oTmpProd.DicTeam unless one with the same
    ''' ResourceId text is already there, returning True only when it added one. The id must be
    ''' non-empty and pass IsValidId. Matching is plain string equality, so the same Guid written
    ''' with different case or braces counts as a different member.
    ''' </summary>
    Public Function AddTeamMember(ByRef oTmpProd As ApiProduct, ByVal sResourceId As String) As Boolean
        Dim objTmpTeam As New ApiProductTeamMember

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        AddTeamMember = False
        Try
            'validate parameter
            If Len(sResourceId) = 0 Or IsValidId(sResourceId, False) = False Then
                mErrEx.SetError(-7, "", True, "")
                ' Exit Function inside Try still runs the Finally block, so the -7 error is copied
                ' into mCPEx before False is returned.
                Exit Function
            End If

            If Not oTmpProd.DicTeam Is Nothing Then
                Dim i As Integer
                Dim Exist As Boolean = False
                ' UBound gives the last index, not the count: with two members it is 1, the loop
                ' checks indexes 0 and 1, and ReDim Preserve to 2 makes room for the new member at
                ' index 2.
                Dim Count As Integer = UBound(oTmpProd.DicTeam)
                For i = 0 To Count
                    If oTmpProd.DicTeam(i).ResourceId = sResourceId Then
                        Exist = True
                    End If
                Next

                If Exist = False Then
                    objTmpTeam.ResourceId = sResourceId
                    ReDim Preserve oTmpProd.DicTeam(Count + 1)
                    oTmpProd.DicTeam(Count + 1) = objTmpTeam
                    AddTeamMember = True
                End If
            Else
                objTmpTeam.ResourceId = sResourceId
                ' With no array yet, ReDim (0) creates a one-element array, the state
                ' GetProductByName and GetProductById rely on after clearing DicTeam.
                ReDim oTmpProd.DicTeam(0)
                oTmpProd.DicTeam(0) = objTmpTeam
                AddTeamMember = True
            End If

        Catch ex As Exception
            AddTeamMember = False
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Removes one member, or the whole team when sResourceId is empty, from the stored product and
    ''' saves it; returns True only when the save set ret to 0. Product and category ids must both
    ''' be non-empty valid ids. A valid sResourceId that is not on the team removes nothing, and the
    ''' save step then decides the outcome.
    ''' </summary>
    Public Function DelTeamMember(ByVal sProdCatId As String, ByVal sProductId As String, Optional ByVal sResourceId As String = "") As Boolean
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)
        Dim ret As Integer = -1

        DelTeamMember = False

        Try
            'validate connection
            InitializeGlobalContext()
            If validateConnection() = False Then
                ret = CPERR_CONNECTION_NOT_VALID
                mErrEx.SetError(ret, "", True, "")
            End If

            'validate parameter
            If Len(sProdCatId) > 0 And IsValidId(sProdCatId, False) = True _
            And Len(sProductId) > 0 And IsValidId(sProductId, False) = True Then

                'delete product's team
                Dim objProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(sProductId))
                Dim objProTeam As ProductTeamEntity
                Dim cols As ProductTeamEntityList = objProduct.ProductTeam
                'delete a team member according to sResourceId
                If Len(sResourceId) > 0 And IsValidId(sResourceId, False) = True Then
                    For Each objProTeam In cols
                        If objProTeam.ResourceId.Id = New System.Guid(sResourceId) Then
                            Call cols.Remove(objProTeam)
                            Exit For
                        End If
                    Next
                    'return an error id ResourceId is not valid
                ElseIf Len(sResourceId) > 0 And IsValidId(sResourceId, False) = False Then
                    ret = -7
                    mErrEx.SetError(ret, "ResourceId is not valid", True, "")
                Else
                    'delete all team members from cols collection
                    cols.Clear()
                End If
                ' -10 is also the code the not-found Catch below uses, so a caller cannot tell an
                ' unsavable product from an unknown one by the number alone.
                If objProduct.IsSavable Then
                    Try
                        objProduct.Save()
                        ret = 0
                    Catch ex As Exception
                        DelTeamMember = False
                        mErrEx.CopyError(ex, True)
                    End Try
                Else
                    ret = -10
                    mErrEx.SetError(ret, "", False, "")
                End If
            Else
                ret = -7
                mErrEx.SetError(ret, "Invalid or Missing Paramters", True, "")
            End If
            ' ret reaches 0 only through a successful save; every other path leaves the result
            ' False.
            If ret = 0 Then
                DelTeamMember = True
            End If

        Catch objCPCP As Csla.DataPortalException When TypeOf objCPCP.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
            'record not found
            'invalid product
            DelTeamMember = False
            mErrEx.SetError(-10, objCPCP.BusinessException.Message, False, "")

        Catch objDPCP As Csla.DataPortalException
            'copy datail error except invalid productid
            DelTeamMember = False
            mErrEx.CopyError(objDPCP, False)

        Catch ex As Exception
            DelTeamMember = False
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Appends a price entry to oTmpProd.DicPrice after checking it against the entries already
    ''' there, returning True only when one is added. A non-empty ProdCurId must be a valid id and
    ''' not already present; each existing entry must have a currency code and none may equal
    ''' sCurCode.
    ''' </summary>
    Public Function AddProdPrice(ByRef oTmpProd As ApiProduct, ByVal sProdCurId As String _
                                 , ByVal sCurCode As String, ByVal curPrice As Decimal) As Boolean
        Dim objTmpPrice As New ApiProductCurrency

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        AddProdPrice = False

        Try
            ' Trimming first means an all-space ProdCurId counts as empty and passes, giving an
            ' entry with no id, which UpdateProduct treats as a new price.
            sProdCurId = Trim(sProdCurId)
            If Len(sProdCurId) > 0 And IsValidId(sProdCurId, False) = False Then
                mErrEx.SetError(-7, "[sProdCurId]", False, "")
                Exit Function
            End If
            ' The first price needs no checks, so the Else branch creates a one-element array
            ' directly; later adds scan every existing entry before appending at UBound + 1.
            If Not oTmpProd.DicPrice Is Nothing Then
                Dim i As Integer
                Dim Count As Integer = UBound(oTmpProd.DicPrice)
                For i = 0 To Count
                    If (Len(sProdCurId) > 0 And oTmpProd.DicPrice(i).ProdCurId = sProdCurId) Then
                        mErrEx.SetError(-7, "This sProdCurId already exists.", False, "")
                        AddProdPrice = False
                        Exit Function
                    End If
                    ' Each existing CurCode is trimmed and upper-cased in the caller's array
                    ' before the comparison. Example: an existing " usd" becomes "USD", so adding
                    ' sCurCode "USD" is rejected with -7; an existing code that trims to empty
                    ' stops the add, naming the row counted from 1.
                    oTmpProd.DicPrice(i).CurCode = Trim(oTmpProd.DicPrice(i).CurCode)
                    If oTmpProd.DicPrice(i).CurCode.Length = 0 Then
                        mErrEx.SetError(-7, "CurCode is required for the DicPrice row " & CStr(i + 1), False, "")
                        AddProdPrice = False
                        Exit Function
                    End If
                    oTmpProd.DicPrice(i).CurCode = oTmpProd.DicPrice(i).CurCode.ToUpper
                    If oTmpProd.DicPrice(i).CurCode = sCurCode Then
                        mErrEx.SetError(-7, "Product price has already been specified for this sCurCode.", False, "")
                        AddProdPrice = False
                        Exit Function
                    End If
                Next
                objTmpPrice.ProdCurId = sProdCurId
                objTmpPrice.CurCode = sCurCode
                objTmpPrice.Price = curPrice
                ReDim Preserve oTmpProd.DicPrice(Count + 1)
                oTmpProd.DicPrice(Count + 1) = objTmpPrice
                AddProdPrice = True
            Else
                objTmpPrice.ProdCurId = sProdCurId
                objTmpPrice.CurCode = sCurCode
                objTmpPrice.Price = curPrice
                ReDim oTmpProd.DicPrice(0)
                oTmpProd.DicPrice(0) = objTmpPrice
                AddProdPrice = True
            End If

        Catch ex As Exception
            AddProdPrice = False
            mErrEx.CopyError(ex, False)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Updates one stored price directly through the shared ProductEntity.UpdProdPrice by
    ''' product-currency id, without loading the product or touching this object's DicPrice;
    ''' sProdCurId must be a valid id and sCurCode non-empty.
    ''' </summary>
    Public Function UpdProdPrice(ByVal sProdCurId As String, ByVal sCurCode As String, ByVal curPrice As Decimal) As Boolean
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        UpdProdPrice = False

        Try
            'validate connection
            InitializeGlobalContext()
            Dim ret As Integer
            If validateConnection() = False Then
                ret = CPERR_CONNECTION_NOT_VALID
                mErrEx.SetError(ret, "", True, "")
            End If

            'validate parameters
            If Len(sProdCurId) > 0 And IsValidId(sProdCurId, False) = True _
            And Len(sCurCode) > 0 And Len(curPrice) > 0 Then
                Call ProductEntity.UpdProdPrice(sProdCurId, sCurCode, curPrice)
            Else
                ret = -7
                mErrEx.SetError(ret, "Invalid or Missing Paramters", True, "")
            End If
            UpdProdPrice = True

        Catch ex As Exception
            UpdProdPrice = False
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes one price by product-currency id, or all prices when sProdCurId is empty, from the
    ''' stored product and saves it. A non-empty sProdCurId that is not a valid id reports -7; a
    ''' valid one not found on the product removes nothing. A missing product reports -10 with the
    ''' business exception's message.
    ''' </summary>
    Public Function DelProdPrice(ByVal sProductId As String, Optional ByVal sProdCurId As String = "") As Boolean
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim ret As Integer

        DelProdPrice = False

        Try
            'initialize context
            InitializeGlobalContext()

            'delete product's prices
            If Len(sProductId) > 0 And IsValidId(sProductId, False) = True Then
                Dim objProduct As Albezo.BusinessServices.Product.ProductEntity = Albezo.BusinessServices.Product.ProductEntity.GetProduct(New System.Guid(sProductId))
                If Len(sProdCurId) > 0 And IsValidId(sProdCurId, False) = True Then
                    Dim objProPrice As ProductCurrencyEntity
                    Dim cols As ProductCurrencyEntityList = objProduct.ProductCurrencies
                    For Each objProPrice In cols
                        If objProPrice.ProductCurrencyId = New System.Guid(sProdCurId) Then
                            Call cols.Remove(objProPrice)
                            Exit For
                        End If
                    Next
                ElseIf Len(sProdCurId) > 0 And IsValidId(sProdCurId, False) = False Then
                    ret = -7
                    mErrEx.SetError(ret, "ProductCurrencyId is not valid", True, "")
                Else
                    If Len(sProductId) > 0 And IsValidId(sProductId, False) = True And Len(sProdCurId) = 0 Then
                        Call objProduct.ProductCurrencies.Clear()
                    End If
                End If
                ' As in DelTeamMember, an unsavable product gives -10, the same code the not-found
                ' Catch uses.
                If objProduct.IsSavable Then
                    Try
                        objProduct.Save()
                        ret = 0
                    Catch ex As Exception
                        DelProdPrice = False
                        mErrEx.CopyError(ex, True)
                    End Try
                Else
                    ret = -10
                    mErrEx.SetError(ret, "", False, "")
                End If
            Else
                ret = -7
                mErrEx.SetError(ret, "Invalid or Missing Parameters", True, "")
            End If
            DelProdPrice = True

        Catch objCPCP As Csla.DataPortalException When TypeOf objCPCP.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
            'record not found
            'invalid product
            DelProdPrice = False
            mErrEx.SetError(-10, objCPCP.BusinessException.Message, False, "")

        Catch objDPCP As Csla.DataPortalException
            'copy datail error except invalid productid
            DelProdPrice = False
            mErrEx.CopyError(objDPCP, False)

        Catch ex As Exception
            DelProdPrice = False
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds a product id from the text value of a UDF field through ApiLookup.GetIdByUDFText,
    ''' returning an empty string when either argument is empty, the lookup reports an error or
    ''' anything throws. Both inputs are logged at COMInput level before the lookup runs.
    ''' </summary>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim currentFrame As New StackFrame
        Dim mErrEx As ApiException = mCPEx.Clone
        Dim frames As DataSet = New DataSet
        Dim objAPILookup As ApiLookup = New ApiLookup
        Dim retID As String = String.Empty

        Try
            mErrEx.SetSource(currentFrame)
            currentFrame = Nothing
            mErrEx.SetLogs(CPLogLevelType.COMInput, sUDFField, "sUDFField: ")
            mErrEx.SetLogs(CPLogLevelType.COMInput, sUDFValue, "sUDFValue: ")

            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                mErrEx.SetError(-7, "", True, "")
            End If

            objAPILookup.CPConnection = mCPCon
            retID = objAPILookup.GetIdByUDFText(CPEntity.Product, sUDFField, sUDFValue)

            'copy underlying error.
            If objAPILookup.CPException.HasError() Then
                ' The lookup's error state decides failure: an error on objAPILookup.CPException
                ' is copied in and blanks the result even if an id came back.
                mErrEx.CopyError(objAPILookup.CPException, False)
                retID = ""
            End If

        Catch ex As Exception
            retID = ""
            mErrEx.CopyError(ex, True)

        Finally
            ' Here the logs are written from mCPEx after the copy, and the clone is disposed
            ' rather than just released.
            mCPEx.CopyError(mErrEx, False)
            mCPEx.WriteLogs(False)
            mErrEx.Dispose()

            objAPILookup = Nothing
        End Try

        Return retID
    End Function

#End Region

#Region "private function"

    ''' <summary>
    ''' mCPEx is created right after the base constructor because every function starts by cloning
    ''' it; initial then resets it and creates the signature fields.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException

        Me.initial()

    End Sub

    ''' <summary>
    ''' Returns False only when both strings parse as dates and the first is later, for example an
    ''' open date one day after the close date; equal dates, or a string that does not parse, return
    ''' True. IsDate and CDate parse with the current culture.
    ''' </summary>
    Private Function ValidateDates(ByRef d1 As String, ByRef d2 As String) As Boolean
        ValidateDates = True
        If IsDate(d1) And IsDate(d2) Then
            If CDate(d1) > CDate(d2) Then
                ValidateDates = False
            End If
        End If
    End Function

    'validate data set
    Private Function ValidateProductData(ByVal oTmpProd As ApiProduct, ByRef sErrorField As String _
                                         , Optional ByRef bNew As Boolean = False) As Integer

        ' Runs the product checks in a fixed order and returns at the first stage that fails:
        ' basic fields, id fields, duplicate prices, metadata rules, then UDF XML. Returns 0 when
        ' all pass, otherwise that stage's code, with a message in sErrorField where the stage
        ' provides one. bNew selects create mode, with no stored product to compare, or update
        ' mode.
        ValidateProductData = 0
        Dim sdt1 As String
        Dim sdt2 As String
        Dim lCheck As Boolean

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Try
            ' The ElseIf chain stops at the first failing field, so only one message is reported
            ' even when several fields are wrong.
            With oTmpProd
                'validate required fields, text, dates and unit cost:
                If Len(.ProductCategoryId) = 0 Then
                    ValidateProductData = -7
                    sErrorField = "Product category is required."
                ElseIf Len(.ProductStatus) = 0 Then
                    ValidateProductData = -7
                    sErrorField = "Product status is required."
                ElseIf IsValidateString(.ProductName) = False Then
                    ValidateProductData = -7
                    sErrorField = "Invalid character(s) in product name."
                ElseIf IsValidateString(.ProductDescription) = False Then
                    ValidateProductData = -7
                    sErrorField = "Invalid character(s) in product description."
                ElseIf IsValidateString(.ProductNumber) = False Then
                    ValidateProductData = -7
                    sErrorField = "Invalid character(s) in product number."
                ElseIf Len(.ProductOpenDate) > 0 And IsDate(.ProductOpenDate) = False Then
                    ValidateProductData = -7
                    sErrorField = "Invalid open date."
                ElseIf Len(.ProductCloseDate) > 0 And IsDate(.ProductCloseDate) = False Then
                    ValidateProductData = -7
                    sErrorField = "Invalid close date."
                ElseIf Len(.ProductUnitCost) > 0 And IsNumeric(.ProductUnitCost) = False Then
                    ValidateProductData = -7
                    sErrorField = "Invalid unit cost."
                ElseIf Len(.ProductUnitCost) > 0 And (.ProductUnitCost > 0 And Len(.ProductCurrency) = 0) Then
                    ValidateProductData = -7
                    sErrorField = "This Cost Currency field is required if a value was entered in the Unit Cost field."
                ElseIf Len(.ProductUnitCost) > 0 And (.ProductUnitCost < 0 Or .ProductUnitCost > 999999999999.99) Then
                    ValidateProductData = -7
                    sErrorField = "The field Unit cost requires a numeric value between 0 and 999,999,999,999.99."
                Else
                    ' Only a close date other than the default Date value is compared with the
                    ' open date; both go to ValidateDates as strings and are converted back into
                    ' the properties afterwards.
                    If .ProductCloseDate <> #12:00:00 AM# Then
                        sdt1 = .ProductOpenDate
                        sdt2 = .ProductCloseDate
                        lCheck = ValidateDates(sdt1, sdt2)
                        .ProductCloseDate = CDate(sdt2)
                        .ProductOpenDate = CDate(sdt1)
                        If lCheck = False Then
                            ValidateProductData = -7
                            sErrorField = "The open date must be earlier than the close date."
                        End If
                    End If
                End If

                ' A basic field failure returns before the id checks, so sErrorField's message is
                ' the one reported.
                If ValidateProductData <> 0 Then Exit Function

                'validate properties of identifier column type:
                Dim bValidateId As Boolean
                ' Each id is read into a local, passed to IsValidId and assigned back afterwards.
                ' Status and category are required; manager and developers are checked only when
                ' non-blank. Failures here are recorded on mErrEx with the field name instead of
                ' in sErrorField.
                Dim sValue As String
                sValue = .ProductStatus
                bValidateId = IsValidId(sValue, False)
                .ProductStatus = sValue
                If bValidateId = False Then
                    ValidateProductData = -7
                    mErrEx.SetError(ValidateProductData, " [ProductStatus]", False, "")
                End If
                sValue = .ProductCategoryId
                bValidateId = IsValidId(sValue, False)
                .ProductCategoryId = sValue
                If bValidateId = False Then
                    ValidateProductData = -7
                    mErrEx.SetError(ValidateProductData, " [ProductCategoryId]", False, "")
                End If

                If Trim(.ProductManager).Length > 0 Then
                    sValue = .ProductManager
                    bValidateId = IsValidId(sValue, False)
                    .ProductManager = sValue
                    If bValidateId = False Then
                        ValidateProductData = -7
                        mErrEx.SetError(ValidateProductData, " [ProductManager]", False, "")
                    End If
                End If
                If Trim(.ProductDevelopers).Length > 0 Then
                    sValue = .ProductDevelopers
                    bValidateId = IsValidId(sValue, True)
                    .ProductDevelopers = sValue
                    If bValidateId = False Then
                        ValidateProductData = -7
                        mErrEx.SetError(ValidateProductData, " [ProductDevelopers]", False, "")
                    End If
                End If
            End With

            ' Any id failure recorded on mErrEx ends validation here, returning -7.
            If mErrEx.HasError() Then Exit Function

            'validate price
            If Not oTmpProd.DicPrice Is Nothing AndAlso oTmpProd.DicPrice.Length > 0 Then
                ' Create mode looks for duplicates only within DicPrice; update mode also loads
                ' the stored prices and sets the duplicate message in sErrorField.
                If bNew = True Then
                    ValidateProductData = validateDuplicateProductPrice(oTmpProd.DicPrice, "")
                Else
                    'update
                    ValidateProductData = validateDuplicateProductPrice(oTmpProd.DicPrice, oTmpProd.ProductId)
                    If ValidateProductData = -7 Then
                        sErrorField = "This product already has a price. Duplicate price not allowed"
                    End If
                End If
            End If
            If ValidateProductData <> 0 Then Exit Function

            'Metadata
            ValidateProductData = ValidateMetadata(oTmpProd, sErrorField)
            ' Metadata rules run before UDF validation and fill sErrorField themselves; a nonzero
            ' result returns without checking UDFs.
            If ValidateProductData <> 0 Then Exit Function

            'UD Fields
            Dim objLookup As New ApiLookup
            objLookup.CPConnection = mCPCon
            ' UDF validation is the last check, and its return value becomes this function's
            ' result unchanged.
            If bNew = True Then
                ValidateProductData = objLookup.ValidateUDF(CPEntity.Product, oTmpProd.sxmlUDF, "", "", Albezo.Base.UIBase.CPMetadataCheck.Check)
            Else
                ValidateProductData = objLookup.ValidateUDF(CPEntity.Product, oTmpProd.sxmlUDF, oTmpProd.ProductId, "", Albezo.Base.UIBase.CPMetadataCheck.Check)
            End If

        Catch ex As Exception
            mErrEx.CopyError(ex, False)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try
    End Function

    'Validate duplicate Price
    Private Function validateDuplicateProductPrice(ByVal arrDicPrice() As ApiProductCurrency, Optional ByVal sProductId As String = "") As Integer
        ' Returns 0 when arrDicPrice has no conflicts, otherwise -7. Within the list, two
        ' non-deleted entries may not share a ProdCurId or a currency code. With sProductId,
        ' stored prices are loaded through GetProductById, and a stored price the list does not
        ' mention by ProdCurId may not share a code with any list entry. Errors are logged here
        ' but not copied into mCPEx.
        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim arrExistPrice() As ApiProductCurrency = Nothing
        Dim sProdCurId As String = ""
        Dim sCurCode As String = ""

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim ret As Integer = -1

        Try
            If sProductId.Length > 0 Then
                Dim tmpProd As New ApiProduct
                tmpProd = Me.GetProductById(sProductId)
                arrExistPrice = tmpProd.DicPrice
            End If

            ' Stored prices whose ProdCurId appears in the list are marked mExist, so the clash
            ' check below skips them: the list itself is editing or deleting those prices.
            If Not arrExistPrice Is Nothing AndAlso arrExistPrice.Length > 0 _
            AndAlso (Not arrDicPrice Is Nothing And arrDicPrice.Length > 0) Then

                For i = 0 To arrDicPrice.Length - 1

                    If Not arrDicPrice(i) Is Nothing Then
                        sProdCurId = arrDicPrice(i).ProdCurId
                        For j = 0 To arrExistPrice.Length - 1
                            If arrExistPrice(j).ProdCurId = sProdCurId Then
                                arrExistPrice(j).mExist = True
                            End If
                        Next
                    End If
                Next
            End If

            If Not arrDicPrice Is Nothing And arrDicPrice.Length > 0 Then
                For i = 0 To arrDicPrice.Length - 1
                    If Not arrDicPrice(i) Is Nothing Then
                        sProdCurId = arrDicPrice(i).ProdCurId
                        sCurCode = arrDicPrice(i).CurCode
                        If arrDicPrice(i).Deleted = False Then
                            ' Only later entries are compared, so each pair of list entries is
                            ' checked once; a deleted entry is not checked against the rest of the
                            ' list.
                            For k = i + 1 To arrDicPrice.Length - 1
                                With arrDicPrice(k)
                                    If .Deleted = False And .ProdCurId = sProdCurId Then
                                        ret = -7
                                        mErrEx.SetError(-7, "Duplicate product currency Id: " & sProdCurId, False, "")
                                        Exit Function
                                    ElseIf .Deleted = False And .CurCode = sCurCode Then
                                        ret = -7
                                        mErrEx.SetError(-7, "Duplicate product currency code: " & sCurCode, False, "")
                                        Exit Function
                                    End If
                                End With
                            Next
                        End If
                        ' Example: stored price A has code EUR. A list entry with an empty
                        ' ProdCurId and code EUR fails here, since A is not mentioned; a list
                        ' holding A flagged Deleted plus that new EUR entry passes, because A is
                        ' marked mExist.
                        If Not arrExistPrice Is Nothing AndAlso arrExistPrice.Length > 0 Then
                            For m = 0 To arrExistPrice.Length - 1
                                With arrExistPrice(m)
                                    If .mExist = False And .CurCode = sCurCode Then
                                        ret = -7
                                        mErrEx.SetError(-7, "This currency code already exists in Albezo: " & sCurCode, False, "")
                                        Exit Function
                                    End If
                                End With
                            Next
                        End If
                    End If
                Next
            End If
            ret = 0

        Catch ex As Exception
            mErrEx.CopyError(ex, True)

        Finally
            If mErrEx.HasError() Then mErrEx.WriteLogs(False)
            mErrEx = Nothing
            ' The result is assigned in Finally, so the Exit Function calls above still return -7
            ' and an exception returns the initial -1.
            validateDuplicateProductPrice = ret
        End Try
    End Function

    'validate product meta data
    Private Function ValidateMetadata(ByVal oTmpProd As ApiProduct, ByRef sErrMsg As String) As Integer
        ' Checks each Product metadata row against oTmpProd and returns 0 or the first failing
        ' code, with the field name in sErrMsg. Rows whose Field starts with Code or Text are
        ' filtered out. For an existing product the stored copy supplies the previous values and
        ' bIterate is False; for a new one a blank ApiProduct supplies them and bIterate stays
        ' True.
        Dim MetadataCache As Collection

        Dim oProduct As New ApiProduct

        Dim oField As CPMetadata1

        Dim oTmpPrevVal As Object = New Object
        Dim oTmpCurVal As Object = New Object
        Dim h As Integer = 0
        Dim sField As String = ""
        Dim bIterate As Boolean

        Dim mErrEx As ApiException = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        ValidateMetadata = h

        Try
            bIterate = True

            'get metacache
            Dim oMeta As New CPMetadata1
            oMeta.Entity = "Product"
            oMeta.CPConnection = mCPCon
            MetadataCache = oMeta.GetMetadataForEntity("Product", " AND Field NOT LIKE 'Code%' AND Field NOT LIKE 'Text%'")

            'validate each metadata rules
            If MetadataCache Is Nothing = False Then

                'get previous object if is editing session
                If IsValidId(oTmpProd.ProductId, False) Then
                    oProduct = New ApiProduct
                    oProduct.CPConnection = mCPCon
                    oProduct = oProduct.GetProductById(oTmpProd.ProductId)
                    bIterate = False
                End If

                For Each oField In MetadataCache
                    oTmpCurVal = GetEntityValueByMetaTag(oField.Field, oTmpProd)
                    oTmpPrevVal = GetEntityValueByMetaTag(oField.Field, oProduct)
                    h = oField.ValidateFields(oTmpCurVal, oTmpPrevVal, bIterate, False)
                    ' ValidateFields codes are mapped to API codes: 100 mandatory to -188, 101 not
                    ' editable to -191, 102 locked after entry to -192, 103 minimum length to
                    ' -189, 104 maximum length to -190; any other nonzero code is returned as it
                    ' is.
                    Select Case h
                        Case 100
                            ValidateMetadata = -188
                            sErrMsg = oField.Field & " does not pass system metadata mandatory check."
                        Case 101
                            ValidateMetadata = -191
                            sErrMsg = oField.Field & " does not pass system metadata Not Editable check."
                        Case 102
                            ValidateMetadata = -192
                            sErrMsg = oField.Field & " does not pass system metadata Locked After Entry check."
                        Case 103
                            ValidateMetadata = -189
                            sErrMsg = oField.Field & " does not pass system metadata Minimum length check."
                        Case 104
                            ValidateMetadata = -190
                            sErrMsg = oField.Field & " does not pass system metadata Maximum length check."
                        Case 0
                        Case Else
                            ValidateMetadata = h
                            sErrMsg = "Metadata error occurs on " & oField.Field
                    End Select

                    ' The first failing field ends the check, so later fields are not examined and
                    ' sErrMsg names only that one.
                    If h <> 0 Then Exit Function

                    'duplicate fields
                    If (oField.FieldFormat = 2 Or oField.FieldFormat = 0) AndAlso oField.DuplicateCheck = 2 Then
                        ' The duplicate check applies only to fields with FieldFormat 0 or 2,
                        ' DuplicateCheck 2 and a non-empty value; CheckDuplicate returning 1 fails
                        ' with -193.
                        If Len(CStr(oTmpCurVal)) > 0 Then
                            oField.CPConnection = mCPCon
                            h = oField.CheckDuplicate(oTmpProd.ProductId, CStr(oTmpCurVal), sField)
                            If h = 1 Then
                                ValidateMetadata = -193
                                sErrMsg = oField.Field & " does not pass system metadata duplicate check."
                                Exit Function
                            End If
                        End If
                    End If

                    If ValidateMetadata <> 0 Then Exit Function
                Next
            End If

        Catch ex As Exception
            ValidateMetadata = h
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Maps a metadata tag name to the matching property of oEntity and returns its value boxed as
    ''' Object, or Nothing. Example: "Technical" returns ProductDevelopers and "Business" returns
    ''' ProductManager. An unknown tag sets bOutofRange to True and nothing here sets it back to
    ''' False, so a caller reusing one variable across tags must clear it itself. A Nothing entity
    ''' returns Nothing without touching the flag.
    ''' </summary>
    Friend Function GetEntityValueByMetaTag(ByVal MetadataTag As String, ByRef oEntity As ApiProduct, Optional ByRef bOutofRange As Boolean = False) As Object
        Dim mErrEx As ApiException

        mErrEx = mCPEx.Clone
        mErrEx.SetSource(New StackFrame)

        Dim oVal As Object = Nothing

        Try

            If Not oEntity Is Nothing Then
                With oEntity
                    Select Case MetadataTag
                        Case "Business" : oVal = .ProductManager
                        Case "CategoryName" : oVal = .ProductCategoryId
                        Case "CloseDate" : oVal = .ProductCloseDate
                        Case "CostCurrency" : oVal = .ProductCurrency
                        Case "Description" : oVal = .ProductDescription
                        Case "FixedCost" : oVal = .ProductFixedUnitCost
                        Case "Name" : oVal = .ProductName
                        Case "Number" : oVal = .ProductNumber
                        Case "OpenDate" : oVal = .ProductOpenDate
                        Case "ShowOnEng" : oVal = .ShowOnEng
                        Case "ShowOnOpp" : oVal = .ShowOnOpp
                        Case "ShowOnReq" : oVal = .ShowOnReq
                        Case "Status" : oVal = .ProductStatus
                        Case "Technical" : oVal = .ProductDevelopers
                        Case "UnitCost" : oVal = .ProductUnitCost
                        Case "AvailToGuest" : oVal = .AvailToGuest
                        Case Else
                            bOutofRange = True
                    End Select
                End With
            End If

            GetEntityValueByMetaTag = oVal

        Catch ex As Exception
            GetEntityValueByMetaTag = oVal
            mErrEx.CopyError(ex, True)

        Finally
            mCPEx.CopyError(mErrEx, False)
            mErrEx.WriteLogs(False)
            mErrEx = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Runs from New after the base constructor; it resets mCPEx and creates both signatures.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        Me.mCPEx = New ApiException

        _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature

    End Sub

    ''' <summary>
    ''' Runs after deserialization and replaces missing signatures and Nothing strings with new
    ''' objects or empty strings, so code that calls .Length on or compares these strings behaves on
    ''' a deserialized object as on a new one. DicTeam and DicPrice may stay Nothing, which the
    ''' write paths test for before use.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)

        If _CreatedBy Is Nothing Then _CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        If _UpdatedBy Is Nothing Then _UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        If CR_RevRec_GL Is Nothing Then CR_RevRec_GL = String.Empty
        If DR_RevRec_GL Is Nothing Then DR_RevRec_GL = String.Empty
        If ProductCategoryId Is Nothing Then ProductCategoryId = String.Empty
        If ProductCurrency Is Nothing Then ProductCurrency = String.Empty
        If ProductDescription Is Nothing Then ProductDescription = String.Empty
        If ProductDetailDescription Is Nothing Then ProductDetailDescription = String.Empty
        If ProductDevelopers Is Nothing Then ProductDevelopers = String.Empty
        If ProductId Is Nothing Then ProductId = String.Empty
        If ProductName Is Nothing Then ProductName = String.Empty
        If ProductManager Is Nothing Then ProductManager = String.Empty
        If ProductNumber Is Nothing Then ProductNumber = String.Empty
        If ProductStatus Is Nothing Then ProductStatus = String.Empty
        If sxmlUDF Is Nothing Then sxmlUDF = String.Empty
        If WorkgroupId Is Nothing Then WorkgroupId = String.Empty

    End Sub

#End Region

End Class

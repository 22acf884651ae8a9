Imports Albezo.Base.BusinessBase
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

''' <summary>
''' ApiEngProduct included the operations for Engagement Products in Albezo Platform.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
<Guid("3A582359-91B2-460d-A1F4-8F38C9712AB8")>
Public Class ApiEngProduct
	Inherits APIEntityBase
       Implements Albezo.Base.BusinessBase.IEngProductBase

       'COM GUID
       Friend Const ClassId As String = "3A582359-91B2-460d-A1F4-8F38C9712AB8"

       'Version
       Const _mVersion As String = "15.00"
       Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngProduct
       ''' <summary>
       ''' Copied into every ProductEntity by PopulateProduct.
       ''' </summary>
       Const _ExternalClient As Boolean = True   'Client Type (false = internal client, true = external client)
       Public ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IEngProductBase.Entity
           Get
               Return _Entity
           End Get
       End Property

       Public Overloads ReadOnly Property mVersion As String Implements Base.BusinessBase.IEngProductBase.mVersion
           Get
               Return _mVersion
           End Get
       End Property

       'CSLA Property Data
       Private _CreatedBy, _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
       ''' <summary>
       ''' Deleted, CreatedBy and UpdatedBy are plain fields, not mCPVars entries, so they have no
       ''' metadata mappings and are not passed to metadata validation.
       ''' </summary>
       Private _Deleted As Boolean

       ''' <summary>
       ''' Gets or sets the record signature information of created engagement product.	
       ''' </summary>
       ''' <value>Signature</value>
       Public Property CreatedBy As Signature Implements Base.BusinessBase.IEngProductBase.CreatedBy
           Get
               Return _CreatedBy
           End Get
           Set(ByVal value As Signature)
               _CreatedBy = value
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the record signature information of updated engagement product.	
       ''' </summary>
       ''' <value>Signature</value>
       Public Property UpdatedBy As Signature Implements Base.BusinessBase.IEngProductBase.UpdatedBy
           Get
               Return _UpdatedBy
           End Get
           Set(ByVal value As Signature)
               _UpdatedBy = value
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets the deleted status of engagement product.
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property Deleted As Boolean Implements Base.BusinessBase.IEngProductBase.Deleted
           Get
               Return _Deleted
           End Get
           Set(ByVal value As Boolean)
               _Deleted = value
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets the engagement identity information of engagement product.	
       ''' </summary>
       ''' <value>Identity</value>
       Public Property Engagement As Identity Implements Base.BusinessBase.IEngProductBase.Engagement
           Get
               Return mCPVars.GetProperty("Engagement")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("Engagement", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the identifier of engagement product.
       ''' </summary>
       ''' <value>String</value>
       Public Property EngProductId As String Implements Base.BusinessBase.IEngProductBase.EngProductId
           Get
               Return CStr(mCPVars.GetProperty("EngProductId"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("EngProductId", Data.DbType.String, value)
           End Set

       End Property

       ''' <summary>
       ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
       ''' </summary>
       Friend ReadOnly Property Id() As String
           Get
               Return LCase(EngProductId)
           End Get
       End Property


       ''' <summary>
       ''' Gets or sets a short description of the engagement product. 
       ''' </summary>
       ''' <value>String</value>
       Public Property Description As String Implements Base.BusinessBase.IEngProductBase.Description
           Get
               Return CStr(mCPVars.GetProperty("Description"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("Description", Data.DbType.String, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the fixed cost status of imported product. If true, this is a fixed cost product; if false, the invoice is to be calculated.	
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property FixedCost As Boolean Implements Base.BusinessBase.IEngProductBase.FixedCost
           Get
               Return CBool(mCPVars.GetProperty("FixedCost"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("FixedCost", Data.DbType.Boolean, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the setting for modifying the Fixed Cost override for the Product.	
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property FixedCostOverride As Boolean Implements Base.BusinessBase.IEngProductBase.FixedCostOverride
           Get
               Return CBool(mCPVars.GetProperty("FixedCostOverride"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("FixedCostOverride", Data.DbType.Boolean, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the billing status of engagement product.	
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property Billed As Boolean Implements Base.BusinessBase.IEngProductBase.Billed
           Get
               Return CBool(mCPVars.GetProperty("Billed"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("Billed", Data.DbType.Boolean, value)
           End Set

       End Property


       ''' <summary>
       ''' Gets or sets the product identity information in the imported product.	
       ''' </summary>
       ''' <value>Identity</value>
       Public Property Product As Identity Implements Base.BusinessBase.IEngProductBase.Product
           Get
               Return mCPVars.GetProperty("Product")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("Product", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the billing date of imported product.	
       ''' </summary>
       ''' <value>Date</value>
       Public Property ProductDate As Date Implements Base.BusinessBase.IEngProductBase.ProductDate
           Get
               Return CDate(mCPVars.GetProperty("ProductDate"))
           End Get
           Set(ByVal value As Date)
               mCPVars.SetProperty("ProductDate", Data.DbType.DateTime, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets a negotiated price per unit of virtual cost. 	
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property NegotiatedPrice As Decimal Implements Base.BusinessBase.IEngProductBase.NegotiatedPrice
           Get
               Return CDec(mCPVars.GetProperty("NegotiatedPrice"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("NegotiatedPrice", Data.DbType.Decimal, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets a standard price from product catalog. 	
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property StandardCost As Decimal Implements Base.BusinessBase.IEngProductBase.StandardCost
           Get
               Return CDec(mCPVars.GetProperty("StandardCost"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("StandardCost", Data.DbType.Decimal, value)
           End Set

       End Property


       ''' <summary>
       ''' Gets or sets a number of product's virtual cost.	
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property Quantity As Decimal Implements Base.BusinessBase.IEngProductBase.Quantity
           Get
               Return CDec(mCPVars.GetProperty("Quantity"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("Quantity", Data.DbType.Decimal, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets a number of product's negotiated cost.
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property ProductNegotiatedCost As Decimal Implements Base.BusinessBase.IEngProductBase.ProductNegotiatedCost
           Get
               Return CDec(mCPVars.GetProperty("ProductNegotiatedCost"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("ProductNegotiatedCost", Data.DbType.Decimal, value)
           End Set

       End Property


       ''' <summary>
       ''' Gets or sets the project identity information of imported product.
       ''' </summary>
       ''' <value>Identity</value>
       Public Property Project As Identity Implements Base.BusinessBase.IEngProductBase.Project
           Get
               Return mCPVars.GetProperty("Project")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("Project", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the resource identity information in imported product. 	
       ''' </summary>
       ''' <value>Identity</value>
       Public Property Resource As Identity Implements Base.BusinessBase.IEngProductBase.Resource
           Get
               Return mCPVars.GetProperty("Resource")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("Resource", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the work location group identity information of imported product.
       ''' </summary>
       ''' <value>Identity</value>
       Public Property WorkLocationGroup As Identity Implements Base.BusinessBase.IEngProductBase.WorkLocationGroup
           Get
               Return mCPVars.GetProperty("WorkLocationGroup")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("WorkLocationGroup", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the work location identity information of imported product.		
       ''' </summary>
       ''' <value>Identity</value>
       Public Property WorkLocation As Identity Implements Base.BusinessBase.IEngProductBase.WorkLocation
           Get
               Return mCPVars.GetProperty("WorkLocation")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("WorkLocation", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the GL code in Credit Entry for revenue and cost backlogs.	
       ''' </summary>
       ''' <value>String</value>
       Public Property CRGL As String Implements Base.BusinessBase.IEngProductBase.CRGL
           Get
               Return CStr(mCPVars.GetProperty("CRGL"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("CRGL", Data.DbType.String, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the GL code description in Credit Entry for revenue and cost backlogs.	
       ''' </summary>
       ''' <value>String</value>
       Public Property CRGLDescription As String Implements Base.BusinessBase.IEngProductBase.CRGLDescription
           Get
               Return CStr(mCPVars.GetProperty("CRGLDescription"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("CRGLDescription", Data.DbType.String, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the GL code in Debit Entry for revenue and cost backlogs.	
       ''' </summary>
       ''' <value>String</value>
       Public Property DRGL As String Implements Base.BusinessBase.IEngProductBase.DRGL
           Get
               Return CStr(mCPVars.GetProperty("DRGL"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("DRGL", Data.DbType.String, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the GL code description in Debit Entry for revenue and cost backlogs.	
       ''' </summary>
       ''' <value>String</value>
       Public Property DRGLDescription As String Implements Base.BusinessBase.IEngProductBase.DRGLDescription
           Get
               Return CStr(mCPVars.GetProperty("DRGLDescription"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("DRGLDescription", Data.DbType.String, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the number defining how much of the product remains to be produced, expressed as a percentage of the product's Quantity value.	
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property PPC As Decimal Implements Base.BusinessBase.IEngProductBase.PPC
           Get
               Return CDec(mCPVars.GetProperty("PPC"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("PPC", Data.DbType.Decimal, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets adjusted % revenue recognized an the base revenue, given an imputed cost.
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property [RevAdj] As Decimal Implements Base.BusinessBase.IEngProductBase.RevAdj
           Get
               Return CDec(mCPVars.GetProperty("RevAdj"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("RevAdj", Data.DbType.Decimal, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the revenue method used for revenue calculations for a product.
       ''' </summary>
       ''' <value>Integer</value>
       Public Property RevMethod As Integer Implements Base.BusinessBase.IEngProductBase.RevMethod
           Get
               Return CInt(mCPVars.GetProperty("RevMethod"))
           End Get
           Set(ByVal value As Integer)
               mCPVars.SetProperty("RevMethod", Data.DbType.Int32, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the revenue method description for revenue calculations for a product.
       ''' </summary>
       ''' <value>String</value>
       Public Property RevMethDescription As String Implements Base.BusinessBase.IEngProductBase.RevMethDescription
           Get
               Return CStr(mCPVars.GetProperty("RevMethDescription"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("RevMethDescription", Data.DbType.String, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the revenue realized to date. 	
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property RevRec As Decimal Implements Base.BusinessBase.IEngProductBase.RevRec
           Get
               Return CDec(mCPVars.GetProperty("RevRec"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("RevRec", Data.DbType.Decimal, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the revenue anticipated for the product.	
       ''' </summary>
       ''' <value>Decimal</value>
       Public Property [RevTent] As Decimal Implements Base.BusinessBase.IEngProductBase.RevTent
           Get
               Return CDec(mCPVars.GetProperty("RevTent"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("RevTent", Data.DbType.Decimal, value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets the which indicates that the engagement product has been updated with a different revenue value.
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property [RRUpdate] As Boolean Implements Base.BusinessBase.IEngProductBase.RRUpdate
           Get
               Return CBool(mCPVars.GetProperty("RRUpdate"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("RRUpdate", Data.DbType.Boolean, value)
           End Set

       End Property

       ''' <summary>
       ''' Gets or sets which indicates whether a product in the engagement product list can be associated with a task.	
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property [AllowTaskLink] As Boolean Implements Base.BusinessBase.IEngProductBase.AllowTaskLink
           Get
               Return CBool(mCPVars.GetProperty("AllowTaskLink"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("AllowTaskLink", Data.DbType.Boolean, value)
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets which indicates whether a product in the engagement product list is currently linked to a task.	
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property [IsLinkedToTask] As Boolean Implements Base.BusinessBase.IEngProductBase.IsLinkedToTask
           Get
               Return CBool(mCPVars.GetProperty("IsLinkedToTask"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("IsLinkedToTask", Data.DbType.Boolean, value)
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets billable status for the engagement product. It defines the range of billable status values for the engagement product. The default value is invoiceable.	
       ''' </summary>
       ''' <value>Identity</value>
       Public Property BillableStatus As Identity Implements Base.BusinessBase.IEngProductBase.BillableStatus
           Get
               Return mCPVars.GetProperty("BillableStatus")
           End Get
           Set(value As Identity)
               mCPVars.SetProperty("BillableStatus", value)
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets invoice GLA for an engagement product.	
       ''' </summary>
       ''' <value>Identity</value>
       Public Property [InvoiceGLAId] As Identity Implements Base.BusinessBase.IEngProductBase.InvoiceGLAId
           Get
               Return mCPVars.GetProperty("InvoiceGLAId")
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("InvoiceGLAId", value)
           End Set
       End Property


       ''' <summary>
       ''' Gets or sets which indicates that the engagement product will not be invoiced. From Release 14.0, this field will be controlled by new property "Allow invoicing".
       ''' When "Allow invoicing" is unchecked, DoNotInvoice will be checked. When "Allow invoicing" is checked, DoNotInvoice will be unchecked.
       ''' </summary>
       ''' <value>Boolean</value>
       Public Property [DoNotInvoice] As Boolean Implements Base.BusinessBase.IEngProductBase.DoNotInvoice
           Get
               Return CBool(mCPVars.GetProperty("DoNotInvoice"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("DoNotInvoice", Data.DbType.Boolean, value)
           End Set
       End Property


       'Namespace Constructor
       Public Sub New()
           MyBase.New()
           mCPEx = New ApiException
           initial()
       End Sub

       'Overrides Metadata
       Protected Overrides Sub initial()
		' The base initial must run first. The properties below write into mCPVars.
		MyBase.initial()
		mCPEx.SetSource(New StackFrame) 'This will automatically set the Namespace, Class and Method information.
           ' Metadata is registered before any property is set, so the mappings exist when values
           ' are stored.
           setMetadataFields()
           ' Fresh Identity objects allow the code in this class to assign .Id and .Name directly
           ' without a null check.
           Engagement = New Identity
           Product = New Identity
           Project = New Identity
           Resource = New Identity
           WorkLocation = New Identity
           WorkLocationGroup = New Identity
           InvoiceGLAId = New Identity
       End Sub

       Private Sub setMetadataFields()
           With mCPVars
               ' The third argument is the lowercase element name used in the XML. For example,
               ' engagementproductid is the element SetPropertiesByXML reads for EngProductId.
               .SetMetadata("Description", "ProdDesc")
               .SetMetadata("ProductDate", "ProdBillingDate", "productdate", Data.DbType.DateTime)
               .SetMetadata("NegotiatedPrice", "ProdNegPrice", "negotiatedprice", Data.DbType.Decimal)
               .SetMetadata("Quantity", "ProdQty", "quantity", Data.DbType.Decimal)
               .SetMetadata("Project", "ProdProject", "project", Data.DbType.Object)
               .SetMetadata("WorkLocationGroup", "ProdShipGrp", "worklocationgroup", Data.DbType.Object)
               .SetMetadata("WorkLocation", "ProdShipLoc", "worklocation", Data.DbType.Object)
               .SetMetadata("Product", "Product", "product", Data.DbType.Object)
               .SetMetadata("Resource", "ResourceId", "resource", Data.DbType.Object)
               .SetMetadata("StandardCost", "ProdStdPrice", "standardcost", Data.DbType.Decimal)
               .SetMetadata("ProductNegotiatedCost", "ProductNegotiatedCost", "productnegotiatedcost", Data.DbType.Decimal)
               .SetMetadata("CRGL", String.Empty)
               .SetMetadata("DRGL", String.Empty)
               .SetMetadata("PPC", String.Empty, "ppc", Data.DbType.Decimal)
               .SetMetadata("RevAdj", String.Empty, "revadj", Data.DbType.Decimal)
               .SetMetadata("RevMethod", String.Empty, "revmethod", Data.DbType.Int32)
               .SetMetadata("Engagement", "Engagement", "engagement", Data.DbType.Object)
               .SetMetadata("EngProductId", "EngProductId", "engagementproductid", Data.DbType.String)
               .SetMetadata("FixedCost", "FixedCost")
               .SetMetadata("FixedCostOverride", "FixedCostOverride")
               .SetMetadata("Billed", "Billed", "billed", Data.DbType.Boolean)
               .SetMetadata("CRGLDescription", "CRGLDescription")
               .SetMetadata("DRGLDescription", "DRGLDescription")
               .SetMetadata("RevMethDescription", "RevMethDescription")
               .SetMetadata("RevRec", "RevRec", "revrec", Data.DbType.Decimal)
               .SetMetadata("RevTent", "RevTent", "revtent", Data.DbType.Decimal)
               .SetMetadata("RRUpdate", "RRUpdate", "rrupdate", Data.DbType.Boolean)
               .SetMetadata("InvoiceGLAId", "ProdInvoiceGLAId", "invoiceglaid", Data.DbType.Object)
			.SetMetadata("AllowTaskLink", "ProdAllowTaskLink", "allowtasklink", Data.DbType.Boolean)
			.SetMetadata("BillableStatus", "ProdBillableStatus", "billablestatus", Data.DbType.String)
		End With
       End Sub

       ''' <summary>
       ''' Runs the range and sign checks, then metadata validation unless bypassed. Errors are
       ''' recorded on a clone of mCPEx, and its logs are written in the Finally.
       ''' </summary>
       Friend Function validateMe() As Boolean
           Dim bValid As Boolean
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Try
               'Static field checking.
               'Is Product ID valid?
               If Not IsValidId(Product.Id) Then
                   Q.SetError(-297)
               End If

               'Is Quantity within +-9,999,999.99?
               If CDbl(Quantity) < -9999999.99 Or CDbl(Quantity) > 9999999.99 Then
                   Q.SetError(-291)
               End If

               'Is Negotiated Price within +-1 trillion?
               If CDbl(NegotiatedPrice) < -1000000000000 Or CDbl(NegotiatedPrice) > 1000000000000 Then
                   Q.SetError(-292)
               End If

               'Is Price multiplied by Quantity within +-1 trillion?
               If CDbl(Quantity * NegotiatedPrice) < -1000000000000 Or CDbl(Quantity * NegotiatedPrice) > 1000000000000 Then
                   Q.SetError(-348)
               End If

               If CDbl(ProductNegotiatedCost) < -1000000000000 Or CDbl(ProductNegotiatedCost) > 1000000000000 Then
                   Q.SetError(-293)
               End If

               'Product Quantity and Negotiated Price cannot both be negative.
               If Quantity < 0 And NegotiatedPrice < 0 Then
                   Q.SetError(-294)
               End If
               'Product Quantity and Negotiated Product Cost cannot both be negative.
               If Quantity < 0 And ProductNegotiatedCost < 0 Then
                   Q.SetError(-295)
               End If

               'Validate Metadata
               If BypassMetadataCheck <> Base.UIBase.CPMetadataCheck.BYPASS Then
                   Dim tmpLog As Albezo.CommonServices.DataTypes.CPLogs = validateMetadata()
                   If tmpLog.Count > 0 Then
                       For iCounter As Int16 = 0 To tmpLog.Count - 1 'Add Metadata Validation logs.
                           Q.AddLog(tmpLog.Item(iCounter))
                       Next
                       ' Each failed field is copied into Q's logs before one -89 error carries
                       ' the count, for example "3 items failed.".
                       Q.SetError(-89, tmpLog.Count & " items failed.")
                   End If
               End If
               ' bValid is set True after all checks have run. It is False only when an exception
               ' reaches the Catch. Errors recorded through Q.SetError are reported through Q and
               ' its logs.
               bValid = True
           Catch ex As Exception
               bValid = False
               Q.CopyError(ex, True)
           Finally
               If Q.HasError Then Q.WriteLogs()
               Q = Nothing
           End Try
           Return bValid
       End Function

       ''' <summary>
       ''' Returns the field-level failures from ApiMetadata. The caller treats any entry as a
       ''' validation failure.
       ''' </summary>
       Private Function validateMetadata() As Albezo.CommonServices.DataTypes.CPLogs
           Dim iErr As Integer
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim CPLogs As New Albezo.CommonServices.DataTypes.CPLogs
           Dim Entity As ApiEngProduct
           Dim api As New ApiMetadata

           api.CPConnection = mCPCon
           Try
               ' Add validates only the new values. Update also loads the stored record and
               ' passes its values alongside the new ones. For any other action neither branch
               ' runs and an empty log list is returned.
               If mAction = Base.BusinessBase.CPObjectAction.Add Then
                   CPLogs = api.Validate(Albezo.CommonServices.Enumerations.CPEntity.EngProduct, mCPVars, BypassMetadataCheck, mAction)
               ElseIf mAction = Base.BusinessBase.CPObjectAction.Update Then
                   Entity = New ApiEngProduct
                   Entity.CPConnection = mCPCon
                   iErr = Entity.GetById(EngProductId)
                   If iErr = 0 Then
                       CPLogs = api.Validate(Albezo.CommonServices.Enumerations.CPEntity.EngProduct, mCPVars, BypassMetadataCheck, mAction, EngProductId, Entity.mCPVars)
                   Else
                       Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_ERROR, "Retrieve existing object failed.")
                       Q.CopyError(Entity.CPException)
                   End If
               End If
               If iErr = 0 AndAlso CPLogs IsNot Nothing Then
                   Dim iNoOfFieldsNotValid As Integer = CPLogs.Count
                   If iNoOfFieldsNotValid = 0 Then
                       Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_RESULT, "Validate Metadata successfully.")
                   Else
                       Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_RESULT, iNoOfFieldsNotValid, "Total not valid fields:")
                       Q.Logs.Append(CPLogs)
                   End If
               End If
           Catch ex As Exception
               Q.CopyError(ex)
           Finally
               Entity = Nothing
               api = Nothing
               If Q.HasError Then mCPEx.CopyError(Q, True)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return CPLogs
       End Function

       Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.BusinessBase.CPObjectAction
           Dim oTmpSetting As Base.BusinessBase.CPObjectAction

           Dim cSource As New StackFrame
           Dim cEx As ApiException = mCPEx.Clone
           cEx.SetSource(cSource)
           cSource = Nothing

           If bisInputNumeric Then
               ' Codes 1, 2, 3 and 9 map to Add, Update, Delete and Save. Unknown input sets -845
               ' on the local exception clone.
               Select Case CStr(oSwitchSetting)
                   Case "1"
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Add
                   Case "2"
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Update
                   Case "3"
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Delete
                   Case "9"
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Save
                   Case Else
                       cEx.SetError(-845, "[Engagement Products].")
               End Select
           Else
               ' Textual actions compare against the lowercased enum names, so "UPDATE" and
               ' "update" both give Update.
               Select Case oSwitchSetting.ToString.ToLower
                   Case Base.BusinessBase.CPObjectAction.Add.ToString.ToLower
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Add
                   Case Base.BusinessBase.CPObjectAction.Update.ToString.ToLower
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Update
                   Case Base.BusinessBase.CPObjectAction.Delete.ToString.ToLower
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Delete
                   Case Base.BusinessBase.CPObjectAction.Save.ToString.ToLower
                       oTmpSetting = Base.BusinessBase.CPObjectAction.Save
                   Case Else
                       cEx.SetError(-845, "[Engagement Products].")
               End Select
           End If
           Return oTmpSetting
       End Function

       ''' <summary>
       ''' Fills this object from an XML element. The result is 0 on success, -10 for an Update or
       ''' Delete id that does not exist, and -9 for a malformed id or any other failure.
       ''' </summary>
       Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
           Dim Q As ApiException = mCPEx.Clone
           Dim Source As New StackFrame
           Dim xNode As Xml.Linq.XElement
           Dim sTmpEngProductId As String = String.Empty
           Dim iResult As Integer = -9
           Try
               Q.SetSource(Source)
               Source = Nothing

               ' The <root> and </root> tags are removed everywhere in the text, not just at the
               ' ends. The test is on "/root" at an index above 0, so a closing tag is needed to
               ' trigger it.
               If sXML.LastIndexOf("/root") > 0 Then
                   Dim sStartTag As String = "<root>"
                   Dim sEndTag As String = "</root>"
                   sXML = sXML.Replace(sStartTag, String.Empty)
                   sXML = sXML.Replace(sEndTag, String.Empty)
               End If

               xNode = Xml.Linq.XElement.Parse(CleanXMLString(sXML))
               ' With the default True, existing property values are kept and the XML only
               ' overlays them. Passing False resets the object through initial() first.
               If Not bNotInitialize Then initial()

               If xNode.Element("action") IsNot Nothing Then
                   Dim sActionInfo As String = String.Empty
                   Dim isInputNumeric As Boolean = True
                   sActionInfo = xNode.Element("action").Value
                   ' A numeric action is read as a code (1 Add, 2 Update, 3 Delete, 9 Save). Any
                   ' other text is matched against the action names, ignoring case.
                   If Not IsNumeric(sActionInfo) Then
                       isInputNumeric = False
                   End If
                   _Action = ConvertAction(sActionInfo, isInputNumeric)
               End If

               If xNode.Element("engagementproductid") IsNot Nothing Then
                   sTmpEngProductId = xNode.Element("engagementproductid").Value
                   ' A blank engagementproductid on Update or Delete falls back to the id already
                   ' held by this object.
                   If Trim(sTmpEngProductId).Length = 0 Then
                       If _Action = CPObjectAction.Update OrElse _Action = CPObjectAction.Delete Then
                           If EngProductId IsNot Nothing Then
                               sTmpEngProductId = EngProductId
                           End If
                       End If
                   End If

                   If sTmpEngProductId.Length > 0 Then
                       If IsValidId(sTmpEngProductId) Then
                           If _Action = CPObjectAction.Update OrElse _Action = CPObjectAction.Delete Then
                               ' Update and Delete must name an existing record, giving -10. A
                               ' malformed id gives -9. Exit Try skips the rest but still runs
                               ' the Finally.
                               If Not Exists(sTmpEngProductId) Then
                                   Q.SetError(-10, "Invalid EngProductId.", False)
                                   iResult = -10
                                   Exit Try
                               End If
                           End If
                           EngProductId = sTmpEngProductId
                       Else
                           Q.SetError(-9, "Invalid EngProductId.", False)
                           iResult = -9
                           Exit Try
                       End If
                   End If
               End If

               Dim xDocument As New Xml.XmlDocument
               ' The whole element is converted to an XmlDocument node and mapped onto the
               ' properties. This happens after the id checks, so the id validated above can be
               ' replaced by the mapping.
               Me.xmlNodeToEntity(xDocument.ReadNode(xNode.CreateReader))

               If xNode.Element("bypassmetadatacheck") IsNot Nothing Then
                   Dim sBypassMetadataCheckInfo As String = String.Empty
                   Dim isInputNumeric As Boolean = True
                   sBypassMetadataCheckInfo = xNode.Element("bypassmetadatacheck").Value
                   If Not IsNumeric(sBypassMetadataCheckInfo) Then
                       isInputNumeric = False
                   End If
                   BypassMetadataCheck = BypassMetadataCheckConvert(sBypassMetadataCheckInfo, isInputNumeric)
               Else
                   BypassMetadataCheck = Base.UIBase.CPMetadataCheck.NONE
               End If

               ' If the mapping left EngProductId empty, the id taken from the XML is put back
               ' for Update and Delete.
               If _Action = CPObjectAction.Update OrElse _Action = CPObjectAction.Delete Then
                   If Len(EngProductId) = 0 Then
                       EngProductId = sTmpEngProductId
                   End If
               End If
               ' 0 is returned only when every step above completes. The early exits leave -9 or
               ' -10, and an exception leaves the initial -9.
               iResult = 0
           Catch ex As Exception
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               mCPEx.WriteLogs()
               Q.Dispose()
               xNode = Nothing
           End Try
           Return iResult
       End Function

       ''' <summary>
       ''' Returns an empty string and sets an error when any argument is missing or the lookup
       ''' reports -11 or -10.
       ''' </summary>
       Friend Function getProductId(ByVal sEngagementId As String, ByVal sProductId As String, ByVal dtProductDate As DateTime) As String
           Dim Source As New StackFrame
           Dim Q As ApiException = mCPEx.Clone
           Dim sProductIdExists As String = String.Empty

           Try
               Q.SetSource(Source)
               Source = Nothing

               ' Clears any action left over from an earlier XML load before the lookup.
               _Action = Nothing
               Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sEngagementId, "sEngagementId: ")
               Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sProductId, "sProductId: ")
               Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, dtProductDate, "dtProductDate: ")

               If Len(sEngagementId) = 0 OrElse Len(sProductId) = 0 OrElse Len(dtProductDate) = 0 Then
                   Q.SetError(-7, "", False)
                   Return sProductIdExists
               End If

               validateConnection()
               If Len(sProductId) = 0 Then sProductId = Guid.Empty.ToString
               If Len(sEngagementId) = 0 Then sEngagementId = Guid.Empty.ToString

               ' get the product id from the ReverseAlbezo product id
               sProductIdExists = BusinessServices.Engagement.CheckCommand.GetProductId(New Guid(sEngagementId), New Guid(sProductId), dtProductDate).ReturnString
               ' The lookup signals failure with the strings "-11" and "-10". Both are turned
               ' into an empty result plus the matching error code, so callers only need to test
               ' for an empty string.
               If sProductIdExists = "-11" Then        'invalid AutoTimePhasing values
                   sProductIdExists = ""
                   Q.SetError(-11, "", False)
               ElseIf sProductIdExists = "-10" Then     'Not Found
                   sProductIdExists = ""
                   Q.SetError(-10, "The engagement product cannot be found.", False)
               End If

           Catch ex As Exception
               sProductIdExists = ""
               Q.CopyError(ex)
           Finally
               mCPEx.CopyError(Q)
               mCPEx.WriteLogs()
               Q = Nothing
           End Try
           Return sProductIdExists
       End Function

       Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.UIBase.CPMetadataCheck
           Dim oTmpSetting As Base.UIBase.CPMetadataCheck

           ' Numeric input: 1 is BYPASS, 2 is REQUIRE. Text input is matched by name, ignoring
           ' case. Anything unrecognised becomes NONE and never raises an error.
           If bisInputNumeric Then
               Select Case CStr(oSwitchSetting)
                   Case "1"
                       oTmpSetting = Base.UIBase.CPMetadataCheck.BYPASS
                   Case "2"
                       oTmpSetting = Base.UIBase.CPMetadataCheck.REQUIRE
                   Case Else
                       oTmpSetting = Base.UIBase.CPMetadataCheck.NONE
               End Select
           Else
               Select Case oSwitchSetting.ToString.ToLower
                   Case "bypass"
                       oTmpSetting = Base.UIBase.CPMetadataCheck.BYPASS
                   Case "require"
                       oTmpSetting = Base.UIBase.CPMetadataCheck.REQUIRE
                   Case Else
                       oTmpSetting = Base.UIBase.CPMetadataCheck.NONE
               End Select
           End If
           Return oTmpSetting
       End Function

	''' <summary>
       ''' Adds a new engagement product into the Albezo DB.
	''' </summary>
	''' <param name="sId">Specifies the calling entity.</param>
	''' <retvalue><see cref="Int32">Integer</see></retvalue>
	''' <retvalue>
	'''		<list type="bullet">
	'''		 <item>0 : Success</item>
	'''     <item>-1 : Unexpected error</item>
       '''     <item>-2 : Unable to connect the database.</item>
	'''		<item>-3 : Runtime error occurs.</item>
	'''		<item>-5 : The system date in local computer is differed from that in the database server.</item>
	'''		<item>-7 : Missing required parameter.</item>
	'''     <item>-14 : Parameters validation failed.</item>
       '''     <item>-89 : Invalid custom field value</item>
       '''     <item>-239 : Invalid ID for [Engagement].</item>
       '''     <item>-289 : The engagement product has been used in revenue calculations and cannot be deleted.</item>
       '''     <item>-290 : The product has been invoiced and cannot delete the product.</item>
	'''     <item>-292 : Negotiated Price should be within +-1 trillion.</item>
	'''     <item>-293 : Negotiated Product Cost should be within +-1 trillion.</item>
	'''     <item>-294 : Invalid Quantity and Negotiated Price configuration.</item>
	'''     <item>-295 : Invalid Quantity and Negotiated Product Cost configuration.</item>
	'''     <item>-296 : Invalid ID for [Engagement].</item>
	'''     <item>-348 : Negotiated Cost Total can not exceed 999,999,999,999,999.99 or be less than -999,999,999,999,999.99 .</item>
       '''     <item>-832 : This engagement has been locked by another user.</item>
       '''     <item>-845 : Invalid Action in the [Engagement Products].</item>
       ''' </retvalue> 
       Public Overrides Function Add(Optional ByRef sId As String = "") As Integer
           ' Add requires a valid Engagement.Id. The checks run in order: connection, creator
           ' default, validation, engagement existence, lock, customer lookup, then the save.
           Dim iResult As Integer
           Dim iCheck As Integer
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sId, "sId:")
           mAction = CPObjectAction.Add

           Dim EngagementDs As DataSet
           Dim sTmpEngProductId As String = ""
           Dim sKeyLock As String = String.Empty
           Dim ApiEng As ApiEngagement = Nothing
           Dim engProdList As BusinessServices.Engagement.ProductEntityList = Nothing
           Try
               iResult = -1

               If Not IsValidId(Engagement.Id) Then
                   iResult = -239
                   Q.SetError(-239, , True)
               End If
               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()

               ' A missing or invalid creator falls back to the connected user, so CreatedBy is
               ' always filled before validation.
               If _CreatedBy Is Nothing OrElse Not IsValidId(_CreatedBy.ActionPerson.Id) Then
                   _CreatedBy = New Signature(mCPCon.AlbezoUserId)
               End If

               If Not validateMe() Then
                   iResult = -14
                   Q.SetError(-14, "Validation failed.")
               End If

               Dim apiEngagementProduct As New ApiEngagement
               apiEngagementProduct.CPConnection = mCPCon
               If Not apiEngagementProduct.Exists(Engagement.Id) Then
                   iCheck = -296
                   Q.SetError(iCheck, "[" & Engagement.Id & "]")
               End If

               ApiEng = New ApiEngagement
               ApiEng.CPConnection = mCPCon
               sKeyLock = ApiEng.LockEngagement(Engagement.Id, True)
               ' The lock call returns the name of the lock holder. A holder other than the
               ' current login user gives -832. An empty name or our own name means we may
               ' proceed.
               If Trim(sKeyLock).Length > 0 AndAlso sKeyLock <> mCPCon.LoginUser.Name Then
                   iResult = -832
                   Q.SetError(-832, "[" & sKeyLock & "]")
                   Exit Try
               End If
               EngagementDs = apiEngagementProduct.GetCustomerById(Engagement.Id)
               ' Only the first row is read. The customer id it gives is needed by
               ' PopulateProduct to create the new item.
               If EngagementDs IsNot Nothing AndAlso EngagementDs.Tables.Count > 0 AndAlso EngagementDs.Tables(0).Rows.Count > 0 Then
                   _sCustomerId = COMUtility.FormatGuid(EngagementDs.Tables(0).Rows(0)("CustomerId").ToString)
               Else
                   iCheck = -9
                   Q.SetError(iCheck, "GetCustomerById failed")
               End If

               ' The whole product list of the engagement is loaded, the new item is added to it,
               ' and the list is saved as one unit.
               engProdList = BusinessServices.Engagement.ProductEntityList.GetProducts(New Guid(Engagement.Id), True)
               If engProdList IsNot Nothing Then
                   ' A caller-supplied id must be a valid id that is not already in use. With no
                   ' id, a new GUID becomes the engagement product id.
                   If Len(sId) > 0 Then
                       If Not IsValidId(sId) Then
                           Q.SetError(-7, "[sId]", True)
                       End If
                       sTmpEngProductId = sId
                       If Exists(sId) Then
                           Q.SetError(-7, "The Engagement ProductId already exists.", True)
                       End If
                   Else
                       sTmpEngProductId = System.Guid.NewGuid.ToString
                   End If
                   PopulateProduct(engProdList, sTmpEngProductId)

                   If engProdList.IsSavable Then
                       Try
                           engProdList.Save()
                           EngProductId = sTmpEngProductId
                           sId = sTmpEngProductId
                           iResult = 0
                           iCheck = 0
                           mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_WARNING, "Successfully saved new engagement product.")
                       Catch ex As Exception
                           iResult = iCheck
                           Q.CopyError(ex, True)
                           sTmpEngProductId = ""
                       End Try
                   Else
                       iCheck = -9
                       iResult = -9
                       EngProductId = ""
                       sTmpEngProductId = ""
                       Dim sMsg As New StringBuilder
                       sMsg.AppendFormat("Add Engagement Product failed")
                       Q.SetError(iCheck, sMsg.ToString, False)
                   End If
               End If
           Catch ex As Exception
               sId = ""
               sTmpEngProductId = ""
               Q.CopyError(ex, True)
           Finally
               ' The unlock runs whenever ApiEng was created, including after validation errors
               ' or a failed save.
               If ApiEng IsNot Nothing Then
                   sKeyLock = ApiEng.LockEngagement(Engagement.Id, False)
                   ApiEng = Nothing
               End If

               ' set the EngagementProduct ID of the object that was saved back into the caller's variable.
			sId = sTmpEngProductId
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return iResult
       End Function

       ''' <summary>
       ''' Copies this object's values onto a ProductEntity. For Update the entity is found in the
       ''' list; otherwise a new item is created. Failures are copied into mCPEx, not thrown.
       ''' </summary>
       Private Sub PopulateProduct(ByRef mProductList As BusinessServices.Engagement.ProductEntityList, Optional ByVal sEngProductId As String = "")
           Dim Qp As BusinessServices.Engagement.ProductEntity = Nothing
           Dim Source As New StackFrame
           Dim Q As ApiException = mCPEx.Clone
           Try
               Q.SetSource(Source)
               Source = Nothing

               ' This branches on mAction, which Add, Update and Delete set. It does not use
               ' _Action, which comes from the XML action element. On Update the existing list
               ' item is found through EngProductId, so the sEngProductId argument is ignored.
               If mAction = CPObjectAction.Update Then
                   If mProductList IsNot Nothing AndAlso mProductList.Count > 0 Then
                       Qp = mProductList.FindProductItem(New Guid(ValidatedId(EngProductId)))
                   End If
                   If Qp IsNot Nothing Then
                       Qp.EngagementProductId = New Guid(EngProductId)
                   Else
                       Q.SetError(-10, "The product cannot be found for the engagement: [" & Engagement.Id.ToString & "]", True)
                   End If
               Else
                   ' For Add, NewItem needs the customer id, so _sCustomerId must already be
                   ' filled from GetCustomerById before Add calls this method.
                   Qp = mProductList.NewItem(New Guid(_sCustomerId), New Guid(Engagement.Id), New Guid(sEngProductId))
               End If

               If Qp IsNot Nothing Then
                   With Qp
                       ' _ExternalClient is a constant True, so every product saved through this
                       ' class is marked as coming from an external client.
                       .ExternalClient = _ExternalClient   'always true
                       ' The business object is always told to require metadata, whatever
                       ' BypassMetadataCheck the caller set on this API object.
                       .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.OnlyMandatory)

                       .Comments = Me.Description
                       .FixedCost = Me.FixedCost
                       .EngagementFixed = Me.FixedCostOverride
                       .Billed = Me.Billed
                       If Not String.IsNullOrEmpty(Product.Id) Then .ProductId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Product.Id))
                       ' Values equal to DateTime.MinValue or Decimal.MinValue count as unset and
                       ' are not copied, so the business object keeps its own value. A real price
                       ' or quantity equal to Decimal.MinValue could not be stored through this
                       ' path.
                       If Me.ProductDate <> DateTime.MinValue Then .ProductDate = Me.ProductDate
                       If Me.NegotiatedPrice <> Decimal.MinValue Then .NegotiatedPrice = Me.NegotiatedPrice
                       If Me.StandardCost <> Decimal.MinValue Then .StandardPrice = Me.StandardCost
                       If Me.Quantity <> Decimal.MinValue Then .Quantity = Me.Quantity
                       If Me.ProductNegotiatedCost <> Decimal.MinValue Then .ProductNegotiatedCost = Me.ProductNegotiatedCost
                       If Not String.IsNullOrEmpty(Project.Id) Then .ProjectId = New CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Project.Id))
                       If Not String.IsNullOrEmpty(Resource.Id) Then .ResourceId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Resource.Id))
                       If Not String.IsNullOrEmpty(WorkLocationGroup.Id) Then .ShipToWorkLocationGroupId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(WorkLocationGroup.Id))
                       If Not String.IsNullOrEmpty(WorkLocation.Id) Then .ShipToWorkLocationId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(WorkLocation.Id))
                       .AllowTaskLink = AllowTaskLink
                       .DoNotInvoice = DoNotInvoice
                       ' When DoNotInvoice is True, InvoiceGLAId and BillableStatus are left
                       ' untouched and only a warning is logged. This also overrides anything
                       ' AllowTaskLink would allow.
                       If .DoNotInvoice Then
                           Q.SetWarnings("InvoiceGLAId and BillableStatus fields can not be set when DoNotInvoice is True")
                       Else
                           If Not String.IsNullOrEmpty(InvoiceGLAId.Id) Then .InvoiceGLAId = New CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(InvoiceGLAId.Id))
                           ' BillableStatus is copied only when task linking is allowed.
                           ' Otherwise it is forced to an empty string, which clears any stored
                           ' status.
                           If .AllowTaskLink Then
                               If BillableStatus IsNot Nothing AndAlso Not String.IsNullOrEmpty(BillableStatus.Id) Then
                                   .BillableStatus = New CommonServices.BO.DataTypes.IdentityField(Of String)(BillableStatus.Id)
                               End If
                           Else
                               .BillableStatus = New CommonServices.BO.DataTypes.IdentityField(Of String)(String.Empty)
                               Q.SetWarnings("Billable Status can not be set when AllowTaskLink is False")
                           End If
                       End If
                   End With
               End If
           Catch ex As Exception
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
       End Sub

	''' <summary>
       ''' Removes an existing engagement product from the Albezo DB.
	''' </summary>
	''' <param name="sId">Specifies the ID of the engagement product to be removed.</param>
	''' <retvalue><see cref="Int32">Integer</see></retvalue>
	''' <retvalue>
	'''		<list type="bullet">
	'''     <item>0 : Success.</item>
	'''     <item>-1 : Unexpected error.</item>
       '''     <item>-2 : Unable to connect the database.</item>
       '''     <item>-3 : Runtime error occurs.</item>
	'''     <item>-5 : The system date in local computer is differed from that in the database server.</item>
	'''     <item>-7 : Missing required parameter.</item>
	'''		<item>-9 : The engagement deletion failed.</item>
       '''     <item>-10 : The specified record is not found.</item>
       '''     <item>-289 : The engagement product has been used in revenue calculations and cannot be deleted.</item>
       '''     <item>-290 : The product has been invoiced and cannot delete the product.</item>
       '''     <item>-832 : This engagement has been locked by another user.</item>
       ''' </retvalue> 
       Public Overrides Function Delete(Optional sId As String = "") As Integer
           Dim iResult As Integer
           Dim iCheck As Integer
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim engProdList As BusinessServices.Engagement.ProductEntityList
           Dim engProdItem As BusinessServices.Engagement.ProductEntity = Nothing
           Dim sKeyLock As String = String.Empty
           Dim apiEng As ApiEngagement = Nothing
           Dim apiEngProd As ApiEngProduct = Nothing
           Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sId, "sId:")
           mAction = CPObjectAction.Delete

           Try
               iResult = -1
               ' A nonblank sId replaces EngProductId, so later steps all work on the same id.
               If Trim(sId).Length > 0 Then
                   EngProductId = sId
               End If
               ' check sId & EngProductId for validity
               If Not IsValidId(EngProductId) Then
                   iResult = -7
                   Q.SetError(-7, "EngProductId", True)
               End If
               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()

               ' check status
               apiEngProd = New ApiEngProduct
               apiEngProd.CPConnection = mCPCon
               apiEngProd.GetById(EngProductId)
               If apiEngProd.CPException.HasError Then
                   iResult = -9
                   Q.CopyError(apiEngProd.CPException)
                   ' This exit happens before any lock is taken, so there is nothing to release
                   ' on this path.
                   Exit Try
               End If

               ' Billed and revenue-recognized products are both reported. When both apply, -289
               ' is the code left in iResult.
               If apiEngProd.Billed = True Then
                   iResult = -290
                   Q.SetError(-290, "[Billed]")
               End If
               ' _RevenueRecognized comes from the GetById call above. It is True only when the
               ' stored RevRec is greater than zero.
               If apiEngProd._RevenueRecognized Then
                   iResult = -289
                   Q.SetError(-289, "[RevRec]")
               End If
               apiEng = New ApiEngagement
               apiEng.CPConnection = mCPCon

               ' The lock is taken on the engagement of the stored record, not on the Engagement
               ' property, so Delete works when only an id is supplied.
               sKeyLock = apiEng.LockEngagement(apiEngProd.Engagement.Id, True)
               If Trim(sKeyLock).Length > 0 AndAlso sKeyLock <> mCPCon.LoginUser.Name Then
                   iResult = -832
                   Q.SetError(-832, "[" & sKeyLock & "]")
                   Exit Try
               End If
               engProdList = BusinessServices.Engagement.ProductEntityList.GetProducts(New Guid(apiEngProd.Engagement.Id), True)
               If engProdList IsNot Nothing Then
                   engProdItem = engProdList.FindProductItem(New Guid(EngProductId))
                   ' If the item is not in the engagement's list, nothing is removed, but the
                   ' list is still saved when it is savable.
                   If engProdItem IsNot Nothing Then
                       engProdList.Remove(engProdItem)
                   End If

                   If engProdList.IsSavable Then
                       Try
                           engProdList.Save()
                           iCheck = 0
                           mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_WARNING, "Successfully deleted engagement product.")
                       Catch ex As Exception
                           iCheck = -9
                           Q.CopyError(ex, True)
                       End Try
                   Else
                       iCheck = -9
                       Dim sMsg As New StringBuilder
                       sMsg.AppendFormat("Delete Engagement Product failed")
                       Q.SetError(iCheck, sMsg.ToString, False)
                   End If
               End If
               ' Unlock on the normal path. The Catch below unlocks only when bRecordLocked shows
               ' a lock is held. The Finally does not unlock.
               sKeyLock = apiEng.LockEngagement(apiEngProd.Engagement.Id, False)
               iResult = iCheck
           Catch ex As Exception
               If apiEng IsNot Nothing AndAlso apiEng.bRecordLocked Then
                   sKeyLock = apiEng.LockEngagement(apiEngProd.Engagement.Id, False)
               End If
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
               apiEng = Nothing
           End Try
           Return iResult
       End Function

	''' <summary>
       ''' Checks whether or not the given engagement product exists in the Albezo DB.
	''' </summary>
	''' <param name="sId">
	''' Optional. String. Default is "" (empty string) which means using the ID property of the object.<br/>
       ''' Specifies the ID of the engagement product that is going to be checked.
	''' </param>
	''' <retvalue>True if the engagement product exists; False otherwise. False is also returned when unexpected error occurs.</retvalue>
       Public Overrides Function Exists(Optional sId As String = "") As Boolean
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim bExists As Boolean

           Try
               Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sId, "sId:")
               ' A blank sId falls back to EngProductId. GetById uses the same rule.
               If Trim(sId).Length = 0 Then
                   sId = EngProductId
               End If
               If Not IsValidId(sId) Then
                   Q.SetError(-7, "[sId]", True)
               End If

               validateConnection()

               ' NOLOCK reads without waiting on other transactions, and Deleted = 0 makes
               ' soft-deleted rows count as absent.
               Dim sSelectSQL As String = "SELECT 1 FROM EngagementProduct WITH (NOLOCK) WHERE Deleted = 0 AND EngagementProductId=? "
               Dim alSqlParam As New ArrayList
               ' The single ? placeholder is filled from the one entry in alSqlParam.
               alSqlParam.Add(New CommonServices.DataAccess.CPDBParameter("@EngProductId", DbType.Guid, COMUtility.String2Guid(sId)))
               Dim clsLU As New ApiLookup
               clsLU.CPConnection = mCPCon
               bExists = clsLU.exists(sSelectSQL, alSqlParam)
               Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_RESULT, bExists, "")
               alSqlParam = Nothing
           Catch ex As Exception
               'All error is treat as no exists
               bExists = False
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return bExists
       End Function

	''' <summary>
       ''' Retrieves an engagement product from the Albezo DB based on the engagement product ID.
	''' </summary>
	''' <param name="sId">Specifies the engagement product ID to be retrieved.</param>
       ''' <return>Integer</return>
       ''' <retvalue>
	'''		<list type="bullet">
	'''		 <item>0 : Success</item>
	'''     <item>-1 : Unexpected error</item>
       '''     <item>-2 : Unable to connect the database</item>
	'''		<item>-3 : Runtime error occurs</item>
	'''		<item>-5 : The system date in local computer is differed from that in the database server.</item>
	'''		<item>-7 : Missing required parameter.</item>
       '''     <item>-10 : The specified record is not found.</item>
       ''' </retvalue>
       Public Overrides Function GetById(Optional sId As String = "") As Integer
           ' Fills this object from the stored record. The result is 0 on success, -7 for an
           ' invalid id and -10 when no record exists.
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim iResult As Integer

           Try
               iResult = -1
               mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sId, "sId:")
               If Trim(sId).Length = 0 Then
                   sId = EngProductId
               End If
               If Not IsValidId(sId) Then
                   iResult = -7
                   Q.SetError(-7, "[sId]", True)
               End If

               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()

               Dim engProdList = CommonServices.[Shared].NameValueLists.EngagementProductsNameValueList.GetEngagementProduct(New Guid(sId))
               ' Only the first returned item is used.
               If engProdList IsNot Nothing And engProdList.Count > 0 Then
                   EngProductId = engProdList(0).Value.EngagementProductId.ToString
                   Engagement = New Identity(engProdList(0).Value.EngagementId.ToString, engProdList(0).Value.EngagementName, engProdList(0).Value.EngagementAltName)
                   Description = engProdList(0).Value.Comments
                   FixedCost = engProdList(0).Value.FixedCost
                   FixedCostOverride = engProdList(0).Value.EngagementFixed
                   Billed = engProdList(0).Value.Billed
                   ' Product, Project, WorkLocationGroup and WorkLocation are changed in place,
                   ' which relies on initial() having created these Identity objects.
                   Product.Id = engProdList(0).Value.ProductId.ToString
                   Product.Name = DBNull2Nothing(engProdList(0).Value.ProductName)
                   ' .Date drops the time part, so ProductDate always holds midnight of the
                   ' stored date.
                   ProductDate = DBNull2Nothing(engProdList(0).Value.ProductDate.Date)
                   ' Numeric fields are assigned only when not null. On a reused instance a null
                   ' column leaves the earlier value in place instead of clearing it.
                   If DBNull2Nothing(engProdList(0).Value.NegotiatedCost) IsNot Nothing Then NegotiatedPrice = engProdList(0).Value.NegotiatedCost
                   If DBNull2Nothing(engProdList(0).Value.StandardCost) IsNot Nothing Then StandardCost = engProdList(0).Value.StandardCost
                   If DBNull2Nothing(engProdList(0).Value.Quantity) IsNot Nothing Then Quantity = engProdList(0).Value.Quantity
                   If DBNull2Nothing(engProdList(0).Value.ProductNegotiatedCost) IsNot Nothing Then ProductNegotiatedCost = engProdList(0).Value.ProductNegotiatedCost

                   If DBNull2Nothing(engProdList(0).Value.ProjectId) IsNot Nothing Then Project.Id = engProdList(0).Value.ProjectId.ToString
                   Project.Name = DBNull2Nothing(engProdList(0).Value.ProjectName)
                   Project.AlternateName = DBNull2Nothing(engProdList(0).Value.ProjectAlterName)
                   If DBNull2Nothing(engProdList(0).Value.ResourceId) IsNot Nothing Then Resource = New Identity(engProdList(0).Value.ResourceId.ToString, engProdList(0).Value.ResourceName, engProdList(0).Value.ResourceAltName)
                   If DBNull2Nothing(engProdList(0).Value.WorkLocationGroupId) IsNot Nothing Then WorkLocationGroup.Id = engProdList(0).Value.WorkLocationGroupId.ToString
                   WorkLocationGroup.Name = DBNull2Nothing(engProdList(0).Value.WorkLocationGroup)
                   If DBNull2Nothing(engProdList(0).Value.WorkLocationId) IsNot Nothing Then WorkLocation.Id = engProdList(0).Value.WorkLocationId.ToString
                   WorkLocation.Name = DBNull2Nothing(engProdList(0).Value.WorkLocation)
                   If DBNull2Nothing(engProdList(0).Value.CrGL) IsNot Nothing Then CRGL = engProdList(0).Value.CrGL.ToString
                   CRGLDescription = DBNull2Nothing(engProdList(0).Value.CrGLDescription)
                   If DBNull2Nothing(engProdList(0).Value.DrGL) IsNot Nothing Then DRGL = engProdList(0).Value.DrGL.ToString
                   DRGLDescription = DBNull2Nothing(engProdList(0).Value.DrGLDescription)
                   If DBNull2Nothing(engProdList(0).Value.PPC) IsNot Nothing Then PPC = engProdList(0).Value.PPC
                   If DBNull2Nothing(engProdList(0).Value.RevAdj) IsNot Nothing Then RevAdj = engProdList(0).Value.RevAdj
                   If DBNull2Nothing(engProdList(0).Value.RevenueMethod) IsNot Nothing Then RevMethod = engProdList(0).Value.RevenueMethod
                   RevMethDescription = DBNull2Nothing(engProdList(0).Value.RevenueMethodDescription)
                   ' The raw RevRec value is kept in _TmpRevRec. A value above zero sets
                   ' _RevenueRecognized, which Delete uses to refuse deletion with -289. The flag
                   ' is only ever set to True here, and Delete reads it from a fresh instance.
                   _TmpRevRec = DBNull2Nothing(engProdList(0).Value.RevRec)
                   If Not IsDBNull(_TmpRevRec) Then
                       If CDec(_TmpRevRec) > 0 Then _RevenueRecognized = True
                   End If
                   RevRec = CDec(DBNull2Nothing(engProdList(0).Value.RevRec))
                   RevTent = CDec(DBNull2Nothing(engProdList(0).Value.RevTent))
                   RRUpdate = engProdList(0).Value.RRUpdate
                   Dim strId As String = engProdList(0).Value.CreatedBy.ToString
                   ' ValidatedId is called with True for the creator and updater ids before the
                   ' Signature objects are built.
                   CreatedBy = New Signature(ValidatedId(strId, True), engProdList(0).Value.CreatedByName, engProdList(0).Value.CreatedByAltName, DBNull2Nothing(engProdList(0).Value.CreatedOn.Date))
                   strId = engProdList(0).Value.UpdatedBy.ToString
                   UpdatedBy = New Signature(ValidatedId(strId, True), engProdList(0).Value.UpdatedByName, engProdList(0).Value.UpdatedByAltName, DBNull2Nothing(engProdList(0).Value.UpdatedOn.Date))
                   DoNotInvoice = engProdList(0).Value.DoNotInvoice
                   AllowTaskLink = DBNull2Nothing(engProdList(0).Value.AllowTaskLink)
                   IsLinkedToTask = DBNull2Nothing(engProdList(0).Value.IsLinkedToTask)
                   If DBNull2Nothing(engProdList(0).Value.BillableStatus) IsNot Nothing Then BillableStatus = New Identity(engProdList(0).Value.BillableStatus, engProdList(0).Value.BillableStatusDesc)
                   If DBNull2Nothing(engProdList(0).Value.InvoiceGLAId) IsNot Nothing Then InvoiceGLAId = New Identity(engProdList(0).Value.InvoiceGLAId.ToString, engProdList(0).Value.GLACode)
                   iResult = 0
               Else
                   iResult = -10
                   Q.SetError(-10, "No data found.", False)
               End If

           Catch ex As Exception
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return iResult
       End Function

	''' <summary>
       ''' Updates an existing engagement product's properties in the Albezo DB.
	''' </summary>
	''' <return>Integer</return>
	''' <retvalue>
	'''		<list type="bullet">
	'''		 <item>0 : Success</item>
	'''     <item>-1 : Unexpected error</item>
       '''     <item>-2 : Unable to connect the database.</item>
	'''		<item>-3 : Runtime error occurs.</item>
	'''		<item>-5 : The system date in local computer is differed from that in the database server.</item>
	'''		<item>-7 : Missing required parameter.</item>
       '''     <item>-9 : The engagement product update failed.</item>
	'''     <item>-14 : Parameters validation failed.</item>
       '''     <item>-89 : Invalid custom field value</item>
       '''     <item>-289 : The engagement product has been used in revenue calculations and cannot be deleted.</item>
       '''     <item>-290 : The product has been invoiced and cannot delete the product.</item>
	'''     <item>-292 : Negotiated Price should be within +-1 trillion.</item>
	'''     <item>-293 : Negotiated Product Cost should be within +-1 trillion.</item>
	'''     <item>-294 : Invalid Quantity and Negotiated Price configuration.</item>
	'''     <item>-295 : Invalid Quantity and Negotiated Product Cost configuration.</item>
	'''     <item>-296 : Invalid ID for [Engagement].</item>
	'''     <item>-347 : The billing status of this product prevents it being updated using Engagement Products.</item>
       '''     <item>-348 : Negotiated Cost Total can not exceed 999,999,999,999,999.99 or be less than -999,999,999,999,999.99 </item>
       '''     <item>-832 : This engagement has been locked by another user.</item>
       ''' </retvalue>
       Public Overrides Function Update() As Integer
           ' Update needs EngProductId and Engagement.Id set. The order is: billed check, updater
           ' default, validation, lock, populate, save. The unlock happens in the Finally.
           Dim iError As Integer
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, EngProductId, "EngProductId:")
           mAction = CPObjectAction.Update

           Dim sLockKey As String = String.Empty
           Dim engProducts As BusinessServices.Engagement.ProductEntityList = Nothing
           Dim Api As ApiEngagement = Nothing
           Dim iCheck As Integer = -1
           Try
               iError = -1
               If Not IsValidId(EngProductId) Then
                   iError = -7
                   Q.SetError(-7, "[EngProductId]", True)
               End If
               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()

               'We need to check the current status of ENgProductId.
               Dim tmpApi As New ApiEngProduct()
               tmpApi.CPConnection = mCPCon
               ' The stored record is loaded into a separate instance so that its Billed flag can
               ' be checked without overwriting the values the caller is saving.
               tmpApi.GetById(EngProductId)
               '-----------------------------------------------------

               If tmpApi.Billed Then
                   iError = -347
                   Q.SetError(-347)
               End If

               ' A missing or invalid updater falls back to the connected user.
               If _UpdatedBy Is Nothing OrElse Not IsValidId(_UpdatedBy.ActionPerson.Id) Then
                   _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
               End If

               If Not validateMe() Then
                   iError = -14
                   Q.SetError(-14, "Validation failed.")
               End If

               Api = New ApiEngagement
               Api.CPConnection = mCPCon
               ' Update locks the engagement named by the caller's Engagement property. That
               ' property must hold the engagement id before Update is called.
               sLockKey = Api.LockEngagement(Engagement.Id, True)
               If Trim(sLockKey).Length > 0 AndAlso sLockKey <> mCPCon.LoginUser.Name Then
                   iCheck = -832
                   iError = iCheck
                   Q.SetError(iCheck, "[" & sLockKey & "]")
                   Exit Try
               End If
               engProducts = BusinessServices.Engagement.ProductEntityList.GetProducts(New Guid(Engagement.Id), True)
               If engProducts IsNot Nothing Then
                   ' No id is passed, so PopulateProduct takes its Update branch and looks the
                   ' item up by EngProductId.
                   PopulateProduct(engProducts)
                   'Platform will handle the situation.
                   If engProducts.IsSavable Then
                       Try
                           engProducts.Save()
                           iError = 0
                           iCheck = 0
                           mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_WARNING, "Successfully saved existing engagement product.")
                       Catch ex As Exception
                           iError = iCheck
                           Q.CopyError(ex, True)
                       End Try

                   Else
                       iCheck = -9
                       iError = -9
                       ' When the list is not savable, EngProductId is cleared on this object.
                       EngProductId = ""
                       Dim sMsg As New StringBuilder
                       sMsg.AppendFormat("Update Engagement Product failed")
                       Q.SetError(iCheck, sMsg.ToString, False)
                   End If
               End If
           Catch ex As Exception
               Q.CopyError(ex, True)
           Finally
               ' The engagement is unlocked here on every path once Api was created.
               If Api IsNot Nothing Then
                   sLockKey = Api.LockEngagement(Engagement.Id, False)
                   Api = Nothing
               End If
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return iError
       End Function

	''' <summary>
       ''' Retrieves a list of engagement product records from the Albezo DB.
	''' </summary>
	''' <param name="iRetRows">Optional. Integer. Default is -1 (all). Specifies how many rows should be returned.</param>
	''' <return>DataSet</return>
	''' <retvalue>DataSet - the list of engagement products.</retvalue>
       Public Overrides Function GetList(Optional iRetRows As Short = -1) As DataSet
           ' iRetRows limits the number of rows. The default of -1 returns all rows.
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim cEngProdSet As New DataSet
           Dim cEngProdSetList As New DataSet
           Dim cEngProdAdapter As New Csla.Data.ObjectAdapter
           Dim beEngProductList As Object = Nothing

           Q.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, iRetRows, "iRetRows:")
           Try
               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()

               Dim plist = CommonServices.[Shared].NameValueLists.EngagementProductsNameValueList.GetEngagementProductList(iRetRows)
               ' Comments and NegotiatedCost are renamed to Description and NegotiatedPrice here,
               ' so GetList columns match the property names. GetByEngagementId keeps the source
               ' names.
               beEngProductList = (From item In plist Select item.Value.CustomerId, item.Value.EngagementId, item.Value.EngagementProductId, item.Value.ProductId,
                               Description = item.Value.Comments, item.Value.ProductDate, item.Value.ProductName, item.Value.ProductUnitCost, item.Value.ProductCurrency, item.Value.Quantity, NegotiatedPrice = item.Value.NegotiatedCost, item.Value.ProductNegotiatedCost,
                               item.Value.ProjectId, item.Value.ProjectName, item.Value.WorkLocationGroupId, item.Value.WorkLocationGroup, item.Value.WorkLocationId, item.Value.WorkLocation, item.Value.ResourceId, item.Value.ResourceName, item.Value.DoNotInvoice).ToList

               cEngProdAdapter.Fill(cEngProdSetList, beEngProductList)
               cEngProdSet = cEngProdSetList
               ' The DataSet itself is never Nothing here. An empty first table sets -10 but
               ' still returns the empty DataSet. Nothing is returned only after an exception.
               If cEngProdSet Is Nothing Then      ' run error
                   Q.SetError(-9, "[GetList]", False)
               ElseIf cEngProdSet.Tables.Count > 0 And cEngProdSet.Tables(0).Rows.Count < 1 Then
                   Q.SetError(-10, "[GetList]", False)
               End If
           Catch ex As Exception
               cEngProdSet = Nothing
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return cEngProdSet
       End Function

	''' <summary>
       ''' Retrieves a list of engagement product records from the Albezo DB based on a specific engagement ID.
	''' </summary>
       ''' <param name="sEngagementId">Specifies the engagement ID for engagement products returned.</param>
	''' <return>DataSet</return>
	''' <retvalue>DataSet - the list of engagement products of the engagement.</retvalue>
       Public Function GetByEngagementId(sEngagementId As String) As DataSet
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim cEngProdSet As DataSet
           Dim cEngProdSetList As New DataSet
           Dim cEngProdAdapter As New Csla.Data.ObjectAdapter
           Dim beEngProductList As Object = Nothing

           Try
               mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sEngagementId, "sEngagementId:")
               If Not IsValidId(sEngagementId) Then
                   Q.SetError(-7, "[sEngagementId]", True)
               End If

               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()

               Dim engProdList = CommonServices.[Shared].NameValueLists.EngagementProductsNameValueList.GetEngProductsByEngagementId(New Guid(sEngagementId))
               ' Columns keep their source names (Comments, NegotiatedCost), unlike GetList,
               ' which renames them.
               beEngProductList = (From item In engProdList Select item.Value.CustomerId, item.Value.EngagementId, item.Value.EngagementProductId, item.Value.ProductId,
                                   item.Value.Comments, item.Value.ProductDate, item.Value.ProductName, item.Value.ProductUnitCost, item.Value.ProductCurrency, item.Value.Quantity, item.Value.NegotiatedCost,
                                   item.Value.ProductNegotiatedCost, item.Value.ProjectId, item.Value.ProjectName, item.Value.ProjectAlterName, item.Value.WorkLocationGroupId, item.Value.WorkLocationGroup,
                                   item.Value.WorkLocationId, item.Value.WorkLocation, item.Value.ResourceId, item.Value.ResourceName, item.Value.RevenueMethod, item.Value.RevenueMethodDescription,
                                   item.Value.ParentProductName, item.Value.ParentDate, item.Value.ParentDescription, item.Value.CrGLDescription, item.Value.DrGLDescription, item.Value.DoNotInvoice, item.Value.AllowTaskLink,
                                   item.Value.IsLinkedToTask, item.Value.BillableStatus, item.Value.InvoiceGLAId).ToList

               cEngProdAdapter.Fill(cEngProdSetList, beEngProductList)
               cEngProdSet = cEngProdSetList
               If cEngProdSet Is Nothing Then      ' run error
                   Q.SetError(-9, "[GetByEngagementId]", False)
               ElseIf cEngProdSet.Tables.Count > 0 And cEngProdSet.Tables(0).Rows.Count < 1 Then
                   Q.SetError(-10, "[GetByEngagementId]", False)
               End If
           Catch ex As Exception
               cEngProdSet = Nothing
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return cEngProdSet
       End Function

       Public Function GetProductPrice(sProductId As String, sCurrency As String) As DataSet
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim cDataSet As DataSet = Nothing
           Dim cDataSetList As New DataSet
           Dim cObjectAdapter As New Csla.Data.ObjectAdapter
           Dim tmObjectList As Object = Nothing

           Try
               mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sProductId, "sProductId:")
               mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sCurrency, "sCurrency:")
               If Not IsValidId(sProductId) Then
                   Q.SetError(-7, "[sProductId]", True)
               End If
               ' A blank currency is rejected with -7 just like an invalid product id.
               If Trim(sCurrency).Length = 0 Then
                   Q.SetError(-7, "[sCurrency]", True)
               End If

               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()
               Dim prodDefaultList = CommonServices.[Shared].NameValueLists.ProductDefaultsNameValueList.GetProductsByCode(New Guid(sProductId), sCurrency)
               ' Only the price and the fixed unit cost are returned for the product in the given
               ' currency.
               tmObjectList = (From item In prodDefaultList Select item.Value.Price, item.Value.ProductFixedUnitCost).ToList

               cObjectAdapter.Fill(cDataSetList, tmObjectList)
               cDataSet = cDataSetList
               If cDataSet Is Nothing Then      ' run error
                   Q.SetError(-9, "[GetProductPrice]", False)
               ElseIf cDataSet.Tables.Count > 0 And cDataSet.Tables(0).Rows.Count < 1 Then
                   Q.SetError(-10, "[GetProductPrice]", False)
               End If
           Catch ex As Exception
               cDataSet = Nothing
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return cDataSet
       End Function

       ''' <summary>
       ''' Returns the products available for engagements. An empty catalog gives -10.
       ''' </summary>
       Public Function GetProducts() As DataSet
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim cDataSet As DataSet = Nothing
           Dim cDataSetList As New DataSet
           Dim cObjectAdapter As New Csla.Data.ObjectAdapter
           Dim tmObjectList As Object = Nothing

           Try
               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()
               Dim prodList = CommonServices.[Shared].NameValueLists.ProductNameForEngagementNameValueList.GetProductsForEngagement()
               tmObjectList = (From item In prodList Select item.Value.ProductCategoryId, item.Value.ProductId, item.Value.ProductName, item.Value.ProductDescription, item.Value.ProductStatus, item.Value.ProductNumber,
                               item.Value.ProductOpenDate, item.Value.ProductCloseDate, item.Value.ProductManager, item.Value.ProductUnitCost, item.Value.ProductFixedUnitCost, item.Value.ProductCurrency).ToList

               cObjectAdapter.Fill(cDataSetList, tmObjectList)
               cDataSet = cDataSetList
               If cDataSet Is Nothing Then      ' run error
                   Q.SetError(-9, "[GetProducts]", False)
               ElseIf cDataSet.Tables.Count > 0 And cDataSet.Tables(0).Rows.Count < 1 Then
                   Q.SetError(-10, "[GetProducts]", False)
               End If
           Catch ex As Exception
               cDataSet = Nothing
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return cDataSet
       End Function

       Public Function GetProjects(sEngagementId As String) As DataSet
           Dim Q As ApiException = mCPEx.Clone
           Q.SetSource(New StackFrame)
           Dim cDataSet As DataSet = Nothing
           Dim cDataSetList As New DataSet
           Dim cObjectAdapter As New Csla.Data.ObjectAdapter
           Dim tmObjectList As Object = Nothing

           Try
               mCPEx.SetLogs(Base.UIBase.CPLogLevelType.CP_LOG_DEBUG, sEngagementId, "sEngagementId:")
               If Not IsValidId(sEngagementId) Then
                   Q.SetError(-7, "[sEngagementId]", True)
               End If

               '-----------------------------------------------------------------------------
               ' initialize CPLoginUserSession and connect to Albezo DB
               '-----------------------------------------------------------------------------
               InitializeGlobalContext()
               validateConnection()
               Dim prjNVList = CommonServices.[Shared].NameValueLists.ProjectsNameValueList.GetByEngagementBasic(New Guid(sEngagementId))
               ' Each project row carries its id, name and alternate name.
               tmObjectList = (From item In prjNVList Select item.Value.ProjectId, item.Value.Name, item.Value.AlternateName).ToList

               cObjectAdapter.Fill(cDataSetList, tmObjectList)
               cDataSet = cDataSetList
               If cDataSet Is Nothing Then      ' run error
                   Q.SetError(-9, "[GetProjects]", False)
               ElseIf cDataSet.Tables.Count > 0 And cDataSet.Tables(0).Rows.Count < 1 Then
                   Q.SetError(-10, "There are no projects under this engagement", False)
               End If
           Catch ex As Exception
               cDataSet = Nothing
               Q.CopyError(ex, True)
           Finally
               mCPEx.CopyError(Q)
               Q.WriteLogs()
               Q = Nothing
           End Try
           Return cDataSet
       End Function

       <OnDeserialized()>
       Private Sub OnDeserialized(context As StreamingContext)
           ' Deserialization can leave these as Nothing. They are reset to empty signatures and
           ' empty strings so later Trim, Len and Id checks receive a value.
           If _CreatedBy Is Nothing Then _CreatedBy = New Signature()
           If _UpdatedBy Is Nothing Then _UpdatedBy = New Signature()
           If CRGL Is Nothing Then CRGL = String.Empty
           If CRGLDescription Is Nothing Then CRGLDescription = String.Empty
           If DRGL Is Nothing Then DRGL = String.Empty
           If DRGLDescription Is Nothing Then DRGLDescription = String.Empty
           If EngProductId Is Nothing Then EngProductId = String.Empty
           If Description Is Nothing Then Description = String.Empty
           If RevMethDescription Is Nothing Then RevMethDescription = String.Empty
       End Sub

#Region "Private Data"
       Private _sCustomerId As String = ""
       Friend _RevenueRecognized As Boolean
       Friend _TmpRevRec As Object
       ''' <summary>
       ''' _Action is filled from the XML action element. It is separate from mAction, which the
       ''' Add, Update and Delete methods set.
       ''' </summary>
       Friend _Action As CPObjectAction
#End Region
   End Class

' Declares the WCF service contracts through which clients read and change exchange rates,
' expenses, expense reports, functions, invoices, knowledge-management items, lookup codes,
' opportunities, products and projects. Inputs arrive as strings, dates, decimals, enums and the
' Api-prefixed classes from the imported namespaces. Results go back in the WS-prefixed wrapper
' types, in per-module result classes under BrareLia, or, for the knowledge-management upload and
' download contracts, in request and response message classes. Each interface has its own XML
' namespace, so operations with the same name in different interfaces, such as Add, GetList,
' GetUDF or SaveUDF, stay separate on the wire. Several operations hand back a new id or an
' updated object through ByRef parameters, which WCF returns in the reply message alongside the
' return value.
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Namespace WCF

    ''' <summary>
    ''' The namespace is stamped on every message of this contract. Changing it, or renaming a
    ''' method or one of its parameters, changes the wire contract, and clients generated from the
    ''' published metadata stop matching.
    ''' </summary>
    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/ExchangeRate")>
    Public Interface IExchangeRate
        ''' <summary>
        ''' Add and Update take the same ApiExchangeRate class but answer in different wrapper
        ''' types, so a client cannot handle their results the same way.
        ''' </summary>
        <OperationContract()> Function Add(ByVal oExchangeRate As CysaLia.ApiExchangeRate) As WSString
        <OperationContract()> Function Update(ByVal oExchangeRate As CysaLia.ApiExchangeRate) As WSInt32
        ''' <summary>
        ''' GetExchangeRateId and GetExchangeRateByDate take identical inputs: a base currency, a
        ''' target currency and a date. Date is a value type, so a caller can never leave the date
        ''' out.
        ''' </summary>
        <OperationContract()> Function GetExchangeRateId(ByVal BaseCurrencyCode As String, ByVal ToCurrencyCode As String, ByVal SDate As Date) As WSString
        <OperationContract()> Function GetExchangeRateByDate(ByVal BaseCurrencyCode As String, ByVal ToCurrencyCode As String, ByVal SDate As Date) As WSString
        ''' <summary>
        ''' GetExRate uses different parameter names from the two lookups above. Parameter names
        ''' become element names in the request message, so they cannot be aligned without breaking
        ''' existing callers.
        ''' </summary>
        <OperationContract()> Function GetExRate(ByVal sBaseCurr As String, ByVal sToCurr As String, ByVal ActionDate As Date) As BrareLia.ExchangeRate.WSExchangeRate
    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/Expense")>
    Public Interface IExpense
        'New Api
#Region "Methods"
        ''' <summary>
        ''' The id comes first and is ByRef, and the status travels as a WSInt32. WCF sends sId in
        ''' the request and again in the reply, so a value set by the service reaches the caller
        ''' through this parameter.
        ''' </summary>
        <OperationContract()> Function Add(ByRef sId As String, ByVal oExpense As ApiExpense) As WSInt32
        ''' <summary>
        ''' CreateByXML puts the ByRef id last, the reverse of Add. Keep this order in mind when
        ''' moving a caller from one creation style to the other.
        ''' </summary>
        <OperationContract()> Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        ''' <summary>
        ''' UpdateByXML names its target through a separate ByVal id. Unlike CreateByXML, no id
        ''' comes back to the caller.
        ''' </summary>
        <OperationContract()> Function UpdateByXML(ByVal sXML As String, ByVal sExpenseId As String) As WSInt32

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32
        ''' <summary>
        ''' Finds an expense id from a user-defined field name and value. Opportunity, Product and
        ''' Project repeat this two-string form, while the LookupIds version adds a CPEntity
        ''' argument to choose the entity kind.
        ''' </summary>
        <OperationContract()> Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        <OperationContract()> Function Exists(ByVal sId As String) As WSBoolean
#End Region

        'New Api
#Region "Properties"
        ''' <summary>
        ''' Returns the module's own WSExpense class rather than a generic wrapper, so any change to
        ''' that class's serialized members changes this operation's schema.
        ''' </summary>
        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.Expense.WSExpense
        ''' <summary>
        ''' iRetRows is a Short, so the largest value a caller can send is 32767. Every GetList and
        ''' GetExpenseList in these contracts uses the same Short type for this argument.
        ''' </summary>
        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet
        ''' <summary>
        ''' The filters are four separate id strings, not one criteria object. Adding a filter
        ''' therefore means adding a parameter, and that changes the contract.
        ''' </summary>
        <OperationContract()> Function GetExpenseList(ByVal iRetRows As Short, ByVal sCustomerId As String, ByVal sEngagementId As String, ByVal sProjectId As String, ByVal sResourceId As String) As WSDataSet
        ''' <summary>
        ''' Takes no input. Together with GetByXML, CreateByXML and UpdateByXML it forms an
        ''' XML-string interface that runs alongside the ApiExpense-based Add and Update. The
        ''' Opportunity contract exposes the same set.
        ''' </summary>
        <OperationContract()> Function GetXMLStructure() As WSString
        <OperationContract()> Function GetByXML(ByVal sXML As String, ByVal sExpenseId As String) As WSString
        ''' <summary>
        ''' Update sits in the Properties region while Add sits in Methods. Regions only group
        ''' source text and have no effect on the contract.
        ''' </summary>
        <OperationContract()> Function Update(ByVal oExpense As ApiExpense) As WSInt32
#End Region

        'New Api
#Region "Expense entry properties"
        ''' <summary>
        ''' Most entry lookups end with a search string. Several also take a parent id: GetTypes
        ''' takes a category id, GetWorkLocations a work location group id, GetWorkCodes a work code
        ''' category id, GetEngagements a customer id and GetProjects an engagement id. A client
        ''' needs the level above before it can query the level below.
        ''' </summary>
        <OperationContract()> Function GetCategories(ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetTypes(ByVal sCategoryId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetWorkLocationGroups(ByVal sProjectId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetWorkLocations(ByVal sProjectId As String, ByVal sWorkLocationGroupId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetWorkCodeCategories(ByVal sProjectId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetWorkCodes(ByVal sProjectId As String, ByVal sWorkCodeCategoryId As String, ByVal sSearchString As String) As WSDataSet
        ''' <summary>
        ''' The customer, engagement, project and task lookups all start with a resource id, so
        ''' their results are asked for on behalf of a given resource.
        ''' </summary>
        <OperationContract()> Function GetCustomers(ByVal sResourceId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetEngagements(ByVal sResourceId As String, ByVal sCustomerId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetProjects(ByVal sResourceId As String, ByVal sEngagementId As String, ByVal sSearchString As String) As WSDataSet
        <OperationContract()> Function GetAssociatedTasks(ByVal sResourceId As String, ByVal sProjectId As String, ByVal sSearchString As String) As WSDataSet
        ''' <summary>
        ''' GetFixedFees and GetCurrency take no search string, unlike the lookups above.
        ''' </summary>
        <OperationContract()> Function GetFixedFees(ByVal sEngagementId As String) As WSDataSet
        <OperationContract()> Function GetCurrency() As WSDataSet


        ''' <summary>
        ''' These GetAll and metadata operations take no arguments. The mandatory-field and
        ''' hidden-field metadata come back as two separate data sets.
        ''' </summary>
        <OperationContract()> Function GetAllEntityLists() As WSDataSet
        <OperationContract()> Function GetAllWorkCategoriesAndWorkCodes() As WSDataSet
        <OperationContract()> Function GetAllWorkLocGroupsAndWorkLocs() As WSDataSet
        <OperationContract()> Function GetMetadataMandatoryEntityFields() As WSDataSet
        <OperationContract()> Function GetMetadataHiddenEntityFields() As WSDataSet
        ''' <summary>
        ''' This GetUDF has no entity argument, unlike the LookupIds and Product versions. WCF
        ''' serializes enum values by member name, so adding or renaming CPUDFReturnType members
        ''' changes what clients may send.
        ''' </summary>
        <OperationContract()> Function GetUDF(ByVal retOption As Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString
        <OperationContract()> Function GetUDFCodeOptions(ByVal codeName As String, ByVal searchString As String) As WSString

        ''' <summary>
        ''' The fields arrive as one XML string. LookupIds, Opportunity, Product and Project repeat
        ''' the same three-argument signature, and all of them pass the metadata choice as a
        ''' CPMetadataCheck enum.
        ''' </summary>
        <OperationContract()> Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32
#End Region
        'New Api
#Region "Credit Card"
        ''' <summary>
        ''' The transactions arrive as one string rather than a typed list. sErrorXml is ByRef, so
        ''' whatever the service puts in it comes back in the reply next to the status code.
        ''' </summary>
        <OperationContract()> Function PopulateCreditCardTable(ByVal CreditCardTransactions As String, ByRef sErrorXml As String) As WSInt32
#End Region

    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/ExpenseReport")>
    Public Interface IExpenseReport
        'New Api
#Region "Methods"
        ''' <summary>
        ''' bBatched is a required Boolean filter. MarkExpenseReportAsBatched below can then flag a
        ''' report. The Invoice contract has the same pairing in GetInvoices and
        ''' MarkInvoiceAsBatched.
        ''' </summary>
        <OperationContract()> Function GetExpenseReports(ByVal bBatched As Boolean) As WSDataSet
        ''' <summary>
        ''' Takes the report id and returns the module's own WSExpenseReport class rather than a
        ''' data set.
        ''' </summary>
        <OperationContract()> Function GetExpenseReport(ByVal expenseReportId As String) As BrareLia.ExpenseReport.WSExpenseReport
        <OperationContract()> Function MarkExpenseReportAsBatched(ByVal expenseReportId As String) As WSInt32
#End Region

    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/FunctionSkill")>
    Public Interface IFunctionSkill
        'New API
#Region "Methods"
        ''' <summary>
        ''' Returns a typed WSFunctionSkillArray for one function id. The ToXml member below has no
        ''' OperationContract attribute, so implementers must still provide it, but WCF does not
        ''' publish it as an operation.
        ''' </summary>
        <OperationContract()> Function GetFunctionSkills(ByVal sFunctionId As String) As BrareLia.FunctionSkill.WSFunctionSkillArray
        ''' <summary>
        ''' The skills arrive as an array. On the wire it is an XML sequence, and both an empty
        ''' array and a null array are valid messages that the implementation must handle.
        ''' </summary>
        <OperationContract()> Function Save(ByVal sFunctionId As String, ByVal myFunctionSkills As ApiFunctionSkill()) As WSInt32
        'Add Data Contract through XMLNode trick
        Function ToXml(ByVal oFunctionSkill As ApiFunctionSkill) As WSXmlNode
#End Region ' Methods
    End Interface


    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/Functions")>
    Public Interface IFunctions

        'New Api
#Region "Methods" ' Methods

        ''' <summary>
        ''' Like the exchange-rate Add, this Add returns a WSString and has no ByRef id, unlike
        ''' Expense, Opportunity and Project.
        ''' </summary>
        <OperationContract()> Function Add(ByVal myFunctionDescription As CysaLia.ApiFunctionDescription) As WSString
        <OperationContract()> Function Update(ByVal myFunctionDescription As CysaLia.ApiFunctionDescription) As WSInt32

#End Region ' Methods

        'New Api
#Region "Properties" ' Properties
        <OperationContract()> Function GetFunctions() As WSDataSet
        <OperationContract()> Function GetFunction(ByVal sFunctionId As String) As BrareLia.Functions.WSFunction
        ''' <summary>
        ''' GetFunctionByBillingRole reads the link between a billing role and a function, and
        ''' UptBillingRoleWithFunction sets it from two ids.
        ''' </summary>
        <OperationContract()> Function GetFunctionByBillingRole(ByVal sBillingRoleId As String) As WSString
        <OperationContract()> Function UptBillingRoleWithFunction(ByVal sBillingRoleId As String, ByVal sFunctionId As String) As WSInt32
#End Region ' Properties

    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/Invoice")>
    Public Interface IInvoice
        'New Api
#Region "Methods"
        ''' <summary>
        ''' The filters combine a batched flag, an Integer status, a customer id and an engagement
        ''' id. The Boolean and Integer must always be sent, while the two strings can be left
        ''' empty.
        ''' </summary>
        <OperationContract()> Function GetInvoices(ByVal bBatched As Boolean, ByVal iStatus As Integer, ByVal sCustomerId As String, ByVal sEngagementId As String) As WSDataSet
        ''' <summary>
        ''' GetInvoice addresses the invoice by its number and GetInvoiceById by its id. Both return
        ''' the same WSInvoice class.
        ''' </summary>
        <OperationContract()> Function GetInvoice(ByVal sInvoiceNumber As String) As BrareLia.Invoice.WSInvoice
        <OperationContract()> Function GetInvoiceById(ByVal sInvoiceId As String) As BrareLia.Invoice.WSInvoice
        ''' <summary>
        ''' Each detail operation takes the invoice id and returns its own array wrapper. Billed
        ''' items are split into time, support time, expenses, fixed fees, products and additional
        ''' items. Write-offs are split into expense, product, support-time and time write-offs, and
        ''' payments come separately.
        ''' </summary>
        <OperationContract()> Function GetPaymentInfo(ByVal sInvoiceId As String) As BrareLia.Invoice.WSPaymentsInfoArray
        <OperationContract()> Function GetAdditionalItems(ByVal sInvoiceId As String) As BrareLia.Invoice.WSAdditionalItemArray
        <OperationContract()> Function GetExpenseWriteOffs(ByVal sInvoiceId As String) As BrareLia.Invoice.WSExpenseWriteOffArray
        <OperationContract()> Function GetInvoicedExpenses(ByVal sInvoiceId As String) As BrareLia.Invoice.WSInvoicedExpenseArray
        <OperationContract()> Function GetInvoicedFixedFees(ByVal sInvoiceId As String) As BrareLia.Invoice.WSInvoicedFixedFeeArray
        <OperationContract()> Function GetInvoicedProduct(ByVal sInvoiceId As String) As BrareLia.Invoice.WSInvoicedProductArray
        <OperationContract()> Function GetInvoicedSupportTime(ByVal sInvoiceId As String) As BrareLia.Invoice.WSInvoicedSupportTimeArray
        <OperationContract()> Function GetInvoicedTime(ByVal sInvoiceId As String) As BrareLia.Invoice.WSInvoicedTimeArray
        <OperationContract()> Function GetProductWriteOffs(ByVal sInvoiceId As String) As BrareLia.Invoice.WSProductWriteOffArray
        <OperationContract()> Function GetSupportWriteOffs(ByVal sInvoiceId As String) As BrareLia.Invoice.WSSupportTimeWriteOffArray
        <OperationContract()> Function GetTimeWriteOffs(ByVal sInvoiceId As String) As BrareLia.Invoice.WSTimeWriteOffArray
        ''' <summary>
        ''' Takes only the invoice id. Pair it with GetInvoices and its bBatched filter to tell
        ''' batched invoices from unbatched ones.
        ''' </summary>
        <OperationContract()> Function MarkInvoiceAsBatched(ByVal sInvoiceId As String) As WSInt32

        ''' <summary>
        ''' The invoice total is passed as a Decimal, and GetPaymentTotal answers in a WSDecimal.
        ''' Decimal keeps currency amounts free of binary floating-point rounding on both sides.
        ''' </summary>
        <OperationContract()> Function CheckPaymentTotal(ByVal sInvoiceId As String, ByVal dInvoiceTotal As Decimal) As WSInt32
        <OperationContract()> Function GetPaymentTotal(ByVal sInvoiceId As String) As WSDecimal
        ''' <summary>
        ''' AddPaymentInfoByClass takes an ApiInvPaymentInfo, while AddPaymentInfo spells the
        ''' payment out as separate parameters. Both return the created id through ByRef sId. The
        ''' flat form carries the exchange rate twice, once as a string and once as a Decimal.
        ''' </summary>
        <OperationContract()> Function AddPaymentInfoByClass(ByRef sId As String, ByVal oPayment As ApiInvPaymentInfo) As WSInt32
        <OperationContract()> Function AddPaymentInfo(ByRef sId As String, ByVal sInvoiceId As String, ByVal sCustomerId As String, ByVal sBillingOfficeId As String, ByVal sEngagementId As String, ByVal sPaymentCurrencyCode As String, ByVal dPaymentAmount As Decimal, ByVal dtaPaymentDate As Date, ByVal sPaymentExRate As String, ByVal dPaymentExRate As Decimal) As WSInt32

        ''' <summary>
        ''' Looks up one billing office by id. LookupIds also has GetBillingOffices with a
        ''' billing-office id argument.
        ''' </summary>
        <OperationContract()> Function GetBillingOfficeById(ByVal sBillingOfficeId As String) As WSDataSet

#End Region

    End Interface


#Region "KM Versions"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/KMVersion")>
    Public Interface IKMVersion

        ''' <summary>
        ''' Takes an attachment id. The delete and reset operations below also take the attachment
        ''' id first.
        ''' </summary>
        <OperationContract()> _
        Function GetVersionControl(ByVal sAttachmentId As String) As WSDataSet

        ''' <summary>
        ''' Takes a category string and a required Boolean for deleting everything. The single-item
        ''' delete below instead names one version id.
        ''' </summary>
        <OperationContract()> _
        Function KMDeleteBatchVersionItems(ByVal sAttachmentId As String, ByVal sCategory As String, ByVal bDeleteAllFlag As Boolean) As WSInt32

        <OperationContract()> _
        Function KMDeleteVersionItem(ByVal sAttachmentId As String, ByVal sVersionid As String) As WSInt32

        <OperationContract()> _
        Function KMResetCheckedout(ByVal sAttachmentId As String) As WSInt32

    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/KMVersionUploadDownload")>
    Public Interface IKMVersionUploadDownload

#Region "To retrieve the version number of the attachment version history in KM"

        ''' <summary>
        ''' Each upload and download operation takes one request object and returns one response
        ''' object. All inputs and outputs travel inside those classes, so changing a message class
        ''' changes the operation.
        ''' </summary>
        <OperationContract()> _
        Function LoadKMArticleHist(ByVal requestMessage As LoadKMArticleHistRequest) As LoadKMArticleHistResponse

#End Region

#Region "To restore a previous version of a Knowledge Management attachment"

        ''' <summary>
        ''' Uses the same single request and response shape as LoadKMArticleHist.
        ''' </summary>
        <OperationContract()> _
        Function KMUpdateVersion(ByVal requestMessage As KMUpdateVersionRequest) As KMUpdateVersionResponse

#End Region

    End Interface

#End Region

#Region "Knowledge Management"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/KnowledgeManagement")>
    Public Interface IKnowledgeManagement
#Region "GetCPLinkList Method"

        ''' <summary>
        ''' This attribute has no line-continuation underscore, unlike its neighbours. Implicit
        ''' continuation after an attribute makes both forms compile to the same contract.
        ''' </summary>
        <OperationContract()>
        Function GetCPLinkList(ByVal sRefType As String) As WSDataSet

#End Region

#Region "GetKMs Method"

        ''' <summary>
        ''' Takes a search string, a category, a subcategory and three code values as separate
        ''' strings.
        ''' </summary>
        <OperationContract()> _
        Function GetKMs(ByVal searchString As String, ByVal kmCategory As String, ByVal kmSubCategory As String, ByVal kmCode1 As String, ByVal kmCode2 As String, ByVal kmCode3 As String) As WSDataSet
#End Region

#Region "GetKMCategories Method"

        <OperationContract()> _
        Function GetKMCategories() As WSDataSet

#End Region

#Region "GetKMSubCategories Method"
        ''' <summary>
        ''' Takes a category, matching the category argument of GetKMs.
        ''' </summary>
        <OperationContract()> _
        Function GetKMSubCategories(ByVal kmCategory As String) As WSDataSet

#End Region

#Region "GetKMCodeFields Method"

        ''' <summary>
        ''' Returns a WSCodes2 rather than a data set. GetTextFields below returns a WSTexts2. Both
        ''' are keyed by a resource id.
        ''' </summary>
        <OperationContract()> _
        Function GetKMCodeFields(ByVal resourceId As String) As WSCodes2

#End Region

#Region "GetResourcesForKM Method"

        <OperationContract()> _
        Function GetResourcesForKM(ByVal resourceId As String) As WSDataSet

#End Region

#Region "GetTextFields Method"

        <OperationContract()> _
        Function GetTextFields(ByVal resourceId As String) As WSTexts2

#End Region

#Region "GetWorkgroupForKM Method"

        <OperationContract()> _
        Function GetWorkgroupForKM(ByVal resourceId As String) As WSDataSet

#End Region

#Region "DeleteKMByName Method"

        ''' <summary>
        ''' DeleteKMByName addresses an item by name and DeleteKMById by id. The upload and download
        ''' contract makes the same name-or-id split for reading and updating.
        ''' </summary>
        <OperationContract()> _
        Function DeleteKMByName(ByVal kmName As String) As WSInt32

#End Region

#Region "DeleteKMById Method"

        <OperationContract()> _
        Function DeleteKMById(ByVal kmId As String) As WSInt32

#End Region





    End Interface

#End Region

#Region "Knowledge Management Upload and Download"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/KnowledgeManagementUploadDownload")>
    Public Interface IKnowledgeManagementUploadDownload
#Region "GetKMByName Method"

        ''' <summary>
        ''' Uses the same single request and response shape as the version upload contract. Get,
        ''' create and both updates each have their own pair of message classes.
        ''' </summary>
        <OperationContract()> _
        Function GetKMByName(ByVal requestMessage As GetKMByNameRequest) As GetKMByNameResponse

#End Region

#Region "KM By ID"

        <OperationContract()> _
        Function GetKMById(ByVal requestMessage As GetKMByIdRequest) As GetKMByIdResponse

#End Region

#Region "Create KM Method"

        <OperationContract()> _
        Function CreateKM(ByVal requestMessage As CreateKMRequest) As CreateKMResponse

#End Region

#Region "UpdateKMByName Method"

        ''' <summary>
        ''' UpdateKMByName and UpdateKMById mirror the name-or-id split of the delete operations.
        ''' </summary>
        <OperationContract()> _
        Function UpdateKMByName(ByVal requestMessage As UpdateKMByNameRequest) As UpdateKMByNameResponse

#End Region

#Region "UpdateKMById Method"

        <OperationContract()> _
        Function UpdateKMById(ByVal requestMessage As UpdateKMByIdRequest) As UpdateKMByIdResponse

#End Region

    End Interface

#End Region

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/LookupIds")>
    Public Interface ILookupIds

#Region "Methods"

        ''' <summary>
        ''' The table name is a plain string, so the caller picks which code table is searched by
        ''' description.
        ''' </summary>
        <OperationContract()> _
        Function GetCodeByDescription(ByVal description As String, ByVal tableName As String) As WSString
#End Region

#Region "Properties"

        <OperationContract()> _
        Function GetCodeDetail(ByVal codeType As String) As WSDataSet

        <OperationContract()> _
        Function GetCountryCode() As WSDataSet

        ''' <summary>
        ''' Filters currencies by a description string rather than a code.
        ''' </summary>
        <OperationContract()> _
        Function GetCurrencyCodes(ByVal currencyDescription As String) As WSDataSet

        <OperationContract()> _
        Function GetProvincesByCountry(ByVal countryCode As String) As WSDataSet

        <OperationContract()> _
        Function GetWorkLocationGroups() As WSDataSet

        ''' <summary>
        ''' GetWorkLocationsByGroupName and GetWorkLocationsByGroupId below return work locations
        ''' from a group name or a group id.
        ''' </summary>
        <OperationContract()> _
        Function GetWorkLocationsByGroupName(ByVal workLocationGroupName As String) As WSDataSet

        <OperationContract()> _
        Function GetWorkCodeCategories() As WSDataSet

        <OperationContract()> _
        Function GetWorkCodesByCategory(ByVal sWorkCodeCategoryId As String) As WSDataSet

        <OperationContract()> _
        Function GetWorkLocationsByGroupId(ByVal sWorkLocationGroupId As String) As WSDataSet

        <OperationContract()> Function GetBillingOffices(ByVal sBillingOfficeId As String) As WSDataSet

        ''' <summary>
        ''' Takes a table name plus a global workgroup id and a workgroup id, all as strings.
        ''' </summary>
        <OperationContract()> Function GetLookUpCodes(ByVal sTableName As String, ByVal sResourceGWkgpId As String, ByVal sResourceWkgpId As String) As WSDataSet

        <OperationContract()> Function GetPayrollCycle() As WSDataSet
        <OperationContract()> Function GetCertificationCycle() As WSDataSet

        <OperationContract()> Function GetHelpDesks() As WSDataSet

        <OperationContract()> Function GetTimeZones() As WSDataSet

        <OperationContract()> Function GetGlobalWorkgroupIds(ByVal workgroupId As String) As WSDataSet

        <OperationContract()> Function GetWorkgroupIdByName(ByVal workgroupName As String) As WSDataSet

        <OperationContract()> Function GetFeatures(ByVal roleId As String) As WSDataSet

        <OperationContract()> Function GetRoles() As WSDataSet
        ''' <summary>
        ''' The CPEntity enum says which kind of record sId belongs to. The answer comes back as a
        ''' WSIdentity rather than a data set.
        ''' </summary>
        <OperationContract()> Function GetNameById(ByVal iEntity As Albezo.CommonServices.Enumerations.CPEntity, ByVal sId As String) As WSIdentity

        ''' <summary>
        ''' The table name, up to three column names and the filter all arrive as plain strings, so
        ''' the data set returned depends entirely on those values.
        ''' </summary>
        <OperationContract()> Function GetLookupFields(ByVal sTableName As String, ByVal sRetColumn1 As String, ByVal sRetColumn2 As String, ByVal sRetColumn3 As String, ByVal sFilter As String) As WSDataSet
#End Region

#Region "UDFs"

        ''' <summary>
        ''' These UDF operations serve any entity by taking CPEntity first. additionalId and
        ''' actionResourceId are passed through unchanged in form to the entity-specific versions
        ''' elsewhere.
        ''' </summary>
        <OperationContract()>
        Function GetUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal retOption As Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal additionalId As String, ByVal actionResourceId As String) As WSString

        ''' <summary>
        ''' Has no entity argument, unlike its neighbours, so the entity has to be carried inside
        ''' the UDF XML.
        ''' </summary>
        <OperationContract()>
        Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        <OperationContract()>
        Function DeleteUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal entityId As String, ByVal actionResourceId As String) As WSInt32

        ''' <summary>
        ''' ValidateUDF checks UDF XML for an entity without saving it. SaveUDF instead takes a
        ''' needValidate flag.
        ''' </summary>
        <OperationContract()>
        Function ValidateUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal sxmlUDF As String, ByVal entityId As String, ByVal additionalId As String, ByVal metadataCheck As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        ''' <summary>
        ''' Besides the code name and search string, takes a filter-fields XML string.
        ''' GetUDFFilterFields below returns filter fields for a code name.
        ''' </summary>
        <OperationContract()> _
        Function GetUDFCodeOptions(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal codeName As String, ByVal filterFieldsXML As String, ByVal searchString As String, ByVal entityId As String, ByVal additionalId As String, ByVal actionResourceId As String) As WSString

        <OperationContract()> _
        Function GetUDFFilterFields(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal codeName As String, ByVal additionalId As String, ByVal actionResourceId As String) As WSString

#End Region

#Region "GetIdByUDFText"
        'Added to support getting GUID from UDF field
        <OperationContract()>
        Function GetIdByUDFText(ByVal iEntity As Albezo.CommonServices.Enumerations.CPEntity, ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
#End Region

    End Interface

#Region "Opportunity Expense"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/OppExpense")>
    Public Interface IOppExpense
        'New Api
#Region "Methods"
        ' Public Function Operations
        <OperationContract()>
        Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet

        <OperationContract()>
        Function GetExpenseCategories() As WSDataSet

        ''' <summary>
        ''' Takes a category id, which the caller gets from GetExpenseCategories.
        ''' </summary>
        <OperationContract()>
        Function GetExpenseTypesByCategory(ByVal sCategoryId As String) As WSDataSet

#End Region
    End Interface

#End Region

#Region "Opportunity Fixed Fee"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/OppFixedFee")>
    Public Interface IOppFixedFee
        'New Api
#Region "Methods"
        'Public Function Operations
        <OperationContract()>
        Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet
#End Region
    End Interface

#End Region

#Region "Opportunity Product"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/OppProduct")>
    Public Interface IOppProduct

        'New Api
#Region "Methods"
        ' Public Function Operations
        <OperationContract()>
        Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet

        ''' <summary>
        ''' Searches products by a string only, with no opportunity id.
        ''' </summary>
        <OperationContract()>
        Function GetProducts(ByVal sSearchString As String) As WSDataSet
#End Region
    End Interface

#End Region

#Region "Opportunity Service"

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/OppService")>
    Public Interface IOppService

        ' Public Function Operations
        <OperationContract()>
        Function GetList(ByVal sOpportunityId As String, ByVal iRetRows As Short) As WSDataSet

        <OperationContract()>
        Function GetFixedFeeList(ByVal sOpportunityId As String) As WSDataSet

        ''' <summary>
        ''' Billing offices are searched by sales rep id and a criteria string. GetBillingRoleList
        ''' then takes a billing-office id, and GetCurrencyByBillingRoleList takes a billing-role
        ''' id.
        ''' </summary>
        <OperationContract()>
        Function GetBillingOfficeList(ByVal sSaleRepId As String, ByVal searchCriteria As String) As WSDataSet

        <OperationContract()>
        Function GetResourceList(ByVal searchCriteria As String) As WSDataSet

        <OperationContract()>
        Function GetBillingRoleList(ByVal billingOfficeId As String) As WSDataSet

        ''' <summary>
        ''' effectivedate is a DateTime value type, so a caller must always send a date with this
        ''' lookup.
        ''' </summary>
        <OperationContract()>
        Function GetCurrencyByBillingRoleList(ByVal billingRoleId As String, ByVal effectivedate As DateTime) As WSDataSet
    End Interface

#End Region

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/Opportunity")>
    Public Interface IOpportunity

        ' Public Function Operations
#Region "Opportunity"
        ''' <summary>
        ''' As in Expense, the ByRef id comes first, and the service's value returns to the caller
        ''' in the reply.
        ''' </summary>
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oOpportunity As ApiOpportunity) As WSInt32

        <OperationContract()>
        Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32

        ''' <summary>
        ''' Sales reps are filtered by customer and billing office. GetBillingOffices then takes a
        ''' sales rep id and a currency id.
        ''' </summary>
        <OperationContract()>
        Function GetSalesReps(ByVal sCustomerId As String, ByVal sBillingOfficeId As String, ByVal sSearchString As String) As WSDataSet

        <OperationContract()>
        Function GetRequests(ByVal sSearchString As String) As WSDataSet

        <OperationContract()>
        Function GetOpportunityTypes(ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As WSDataSet

        <OperationContract()>
        Function GetOppPriorities() As WSDataSet

        <OperationContract()>
        Function GetBillingOffices(ByVal sSalesRepId As String, ByVal sCurrencyId As String, ByVal sSearchString As String) As WSDataSet

        <OperationContract()>
        Function GetBillingTypes(ByVal sBillingOfficeId As String) As WSDataSet

        <OperationContract()>
        Function GetFPBillingOffices(ByVal sSearchString As String) As WSDataSet

        <OperationContract()>
        Function GetOpportunityStatus() As WSDataSet

        <OperationContract()>
        Function GetOpportunityCurrencies() As WSDataSet

        <OperationContract()>
        Function GetSources() As WSDataSet

        <OperationContract()>
        Function GetContacts(ByVal sCustomerId As String, ByVal sResourceId As String) As WSDataSet

        <OperationContract()>
        Function GetSalesTeams(ByVal sResourceId As String) As WSDataSet

        <OperationContract()>
        Function GetCompetitors() As WSDataSet
        <OperationContract()>
        Function GetCostCenters(ByVal sSearchString As String) As WSDataSet

        <OperationContract()>
        Function GetOppProducts(ByVal sSearchString As String) As WSDataSet

        <OperationContract()>
        Function GetCustomers(ByVal sSearchString As String) As WSDataSet

        ''' <summary>
        ''' These Save subs have no return value but stay request-reply, because IsOneWay is not
        ''' set. oOpportunity is ByRef, so the opportunity as left by the service comes back in each
        ''' reply.
        ''' </summary>
        <OperationContract()>
        Sub SaveOppFixedFee(ByVal oOppFixedFee As ApiOppFixedFee, ByRef oOpportunity As ApiOpportunity)

        <OperationContract()>
        Sub SaveOppExpense(ByVal oOppExpense As ApiOppExpense, ByRef oOpportunity As ApiOpportunity)

        <OperationContract()>
        Sub SaveOppProduct(ByVal oOppProduct As ApiOppProduct, ByRef oOpportunity As ApiOpportunity)

        <OperationContract()>
        Sub SaveOppService(ByVal oOppService As ApiOppService, ByRef oOpportunity As ApiOpportunity)
#End Region

        ''' <summary>
        ''' Takes no entity argument. Its code-options partner is keyed by opportunity id, code name
        ''' and search string.
        ''' </summary>
        <OperationContract()>
        Function GetUDF(ByVal retOption As Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString

        <OperationContract()>
        Function GetUDFCodeOptions(ByVal sOpportunityId As String, ByVal sCodeName As String, ByVal sSearchString As String) As WSString

        'New Api
#Region "Methods"
        ''' <summary>
        ''' A second Methods region. Regions group source only, so the name repeats without any
        ''' effect on the contract.
        ''' </summary>
        <OperationContract()>
        Function Update(ByVal oOpportunity As ApiOpportunity) As WSInt32

        <OperationContract()>
        Function UpdateByXML(ByVal sXML As String, ByVal sOpportunityId As String) As WSInt32

        <OperationContract()>
        Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        ''' <summary>
        ''' Answers in a WSBoolean, like the Exists operations of Expense and Project.
        ''' </summary>
        <OperationContract()>
        Function Exists(ByVal sOpportunityId As String) As WSBoolean

#End Region

        'New Api
#Region "Properties"
        <OperationContract()>
        Function GetById(ByVal sOpportunityId As String) As BrareLia.Opportunity.WSOpportunity

        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet

        <OperationContract()>
        Function GetXMLStructure() As WSString

        ''' <summary>
        ''' Takes XML and an opportunity id, the same two-string form as the Expense GetByXML.
        ''' </summary>
        <OperationContract()>
        Function GetByXML(ByVal sXML As String, ByVal sOpportunityId As String) As WSString
#End Region

        <OperationContract()>
        Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32
    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/Product")>
    Public Interface IProduct
        'New Api
#Region "Methods"
        ' Public Function Operations
        <OperationContract()>
        Function GetProductIdByName(ByVal sName As String) As WSString

        ''' <summary>
        ''' Product team and price lookups take a product id and a product category id. Price and
        ''' currency lookups also take a language string.
        ''' </summary>
        <OperationContract()>
        Function GetProductTeam(ByVal sProductId As String, ByVal sProdCatId As String) As WSDataSet

        <OperationContract()>
        Function GetProductPrice(ByVal sProductId As String, ByVal sProdCatId As String, ByVal sLang As String) As WSDataSet

        <OperationContract()>
        Function GetPrefRes() As WSDataSet

#End Region

        'New Api
#Region "Properties"
        <OperationContract()>
        Function GetProductByName(ByVal sProductName As String) As BrareLia.Product.WSProduct

        <OperationContract()>
        Function GetProductById(ByVal sProductId As String) As BrareLia.Product.WSProduct

        <OperationContract()>
        Function GetProducts(ByVal sCatId As String, ByVal sStatus As String) As WSDataSet

        <OperationContract()>
        Function GetProductCategories() As WSDataSet

        <OperationContract()>
        Function GetProductStatus() As WSDataSet

        <OperationContract()>
        Function GetProductCurrency(ByVal sLang As String) As WSDataSet

        <OperationContract()>
        Function GetResource() As WSDataSet

        'New Api
#Region "Actions"
        ''' <summary>
        ''' The new product id comes back through ByRef vProductId, which is the last parameter
        ''' here, not the first as in Expense or Project.
        ''' </summary>
        <OperationContract()>
        Function CreateProduct(ByVal oCPProd As ApiProduct, ByRef vProductId As String) As WSInt32

        ''' <summary>
        ''' The product is passed ByRef, so the product as left by the service returns in the reply.
        ''' </summary>
        <OperationContract()>
        Function UpdateProduct(ByRef oCPProd As ApiProduct) As WSInt32

        <OperationContract()>
        Function DeleteProduct(ByVal sProductId As String, ByVal sProdCatId As String) As WSInt32

        ''' <summary>
        ''' AddTeamMember and AddProdPrice take the product ByRef and answer with a WSBoolean.
        ''' DelTeamMember, UpdProdPrice and DelProdPrice take ids only, and prices are Decimal.
        ''' </summary>
        <OperationContract()>
        Function AddTeamMember(ByRef oCPProd As ApiProduct, ByVal sResourceId As String) As WSBoolean

        <OperationContract()>
        Function DelTeamMember(ByVal sProdCatId As String, ByVal sProductId As String, ByVal sResourceId As String) As WSBoolean

        <OperationContract()>
        Function AddProdPrice(ByRef oCPProd As ApiProduct, ByVal sProdCurId As String, ByVal sCurCode As String, ByVal curPrice As Decimal) As WSBoolean

        <OperationContract()>
        Function UpdProdPrice(ByVal sProdCurId As String, ByVal sCurCode As String, ByVal curPrice As Decimal) As WSBoolean

        <OperationContract()>
        Function DelProdPrice(ByVal sProductId As String, ByVal sProdCurId As String) As WSBoolean

        ''' <summary>
        ''' GetProdTeam takes a whole ApiProduct, while GetProductTeam takes a product id and a
        ''' category id.
        ''' </summary>
        <OperationContract()>
        Function GetProdTeam(ByVal oCPProd As ApiProduct) As WSDataSet

        <OperationContract()>
        Function GetProdCur(ByVal sLang As String) As WSDataSet
#End Region
#End Region

        ''' <summary>
        ''' Unlike the Expense, Opportunity and Project versions, this GetUDF also takes a CPEntity.
        ''' </summary>
        <OperationContract()>
        Function GetUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal retOption As Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString

        <OperationContract()>
        Function GetUDFCodeOptions(ByVal sProductId As String, ByVal codeName As String, ByVal searchString As String) As WSString

        <OperationContract()>
        Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        <OperationContract()>
        Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString

    End Interface

    <System.ServiceModel.ServiceContract(Namespace:="http://vendor.example/pm/BrareLia/Project")>
    Public Interface IProject

        'New Api
#Region "Properties"
        <OperationContract()>
        Function GetById(ByVal sId As String) As BrareLia.Project.WSProject

#End Region

        'New Api
#Region "Methods"
        ''' <summary>
        ''' Add returns the new id through the first ByRef parameter. CreateByXML below returns it
        ''' through the last one.
        ''' </summary>
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oProject As ApiProject) As WSInt32

        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean

        <OperationContract()>
        Function Update(ByVal oProject As ApiProject) As WSInt32

        <OperationContract()>
        Function GetList(ByVal sCustomerId As String, ByVal sEngagementId As String, ByVal iRetRows As Short) As WSDataSet

        <OperationContract()>
        Function GetManager(ByVal sProjectId As String) As WSDataSet

        ''' <summary>
        ''' Takes a manager id and a required bIgnoreWarning flag in addition to the XML.
        ''' </summary>
        <OperationContract()>
        Function CreateByXML(ByVal sManagerId As String, ByVal sXML As String, ByVal bIgnoreWarning As Boolean, ByRef sId As String) As WSInt32

        ''' <summary>
        ''' CreateByXMLTemplate takes no input and returns a WSString.
        ''' </summary>
        <OperationContract()>
        Function CreateByXMLTemplate() As WSString

        <OperationContract()>
        Function GetUDF(ByVal retOption As Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString

        <OperationContract()>
        Function GetUDFCodeOptions(ByVal sProjectId As String, ByVal codeName As String, ByVal searchString As String) As WSString

        <OperationContract()>
        Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        ''' <summary>
        ''' GetBaselineHistory and SaveBaseline both take only a project id.
        ''' </summary>
        <OperationContract()>
        Function GetBaselineHistory(ByVal sProjectId As String) As WSDataSet

        <OperationContract()>
        Function SaveBaseline(ByVal sProjectId As String) As WSInt32

        <OperationContract()>
        Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString

        ''' <summary>
        ''' Its parameters are named xml and projectId, unlike the s-prefixed names elsewhere. Those
        ''' names are part of the request message, so renaming them breaks callers.
        ''' </summary>
        <OperationContract()>
        Function UpdateByXML(ByVal xml As String, ByVal projectId As String) As WSInt32
#End Region
    End Interface

End Namespace

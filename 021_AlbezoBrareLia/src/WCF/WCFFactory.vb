Imports Microsoft.VisualBasic
Imports System
Imports System.ServiceModel
Imports System.ServiceModel.Description
Namespace WCF
    ''' <summary>
    ''' An unset field of this enum holds 0, which is AppAuth, not UnKnown. Assign UnKnown
    ''' explicitly while the type is not yet known. Renumbering changes what any stored or cast
    ''' integer means.
    ''' </summary>
    Public Enum AuthorizationTypeEnum
        ''' <summary>
        ''' UnKnown sits below zero, apart from the named types at 0 to 2. Visual Basic lets any
        ''' Integer be cast to this enum without error, so a stored value such as 5 becomes an
        ''' unnamed member instead of failing. Enum.IsDefined tells such values apart from the four
        ''' named ones.
        ''' </summary>
        UnKnown = -1
        AppAuth = 0
        ''' <summary>
        ''' The members run -1, 0, 1, 2 with no gaps. A new member added after SSO_ADFS without an
        ''' explicit value takes 3, because Visual Basic numbers it one above the previous member.
        ''' </summary>
        SSO_ISAPI = 1
        SSO_ADFS = 2

    End Enum 'AuthorizationTypeEnum

    ''' <summary>
    ''' Each interface below is a WCF service contract. Its Namespace string is part of the wire
    ''' contract, so clients built against it stop matching if it changes. Results come back in WS
    ''' wrapper types that carry a WSException next to the value, so callers must check that as well
    ''' as the value.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/Contact")>
    Public Interface IContact
        ''' <summary>
        ''' WCF rejects two operations with the same name in one contract unless OperationContract
        ''' gives them distinct Names. Names therefore stay unique within each interface, even where
        ''' they repeat across interfaces.
        ''' </summary>
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        ''' <summary>
        ''' Exists takes a bare sId, while CheckCustomerReference takes a customer id. Both keys are
        ''' plain strings, so passing one kind of id to the other operation still compiles and is
        ''' caught, if at all, only by the service.
        ''' </summary>
        <OperationContract()>
        Function CheckCustomerReference(ByVal sCustomerId As String) As WSBoolean
        ''' <summary>
        ''' GetContacts returns rows as a DataSet keyed by a customer id. GetContact returns one
        ''' typed WSContact keyed by a contact id. Mixing up the two string keys is not caught at
        ''' compile time.
        ''' </summary>
        <OperationContract()>
        Function GetContacts(ByVal sCustomerId As String) As WSDataSet
        <OperationContract()>
        Function GetContact(ByVal sContactId As String) As Albezo.BrareLia.Contact.WSContact
        ''' <summary>
        ''' WCF carries a ByRef parameter in both the request and the reply, so the client's sId
        ''' variable is overwritten with whatever the service sets. The WSInt32 return travels
        ''' separately. oContact is the CysaLia API type, not the WSContact that GetContact returns,
        ''' so reads and writes use different shapes.
        ''' </summary>
        <OperationContract()>
        Function AddContact(ByVal oContact As Albezo.CysaLia.ApiContact, ByRef sId As String) As WSInt32
        ''' <summary>
        ''' UpdateContact takes no separate id, so whatever key identifies the contact must travel
        ''' inside oContact.
        ''' </summary>
        <OperationContract()>
        Function UpdateContact(ByVal oContact As Albezo.CysaLia.ApiContact) As WSInt32
        ''' <summary>
        ''' DeleteContact is keyed by the contact id alone and answers with a WSInt32, like the
        ''' other writes in this contract.
        ''' </summary>
        <OperationContract()>
        Function DeleteContact(ByVal sContactId As String) As WSInt32
        ''' <summary>
        ''' Same ByRef round trip for sId as in AddContact.
        ''' </summary>
        <OperationContract()>
        Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        ''' <summary>
        ''' UpdateByXML names its target in sContactId, apart from the XML. UpdateContact, by
        ''' contrast, carries everything in one object.
        ''' </summary>
        <OperationContract()>
        Function UpdateByXML(ByVal sXML As String, ByVal sContactId As String) As WSInt32
        ''' <summary>
        ''' GetIdByUDFText finds an id from a field name and a text value, both strings. The answer
        ''' is a single WSString, not a row set.
        ''' </summary>
        <OperationContract()>
        Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        ''' <summary>
        ''' GetXMLStructure takes no input, so its result cannot vary by contact. It is the only XML
        ''' operation in this contract that needs no id.
        ''' </summary>
        <OperationContract()>
        Function GetXMLStructure() As WSString
        ''' <summary>
        ''' GetByXML needs both the XML and a contact id, and it answers with a string rather than a
        ''' typed WSContact.
        ''' </summary>
        <OperationContract()>
        Function GetByXML(ByVal sXML As String, ByVal sContactId As String) As WSString
        ''' <summary>
        ''' SetPropertiesByXml takes XML only, with no id. It returns a typed WSContact instead of
        ''' the WSInt32 that the other XML writes return.
        ''' </summary>
        <OperationContract()>
        Function SetPropertiesByXml(ByVal sXML As String) As Albezo.BrareLia.Contact.WSContact

    End Interface 'IContact

    ''' <summary>
    ''' ICustomer.Add puts sId first, the reverse of AddContact's (oContact, sId) order. Positional
    ''' callers working across the two contracts must follow each order separately.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/Customer")>
    Public Interface ICustomer
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oCustomer As Albezo.CysaLia.ApiCustomer) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        ''' <summary>
        ''' Exists, GetById and Delete share the same string sId key. GetByUserDefinedId and
        ''' GetResourcesByUserDefinedId take a different, user-defined id instead.
        ''' </summary>
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        ''' <summary>
        ''' GetCampaigns takes no argument and has no row limit, while GetList is capped by
        ''' iRetRows.
        ''' </summary>
        <OperationContract()>
        Function GetCampaigns() As WSDataSet
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.Customer.WSCustomer
        ''' <summary>
        ''' iRetRows is a Short, so one call can ask for at most 32767 rows.
        ''' </summary>
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        ''' <summary>
        ''' GetResourcesByUserDefinedId returns only a DataSet. GetByUserDefinedId returns a
        ''' WSCustomer and also a DataSet through its ByRef argument.
        ''' </summary>
        <OperationContract()>
        Function GetResourcesByUserDefinedId(ByVal sUserDefinedId As String) As WSDataSet
        ''' <summary>
        ''' retDataSet is ByRef, so a DataSet travels back in the reply beside the WSCustomer.
        ''' </summary>
        <OperationContract()>
        Function GetByUserDefinedId(ByVal userDefinedCusomertId As String, ByRef retDataSet As DataSet) As Albezo.BrareLia.Customer.WSCustomer
        ''' <summary>
        ''' Like UpdateContact, Update carries its key inside the API object rather than as a
        ''' separate argument.
        ''' </summary>
        <OperationContract()>
        Function Update(ByVal oCustomer As Albezo.CysaLia.ApiCustomer) As WSInt32
        ''' <summary>
        ''' retOption comes first here, but IEngagement.GetUDF takes it last. Positional callers
        ''' must not assume one order for both.
        ''' </summary>
        <OperationContract()>
        Function GetUDF(ByVal retOption As Albezo.Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString
        ''' <summary>
        ''' GetUDFCodeOptions takes three strings here: customer id, code name and search text. The
        ''' IEngagement version needs a billing office id as well.
        ''' </summary>
        <OperationContract()>
        Function GetUDFCodeOptions(ByVal sCustomerId As String, ByVal codeName As String, ByVal searchString As String) As WSString
        ''' <summary>
        ''' Unlike IEngagement.SaveUDF, this takes needValidate before bypassMetadata.
        ''' </summary>
        <OperationContract()>
        Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32
        <OperationContract()>
        Function SetPropertiesByXml(ByVal sXML As String) As Albezo.BrareLia.Customer.WSCustomer
        <OperationContract()>
        Function GetXMLStructure() As WSString
        ''' <summary>
        ''' GetContactsByCustomerId and GetContactsbyCustomerName, the second with a lowercase b,
        ''' are distinct operation names. WCF matches operation names exactly, so clients depend on
        ''' the spelling as written.
        ''' </summary>
        <OperationContract()>
        Function GetContactsByCustomerId(ByVal sId As String) As WSDataSet
        <OperationContract()>
        Function GetContactsbyCustomerName(ByVal customerName As String, ByVal contactFirstName As String, ByVal contactLastName As String) As WSDataSet
        ''' <summary>
        ''' CreateByXML has the XML first and sId second, whereas Add in this same contract puts sId
        ''' first.
        ''' </summary>
        <OperationContract()>
        Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        <OperationContract()>
        Function UpdateByXML(ByVal sXML As String, ByVal sCustomerId As String) As WSInt32
        <OperationContract()>
        Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        <OperationContract()>
        Function GetByXML(ByVal sXML As String, ByVal sCustomerId As String) As WSString

    End Interface 'ICustomer

    ''' <summary>
    ''' Most reads in IEngagement are keyed by an engagement id. GetBillingOffice, GetBillingOffices
    ''' and GetStatusByBillingOfficeId take a billing office id instead, and GetByCustomerId and
    ''' GetByCustomerName take a customer key.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/Engagement")>
    Public Interface IEngagement
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngagement As Albezo.CysaLia.ApiEngagement) As WSInt32
        <OperationContract()>
        Function Update(ByVal oEngagement As Albezo.CysaLia.ApiEngagement) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        ''' <summary>
        ''' GetById and GetByUserDefinedId both return a typed WSEngagement, each from a different
        ''' key. GetByName and GetByCustomerName return DataSets instead.
        ''' </summary>
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.Engagement.WSEngagement
        ''' <summary>
        ''' Same Short row limit as ICustomer.GetList: at most 32767 rows.
        ''' </summary>
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        ''' <summary>
        ''' GetBillingOffice and GetBillingOffices, further down, both take sBillingOfficeId and
        ''' return a WSDataSet. Only the operation name tells them apart, so callers must choose by
        ''' name.
        ''' </summary>
        <OperationContract()>
        Function GetBillingOffice(ByVal sBillingOfficeId As String) As WSDataSet
        <OperationContract()>
        Function GetByCustomerId(ByVal sCustomerId As String) As WSDataSet
        <OperationContract()>
        Function GetByCustomerName(ByVal sCustomerName As String) As WSDataSet
        <OperationContract()>
        Function GetByName(ByVal sName As String) As WSDataSet
        <OperationContract()>
        Function GetByUserDefinedId(ByVal sUserDefinedEngagementId As String) As Albezo.BrareLia.Engagement.WSEngagement
        ''' <summary>
        ''' GetCustomerById and GetCustomers sit on this engagement contract even though ICustomer
        ''' has its own reads. Here they return DataSets, not a WSCustomer.
        ''' </summary>
        <OperationContract()>
        Function GetCustomerById(ByVal sId As String) As WSDataSet
        <OperationContract()>
        Function GetCustomers() As WSDataSet
        ''' <summary>
        ''' GetPreferredResources needs both an engagement id and a resource id, in that order, and
        ''' both are strings.
        ''' </summary>
        <OperationContract()>
        Function GetPreferredResources(ByVal sEngagementId As String, ByVal sResourceId As String) As WSDataSet
        <OperationContract()>
        Function GetResourcesWithEngAccess() As WSDataSet
        <OperationContract()>
        Function GetStatusByBillingOfficeId(ByVal sBillingOfficeId As String) As WSDataSet
        ''' <summary>
        ''' retOption is the last argument here, the reverse of ICustomer.GetUDF.
        ''' </summary>
        <OperationContract()>
        Function GetUDF(ByVal sEngagementId As String, ByVal sBillingOfficeId As String, ByVal retOption As Albezo.Base.UIBase.CPUDFReturnType) As WSString
        ''' <summary>
        ''' GetUDFCodeOptions takes four strings here, adding sBillingOfficeId beside the engagement
        ''' id, against three in ICustomer's version.
        ''' </summary>
        <OperationContract()>
        Function GetUDFCodeOptions(ByVal sEngagementId As String, ByVal sBillingOfficeId As String, ByVal codeName As String, ByVal searchString As String) As WSString
        <OperationContract()>
        Function GetWorkDefaults(ByVal sId As String) As WSDataSet
        ''' <summary>
        ''' HasP2AInvoice answers with a WSBoolean for one id. As with Exists, a False value is only
        ''' meaningful once the WSException beside it has been checked.
        ''' </summary>
        <OperationContract()>
        Function HasP2AInvoice(ByVal sId As String) As WSBoolean
        ''' <summary>
        ''' LockEngagement uses one operation for both values of bLock. It reports back as a
        ''' WSString, not the WSInt32 that the other writes here return.
        ''' </summary>
        <OperationContract()>
        Function LockEngagement(ByVal sEngagementId As String, ByVal bLock As Boolean) As WSString
        ''' <summary>
        ''' PrintBillingAddress takes a customer id, a contact id and an Integer, and returns its
        ''' result as a WSString.
        ''' </summary>
        <OperationContract()>
        Function PrintBillingAddress(ByVal sCustomerId As String, ByVal sContactID As String, ByVal iAddress As Integer) As WSString
        ''' <summary>
        ''' SaveUDF here has no needValidate argument at all, so bypassMetadata is the only option a
        ''' caller can pass.
        ''' </summary>
        <OperationContract()>
        Function SaveUDF(ByVal sxmlUDF As String, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32
        <OperationContract()>
        Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString
        ''' <summary>
        ''' sId is ByRef and comes back in the reply, as in the other CreateByXML operations.
        ''' </summary>
        <OperationContract()>
        Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32
        ''' <summary>
        ''' UpdateByXML and GetByXML take the engagement id apart from the XML, following the same
        ''' pattern as IContact.
        ''' </summary>
        <OperationContract()>
        Function UpdateByXML(ByVal sXML As String, ByVal sEngagementId As String) As WSInt32
        <OperationContract()>
        Function GetByXML(ByVal sXML As String, ByVal sEngagementId As String) As WSString
        <OperationContract()>
        Function GetXMLStructure() As WSString
        <OperationContract()>
        Function GetBillingOffices(ByVal sBillingOfficeId As String) As WSDataSet

    End Interface 'IEngagement

    ''' <summary>
    ''' Credit notes can be fetched by id or by number. The two operations take different keys and
    ''' must not be swapped.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/CreditNote")>
    Public Interface ICreditNote
        ''' <summary>
        ''' ICreditNote has no operation that adds, updates or deletes. GetCreditNotes filters by an
        ''' enum declared on the invoice API type, so credit notes and invoices share that status
        ''' type.
        ''' </summary>
        <OperationContract()>
        Function GetCreditNotes(ByVal status As Albezo.CysaLia.ApiInvoice.ObraVanStatus) As WSDataSet
        <OperationContract()>
        Function GetCreditNoteById(ByVal sCreditNoteId As String) As WSCreditNote
        <OperationContract()>
        Function GetCreditNote(ByVal sCreditNoteNumber As String) As WSCreditNote

    End Interface 'ICreditNote

    ''' <summary>
    ''' This contract's namespace follows a different path from the rest. Clients bind to it as
    ''' written.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/CPDiscovery/Discovery")>
    Public Interface IDiscovery
        ''' <summary>
        ''' IDiscovery has one operation with no arguments. Its reply is DiscoveryInfo itself, not a
        ''' WS-prefixed wrapper like the other contracts return.
        ''' </summary>
        <OperationContract()>
        Function GetInfo() As DiscoveryInfo

    End Interface 'IDiscovery

    ''' <summary>
    ''' IEngBillingRate has no plain Update and no GetList. Besides Add and Delete, its only write
    ''' is UpdateEngagementInfo, which pairs with GetEngagementInfo.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngBillingRate")>
    Public Interface IEngBillingRate
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngBillingRate As Albezo.CysaLia.ApiEngBillingRate) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngBillingRate.WSEngBillingRate
        <OperationContract()>
        Function GetBillingRoles(ByVal sBillingOfficeId As String) As WSDataSet
        ''' <summary>
        ''' GetByEngagementId returns the rates for an engagement as a DataSet, whereas GetById
        ''' returns one typed WSEngBillingRate.
        ''' </summary>
        <OperationContract()>
        Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        <OperationContract()>
        Function GetEngagementInfo(ByVal sEngagementId As String) As WSDataSet
        <OperationContract()>
        Function UpdateEngagementInfo(ByVal oEngBillingRate As Albezo.CysaLia.ApiEngBillingRate) As WSInt32

    End Interface 'IEngBillingRate

    ''' <summary>
    ''' This contract offers no Delete. Through it, history entries can only be added, read and
    ''' updated.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngBillingRateHistory")>
    Public Interface IEngBillingRateHistory
        ''' <summary>
        ''' GetByBillingRateId keys history rows by a billing rate id. Add hands the new history id
        ''' back through ByRef sId, as in the other Add operations.
        ''' </summary>
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngBillingRateHistory As Albezo.CysaLia.ApiEngBillingRateHistory) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngBillingRateHistory.WSEngBillingRateHistory
        <OperationContract()>
        Function GetByBillingRateId(ByVal sBillingRateId As String) As WSDataSet
        <OperationContract()>
        Function Update(ByVal oEngBillingRateHistory As Albezo.CysaLia.ApiEngBillingRateHistory) As WSInt32

    End Interface 'IEngBillingRateHistory

    ''' <summary>
    ''' IEngFixedFee offers Add, Update, Delete, Exists, GetById, GetList and a read by engagement
    ''' id.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngFixedFee")>
    Public Interface IEngFixedFee
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngFixedFee As Albezo.CysaLia.ApiEngFixedFee) As WSInt32
        <OperationContract()>
        Function Update(ByVal oEngFixedFee As Albezo.CysaLia.ApiEngFixedFee) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngFixedFee.WSEngFixedFee
        ''' <summary>
        ''' Because iRetRows is a Short, GetList here has the same 32767-row ceiling as the other
        ''' GetList operations.
        ''' </summary>
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        <OperationContract()>
        Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet

    End Interface 'IEngFixedFee

    ''' <summary>
    ''' Items are saved as one XML batch through Save. GetByParentFixedFeeId returns them as a
    ''' string rather than a DataSet.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngFixedFeeItem")>
    Public Interface IEngFixedFeeItem
        ''' <summary>
        ''' IEngFixedFeeItem has no Add, Update, Delete or Exists, so Save is its only write path.
        ''' </summary>
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngFixedFeeItem.WSEngFixedFeeItem
        <OperationContract()>
        Function GetByParentFixedFeeId(ByVal sFixedFeeId As String) As WSString
        <OperationContract()>
        Function GetXMLStructure() As WSString
        ''' <summary>
        ''' Save receives all the items in one string, so a single WSInt32 reply covers the whole
        ''' batch.
        ''' </summary>
        <OperationContract()>
        Function Save(ByVal sXmlFixedFeeItems As String) As WSInt32

    End Interface 'IEngFixedFeeItem

    ''' <summary>
    ''' IEngProduct mixes reads with no engagement key, GetProducts and GetProductPrice, with reads
    ''' keyed by engagement, GetProjects and GetByEngagementId.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngProduct")>
    Public Interface IEngProduct
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngProduct As Albezo.CysaLia.ApiEngProduct) As WSInt32
        <OperationContract()>
        Function Update(ByVal oEngProduct As Albezo.CysaLia.ApiEngProduct) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngProduct.WSEngProduct
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        <OperationContract()>
        Function GetProducts() As WSDataSet
        ''' <summary>
        ''' GetProductPrice takes the currency as a free string, so the contract itself does not
        ''' restrict which values can be sent.
        ''' </summary>
        <OperationContract()>
        Function GetProductPrice(ByVal sProductId As String, ByVal sCurrency As String) As WSDataSet
        <OperationContract()>
        Function GetProjects(ByVal sEngagementId As String) As WSDataSet
        <OperationContract()>
        Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet

    End Interface 'IEngProduct

    ''' <summary>
    ''' IEngProjectedResource offers Add, Delete, Exists, GetById, GetList and Update, plus a read
    ''' by engagement id.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngProjectedResource")>
    Public Interface IEngProjectedResource
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngProjectedResource As Albezo.CysaLia.ApiEngProjectedResource) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngProjectedResource.WSEngProjectedResource
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        <OperationContract()>
        Function Update(ByVal oEngProjectedResource As Albezo.CysaLia.ApiEngProjectedResource) As WSInt32

    End Interface 'IEngProjectedResource

    ''' <summary>
    ''' SaveByXml takes the engagement id separately from the rules XML. GetXmlByEngagementId
    ''' returns the rules as a string.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngRequestProcessingRule")>
    Public Interface IEngRequestProcessingRule
        ''' <summary>
        ''' Rules can be written one object at a time through Add and Update, or many at once as XML
        ''' through SaveByXml.
        ''' </summary>
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngRPRule As Albezo.CysaLia.ApiEngRequestProcessingRule) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngRequestProcessingRule.WSEngRequestProcessingRule
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        <OperationContract()>
        Function Update(ByVal oEngRPRule As Albezo.CysaLia.ApiEngRequestProcessingRule) As WSInt32
        <OperationContract()>
        Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        ''' <summary>
        ''' GetRequestTypes is keyed by a request type code, not by an engagement id or a rule id.
        ''' </summary>
        <OperationContract()>
        Function GetRequestTypes(ByVal sRequestTypeCode As String) As WSDataSet
        <OperationContract()>
        Function GetXmlByEngagementId(ByVal sEngagementId As String) As WSString
        <OperationContract()>
        Function GetXMLStructure() As WSString
        <OperationContract()>
        Function SaveByXml(ByVal sEngagementId As String, ByVal sXmlRPRules As String) As WSInt32

    End Interface 'IEngRequestProcessingRule

    ''' <summary>
    ''' IEngRequestSLA.GetProducts shares its name with IEngProduct.GetProducts, but it is a
    ''' separate operation under its own namespace, and a call to one never reaches the other.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngRequestSLA")>
    Public Interface IEngRequestSLA
        <OperationContract()>
        Function Add(ByRef sId As String, ByVal oEngRequestSLA As Albezo.CysaLia.ApiEngRequestSLA) As WSInt32
        <OperationContract()>
        Function Delete(ByVal sId As String) As WSInt32
        <OperationContract()>
        Function Exists(ByVal sId As String) As WSBoolean
        <OperationContract()>
        Function GetByEngagementId(ByVal sEngagementId As String) As WSDataSet
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngRequestSLA.WSEngRequestSLA
        <OperationContract()>
        Function GetList(ByVal iRetRows As Short) As WSDataSet
        <OperationContract()>
        Function GetProducts() As WSDataSet
        <OperationContract()>
        Function Update(ByVal oEngRequestSLA As Albezo.CysaLia.ApiEngRequestSLA) As WSInt32

    End Interface 'IEngRequestSLA

    ''' <summary>
    ''' Only read and update are exposed here, with no Add or Delete. GetDeliverableAmount returns a
    ''' WSDecimal.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngRevRec")>
    Public Interface IEngRevRec
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngRevRec.WSEngRevRec
        ''' <summary>
        ''' GetDeliverableAmount is the only operation in these contracts that returns a WSDecimal,
        ''' a base-10 type that does not suffer binary floating-point rounding.
        ''' </summary>
        <OperationContract()>
        Function GetDeliverableAmount(ByVal sEngagementId As String) As WSDecimal
        <OperationContract()>
        Function Update(ByVal oEngRevRec As Albezo.CysaLia.ApiEngRevRec) As WSInt32

    End Interface 'IEngRevRec

    ''' <summary>
    ''' Save takes the main engagement id apart from the rules XML.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngSplitBillingRule")>
    Public Interface IEngSplitBillingRule
        ''' <summary>
        ''' GetByMainEngagementId returns a WSString rather than a DataSet, and it is keyed by the
        ''' main engagement id that Save also takes.
        ''' </summary>
        <OperationContract()>
        Function GetById(ByVal sId As String) As Albezo.BrareLia.EngSplitBillingRule.WSEngSplitBillingRule
        <OperationContract()>
        Function GetByMainEngagementId(ByVal sEngagementId As String) As WSString
        <OperationContract()>
        Function GetXMLStructure() As WSString
        <OperationContract()>
        Function Save(ByVal sMainEngagementId As String, ByVal sXmlEngSplitBillingRules As String) As WSInt32
        ''' <summary>
        ''' GetSplitEngagementId needs both an engagement id and a customer id, and it answers with
        ''' a single string.
        ''' </summary>
        <OperationContract()>
        Function GetSplitEngagementId(ByVal sEngagementId As String, ByVal sCustomerId As String) As WSString

    End Interface 'IEngSplitBillingRule

    ''' <summary>
    ''' Work codes and work locations each have their own get, structure and save operations, with
    ''' separate API types.
    ''' </summary>
    <ServiceContract(Namespace:="http://albezo.com/albezo/BrareLia/EngWorkCodeLocation")>
    Public Interface IEngWorkCodeLocation
        ''' <summary>
        ''' Work codes and work locations are fetched by engagement id but saved through API
        ''' objects, not XML, even though each has an XmlStructure operation.
        ''' </summary>
        <OperationContract()>
        Function GetWorkCode(ByVal sEngagementId As String) As Albezo.BrareLia.EngWorkCodeLocation.WSEngWorkCode
        <OperationContract()>
        Function GetWorkCodeXmlStructure() As WSString
        <OperationContract()>
        Function SaveWorkCode(ByVal oApiEngWorkCode As Albezo.CysaLia.ApiEngWorkCode) As WSInt32
        <OperationContract()>
        Function GetWorkLocation(ByVal sEngagementId As String) As Albezo.BrareLia.EngWorkCodeLocation.WSEngWorkLocation
        <OperationContract()>
        Function GetWorkLocationXmlStructure() As WSString
        <OperationContract()>
        Function SaveWorkLocation(ByVal oApiEngWorkLocation As Albezo.CysaLia.ApiEngWorkLocation) As WSInt32

    End Interface 'IEngWorkCodeLocation

End Namespace

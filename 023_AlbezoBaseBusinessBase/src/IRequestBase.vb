Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports System.ComponentModel
Imports Albezo.Licensing.UsageTracking

''' <summary>
''' Implementers get IBusinessPropertyBase's members on top of these. Unlike IExpenseBase, this
''' contract does not inherit IBusinessUDF, even though it declares sxmlUDF.
''' </summary>
Public Interface IRequestBase
    Inherits IBusinessPropertyBase

    Property RequestId() As String
    Property RequestNumber() As String
    Property Initiator() As Identity
    Property Customer() As Identity
    Property Engagement() As Identity
    Property Project() As Identity
    Property RequestType() As Identity
    Property Product() As Identity
    ''' <summary>
    ''' Quantity is Nullable, so Nothing is distinct from 0.
    ''' </summary>
    Property Quantity() As System.Nullable(Of Integer)
    Property Priority() As Identity
    Property ParentRequest() As Identity
    Property Category() As Identity
    Property SubCategory() As Identity
    Property Status() As String
    Property HelpDesk() As Identity
    Property Assignment() As Identity
    ''' <summary>
    ''' DateRequired is a plain Date rather than a Nullable, so unlike Quantity it cannot hold
    ''' Nothing to mean that no value was given.
    ''' </summary>
    Property DateRequired() As Date
    Property Suspend() As Boolean
    Property Description() As String
    Property Details() As String
    Property Cause() As String
    Property Solution() As String
    Property History() As String
    Property CreatedTimeZone() As String
    Property Responsible() As Identity
    Property ReferenceNumber() As String
    ''' <summary>
    ''' EstimatedHours and the three cost members are Double, so sums can pick up binary rounding:
    ''' 0.1 + 0.2 gives 0.30000000000000004.
    ''' </summary>
    Property EstimatedHours() As Double
    Property ServicesCost() As Double
    Property ExpenseCost() As Double
    Property ProductCost() As Double
    Property ByPassWorkflow() As Boolean

    Property HistoryUpdate() As String
    Property PublicComment() As Boolean

    Property ResourceOrQueue() As Boolean
    Property sxmlUDF() As String
    ''' <summary>
    ''' Demand rows have their own contract, IRequestDemandBase; this member is only a String.
    ''' </summary>
    Property RequestDemand() As String

    ''' <summary>
    ''' Delete, Exists and GetById each take sId ByVal and optional, unlike the ByRef sId of
    ''' CreateByXML on the expense contract, so none of them can hand an id back to the caller.
    ''' </summary>
    Function Delete(Optional ByVal sId As String = "") As Integer
    Function Exists(Optional ByVal sId As String = "") As Boolean
    Function GetById(Optional ByVal sId As String = "") As Integer
    ''' <summary>
    ''' Both parameters are optional, and the XML comes back as a String, so callers must parse the
    ''' result themselves.
    ''' </summary>
    Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sRequestId As String = "") As String
    ''' <summary>
    ''' iRetRows is an Int16, so the largest count a caller can pass is 32767. The default of -1 is
    ''' not a valid row count.
    ''' </summary>
    Function GetList(Optional ByVal iRetRows As Int16 = -1) As DataSet
    Function GetXMLStructure() As String
    ''' <summary>
    ''' Update takes no arguments, so whatever it writes must come from the instance's own state,
    ''' set through the properties beforehand.
    ''' </summary>
    Function Update() As Integer

End Interface

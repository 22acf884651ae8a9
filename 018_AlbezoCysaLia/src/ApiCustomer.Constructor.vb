' Builds ApiCustomer objects and repairs them after deserialization. The parameterless constructor
' hands all setup to initial. Serializers that bypass constructors still raise OnDeserialized,
' which replaces any Nothing left in the three business addresses, the billing-office list and the
' listed string properties. Those members become empty objects or String.Empty.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Csla
Imports Albezo.BusinessServices
Imports System.Text

Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements ICustomerBase



  Private _CustomerXMLTemplate As New StringBuilder



    Public Sub New()
        Call Me.initial()
    End Sub



    ''' <summary>
    ''' Runs after the serializer has filled the object. Each member that came back Nothing gets an
    ''' empty address, an empty list or String.Empty, so callers can read it without null checks.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)

        If Me._BusinessAddress1 Is Nothing Then Me._BusinessAddress1 = New ApiCustomerAddress()
        If Me._BusinessAddress2 Is Nothing Then Me._BusinessAddress2 = New ApiCustomerAddress()
        If Me._BusinessAddress3 Is Nothing Then Me._BusinessAddress3 = New ApiCustomerAddress()

        If Me._BillingOffices Is Nothing Then Me._BillingOffices = New List(Of Identity)

        ' Strings are reset through their properties rather than their backing fields, so whatever
        ' those setters do also runs here.
        If Me.AlternateName Is Nothing Then Me.AlternateName = String.Empty
        If Me.CustomerId Is Nothing Then Me.CustomerId = String.Empty
        If Me.CustomerServicePhone Is Nothing Then Me.CustomerServicePhone = String.Empty
        If Me.Description Is Nothing Then Me.Description = String.Empty
        If Me.ExecutiveOfficePhone Is Nothing Then Me.ExecutiveOfficePhone = String.Empty
        If Me.FaxPhone Is Nothing Then Me.FaxPhone = String.Empty
        If Me.History Is Nothing Then Me.History = String.Empty
        If Me.HistoryUpdates Is Nothing Then Me.HistoryUpdates = String.Empty
        If Me.HRPhone Is Nothing Then Me.HRPhone = String.Empty
        If Me.MainPhone Is Nothing Then Me.MainPhone = String.Empty
        If Me.MarketingPhone Is Nothing Then Me.MarketingPhone = String.Empty
        If Me.Name Is Nothing Then Me.Name = String.Empty
        If Me.OtherPhone Is Nothing Then Me.OtherPhone = String.Empty
        If Me.SalesPhone Is Nothing Then Me.SalesPhone = String.Empty
        If Me.SecurityPhone Is Nothing Then Me.SecurityPhone = String.Empty
        If Me.sxmlUDF Is Nothing Then Me.sxmlUDF = String.Empty
        If Me.TaxExemptId Is Nothing Then Me.TaxExemptId = String.Empty
        If Me.TechnicalSupportPhone Is Nothing Then Me.TechnicalSupportPhone = String.Empty
        If Me.TollfreePhone Is Nothing Then Me.TollfreePhone = String.Empty
        If Me.UserDefinedCustomerId Is Nothing Then Me.UserDefinedCustomerId = String.Empty
        If Me.VATRegNumber Is Nothing Then Me.VATRegNumber = String.Empty
        If Me.WebSite Is Nothing Then Me.WebSite = String.Empty

    End Sub

End Class

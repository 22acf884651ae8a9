' Declares a resource's contact details on top of IAddressBase: location, phone numbers, fax,
' email, and Boolean flags for showing cell, home and pager numbers.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Base.Business.Proxy
Imports Albezo.Licensing.UsageTracking

Public Interface IResourceAddressBase
    Inherits IAddressBase

    Property ResourceId() As String
    Property Location() As Identity
    Property OfficePhone() As String
    Property OfficePhoneExt() As String
    Property HomePhone() As String
    Property CellPhone() As String
    Property Pager() As String
    Property Fax() As String
    Property Email() As String
    Property ShowCell() As Boolean
    Property ShowHome() As Boolean
    Property ShowPager() As Boolean

End Interface

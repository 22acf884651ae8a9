' Declares who acted and when, as an Identity and a Date; the Guid attribute fixes its COM
' identifier.
Imports System
Imports System.EnterpriseServices
Imports Albezo.Licensing.UsageTracking
Imports System.Runtime.InteropServices

<Guid("AE099048-5ACE-4e29-AE20-4273A3B62B1E")>
Public Interface ISignature
    Property ActionPerson As Identity
    Property ActionDate As Date
End Interface

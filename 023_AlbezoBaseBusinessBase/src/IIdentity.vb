' Declares the id, name and alternate-name triple; the Guid attribute fixes the interface
' identifier that COM clients bind to.
Imports System
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

<Guid("F686D652-E866-4956-A07A-1E67D6C09A58")>
Public Interface IIdentity
    Property Id() As String
    Property Name() As String
    Property AlternateName() As String

End Interface

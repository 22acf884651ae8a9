' Publishes CPDecimal_Base to COM under the ObraVan.CPDecimal ProgId and a fixed GUID, adding no
' members.
Imports System.Runtime.InteropServices

Namespace Invoice
    <ProgId("ObraVan.CPDecimal")> _
    <Guid("f9740654-02b3-490a-9d55-7d2a78f8a30c")> _
    <ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)> _
    Public Class CPDecimal
        Inherits Albezo.LegacyInterface.CPDecimal_Base
    End Class
End Namespace

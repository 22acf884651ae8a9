' Exposes CPDecimal_Base to COM clients under a fixed GUID and ProgId, adding no members.
Imports System.Runtime.InteropServices

Namespace Contractor
<ClassInterface(ClassInterfaceType.AutoDual)>
<ComVisible(True)>
<Guid("f9e9bf86-5f27-4ae8-97c5-425074dd78ae")>
<ProgId("CPContractor.CPDecimal")>
Public Class CPDecimal
    Inherits CPDecimal_Base

End Class
End Namespace

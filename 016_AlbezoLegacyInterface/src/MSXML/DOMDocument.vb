' Stand-in for the COM class MSXML.DOMDocument, which has no COM registration here:
' CreateObject("MSXML.DOMDOCUMENT") (buildtree.LoadTreeViewByTypes) finds this class by its ProgId.
' It is System.Xml's DOM with MSXML's async property; LoadXML is XmlDocument.LoadXml.
Imports System.Runtime.InteropServices

Namespace MSXML

    <ComVisible(True), ProgId("MSXML.DOMDOCUMENT"), ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class DOMDocument
        Inherits System.Xml.XmlDocument

        ''' <summary>
        ''' MSXML loads asynchronously when this is True; loading here always completes in the call.
        ''' </summary>
        Public Property async As Boolean = True

    End Class

End Namespace

' Exposes one COM-callable knowledge search that packs its arguments into ADO parameter
' descriptors and runs the KMSearch stored procedure. The Recordset that comes back is returned as
' is. Any failure is passed to COMUtils.RaiseErrorToEventLog.
Imports ADODB
Imports System.Runtime.InteropServices

Namespace Search
<Guid("571834df-7239-48c4-9c2f-a5fae2490cca"), ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<ProgId("CPSearch.Knowledge")> _
Public Class Knowledge
    Inherits LegacyInterface.Executor
    Const vbChecked As Integer = 1
    Const vbUnchecked As Integer = 0
    Const msOBJECT_NAME As String = "Albezo.Search.Knowledge"
    Public Function SearchKnowledge(ByVal sSearchText As String, ByVal sCategory As String, ByVal sSubCategory As String, _
                ByVal sResourceId As String, ByVal sCode1 As String, ByVal sCode2 As String, ByVal sCode3 As String, _
                ByVal sTeamTypes As String, ByVal sLangId As String, ByVal sCodeId As String, Optional ByVal SearchHistory As Boolean = False) As ADODB.Recordset
        On Error GoTo OnError

        Dim paras As Object()
        ' When SearchHistory is true the array gets 11 slots and a boolean flag fills index 10.
        ' Otherwise only ten parameters are sent and the procedure never sees the flag.
        If SearchHistory Then
            paras = New Object(10) {}
            paras(10) = New Object() {"SearchHistory", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, True}
        Else
            paras = New Object(9) {}
        End If

        ' Each descriptor holds name, ADO type, direction, size and value. The search text is
        ' Unicode with room for 100 characters, while the id-like fields below get 38.
        paras(0) = New Object() {"P3", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 100, COMUtils.VB2SQLString(sSearchText)}
        paras(1) = New Object() {"P4", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sCategory)}
        paras(2) = New Object() {"P5", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sSubCategory)}
        paras(3) = New Object() {"P1", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sResourceId)}
        paras(4) = New Object() {"KMCode1", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sCode1)}
        paras(5) = New Object() {"KMCode2", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sCode2)}
        paras(6) = New Object() {"KMCode3", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 38, COMUtils.VB2SQLString(sCode3)}
        ' The size tracks the actual string, so "A,B,C" is declared as 5 characters and an empty
        ' string as 0.
        paras(7) = New Object() {"TeamTypes", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(sTeamTypes), COMUtils.VB2SQLString(sTeamTypes)}
        paras(8) = New Object() {"Language", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, COMUtils.VB2SQLString(sLangId)}
        paras(9) = New Object() {"Code", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, COMUtils.VB2SQLString(sCodeId)}

        ' paras is wrapped in one more Object array, the nesting MainExecuteSP is called with here
        ' and in the Resource class.
        SearchKnowledge = COMUtils.MainExecuteSP(msConnectionString, msConnectionString, True, "KMSearch", New Object() {paras})
        Exit Function
' If control lands here after logging, the function result has never been assigned and stays
' Nothing.
OnError:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

End Class
End Namespace

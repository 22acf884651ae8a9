' Serves knowledge-management lists and deletes over WCF. For the two field-definition calls, each
' one logs and validates the resource id and opens its API object on the inherited connection. It
' then passes one array to AssignKMCTF with direction "IN" and the other set to Nothing, and
' returns the filled list. Given any other direction string, AssignKMCTF converts typed lists back
' into the column-per-field arrays.
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

Namespace WCF
''' <summary>
''' Most operations forward to Albezo.BrareLia.KnowledgeManagement. GetKMCodeFields and
''' GetTextFields instead call ApiKnowledgeManagement directly, turn its 2-D arrays into typed
''' lists, and report errors through WcfBase.
''' </summary>
Public Class KnowledgeManagement
    Inherits WcfBase
    Implements IKnowledgeManagement

    ''' <summary>
    ''' Used only by the forwarding calls; the two field-definition calls create a new
    ''' ApiKnowledgeManagement for each request instead.
    ''' </summary>
    Private ReadOnly _knowledgeManagement As New Albezo.BrareLia.KnowledgeManagement

    Public Function GetCPLinkList(sRefType As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetCPLinkList
        Return _knowledgeManagement.GetCPLinkList(sRefType)
    End Function
    Public Function GetKMs(searchString As String, kmCategory As String, kmSubCategory As String, kmCode1 As String, kmCode2 As String, kmCode3 As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetKMs
        Return _knowledgeManagement.GetKMs(searchString, kmCategory, kmSubCategory, kmCode1, kmCode2, kmCode3)
    End Function
    Public Function GetKMCategories() As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetKMCategories
        Return _knowledgeManagement.GetKMCategories
    End Function
    Public Function GetKMSubCategories(kmCategory As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetKMSubCategories
        Return _knowledgeManagement.GetKMSubCategories(kmCategory)
    End Function
    Public Function GetKMCodeFields(resourceId As String) As Albezo.BrareLia.WSCodes2 Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetKMCodeFields
        Dim ApiResV As ApiKnowledgeManagement
        Dim ArrCodes As Object
        Dim ArrTexts As Object
        Dim ColCodes As New System.Collections.Generic.List(Of CPCode2)
        Dim CodeFieldsResponseMsg As New WSCodes2

        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, resourceId, "ResourceId")
            If Not Albezo.CysaLia.COMUtility.IsValidId(resourceId, True) Then mWSEx.SetError(Albezo.CysaLia.ApiError.InvalidId, "", True, "")

            ApiResV = New Albezo.CysaLia.ApiKnowledgeManagement()
            ApiResV.CPConnection = getConnection()
            ' The result is a 2-D Object array, which is the shape AssignKMCTF indexes.
            ' Each column is one field: row 0 holds the name, row 1 the caption, row 2 the code
            ' options and row 3 the mandatory flag.
            ArrCodes = ApiResV.GetKMCodeFields(resourceId)
            ' Set to Nothing so that IsArray fails for the text branch of AssignKMCTF and only the
            ' code list is filled.
            ArrTexts = Nothing
            ' Nothing is passed for the text list because the text branch never runs when
            ' arrTextList is Nothing; the code branch appends into ColCodes.
            AssignKMCTF(ArrCodes, ArrTexts, ColCodes, Nothing, "IN")
            CodeFieldsResponseMsg.value = ColCodes

            mWSEx.CopyError(ApiResV.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ' Because of Finally, the reply always holds what mWSEx collected, so errors reach the
            ' client inside WSCodes2 and are not thrown as a fault.
            ApiResV = Nothing
            CodeFieldsResponseMsg.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return CodeFieldsResponseMsg
    End Function
    Public Function GetResourcesForKM(resourceId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetResourcesForKM
        Return _knowledgeManagement.GetResourcesForKM(resourceId)
    End Function
    Public Function GetTextFields(resourceId As String) As Albezo.BrareLia.WSTexts2 Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetTextFields
        Dim ApiRes As ApiKnowledgeManagement
        Dim ArrCodes As Object
        Dim ArrTexts As Array
        Dim ColTexts As New System.Collections.Generic.List(Of CPText)
        Dim TextFieldsResponsesMsg As New WSTexts2

        mWSEx.SetSource(New System.Diagnostics.StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.Info, resourceId, "ResourceId")
            If Not Albezo.CysaLia.COMUtility.IsValidId(resourceId, True) Then mWSEx.SetError(Albezo.CysaLia.ApiError.InvalidId, "", True, "")

            ApiRes = New Albezo.CysaLia.ApiKnowledgeManagement()
            ApiRes.CPConnection = getConnection()
            ' Text columns use row 0 for the name, row 1 for the caption and row 3 for the
            ' mandatory flag; row 2 is not read on the way in.
            ArrTexts = ApiRes.GetKMTextFields(resourceId)
            ' Mirrors GetKMCodeFields: codes are set to Nothing so that only the text branch runs
            ' and fills ColTexts.
            ArrCodes = Nothing
            AssignKMCTF(ArrCodes, ArrTexts, Nothing, ColTexts, "IN")
            TextFieldsResponsesMsg.value = ColTexts

            mWSEx.CopyError(ApiRes.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            ApiRes = Nothing
            TextFieldsResponsesMsg.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return TextFieldsResponsesMsg
    End Function
    Public Function GetWorkgroupForKM(resourceId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKnowledgeManagement.GetWorkgroupForKM
        Return _knowledgeManagement.GetWorkgroupForKM(resourceId)
    End Function
    Public Function DeleteKMByName(kmName As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IKnowledgeManagement.DeleteKMByName
        Return _knowledgeManagement.DeleteKMByName(kmName)
    End Function
    Public Function DeleteKMById(kmId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IKnowledgeManagement.DeleteKMById
        Return _knowledgeManagement.DeleteKMById(kmId)
    End Function
    ''' <summary>
    ''' Converts between the API's column-per-field arrays and typed lists. With "IN", it reads
    ''' whichever of arrTextList and arrCodeList is an array and appends to the matching list, so a
    ''' list paired with a non-array input may be Nothing. With any other value, it writes the lists
    ''' into freshly sized arrays and returns them through the ByRef array arguments.
    ''' </summary>
    Private Sub AssignKMCTF(ByRef arrCodeList As Object, ByRef arrTextList As Object, ByRef colCodeList As System.Collections.Generic.List(Of CPCode2), ByRef colTextList As System.Collections.Generic.List(Of CPText), ByVal sDirection As String)
        Dim i As Integer
        Dim j As Integer
        Dim itmText As CPText
        Dim itmCode As CPCode2
        Dim codeItm As CodeItem
        Dim codeItms As System.Collections.Generic.List(Of CodeItem)
        ' These starting sizes are placeholders; each array is ReDimmed to the real column count
        ' before it is returned.
        Dim arrTempText(3, 1) As String
        Dim arrTempCode(3, 1) As Object
        Dim arrCodeItem(2, 1) As String
        If sDirection = "IN" Then
            If IsArray(arrTextList) Then
                ' UBound on dimension 2 gives the last column index: an array shaped (3, 2) yields
                ' i = 0, 1, 2, which is three fields.
                For i = 0 To UBound(arrTextList, 2)
                    ' Columns with an empty name are skipped. If column 1 of three has an empty
                    ' name, the list gets two items, from columns 0 and 2.
                    If Len(arrTextList(0, i)) > 0 Then
                        itmText = New CPText()
                        itmText.ItemName = arrTextList(0, i)
                        itmText.Caption = arrTextList(1, i)
                        itmText.Mandatory = arrTextList(3, i)
                        colTextList.Add(itmText)
                    End If
                Next
            End If

            If IsArray(arrCodeList) Then
                For i = 0 To UBound(arrCodeList, 2)
                    If Len(arrCodeList(0, i)) > 0 Then
                        itmCode = New CPCode2()
                        itmCode.ItemName = arrCodeList(0, i)
                        itmCode.Caption = arrCodeList(1, i)
                        itmCode.Mandatory = arrCodeList(3, i)
                        ' Row 2 of a code column holds the options when it is an array; a field
                        ' with no array there leaves CodeItems unset.
                        If IsArray(arrCodeList(2, i)) Then
                            codeItms = New System.Collections.Generic.List(Of CodeItem)
                            ' Each option is itself indexed: element (j)(0) is the display text
                            ' and (j)(1) is the value. An options array with UBound 1 therefore
                            ' gives two CodeItems.
                            For j = 0 To UBound(arrCodeList(2, i), 1)
                                codeItm = New CodeItem()
                                codeItm.Text = arrCodeList(2, i)(j)(0)
                                codeItm.Value = arrCodeList(2, i)(j)(1)
                                codeItms.Add(codeItm)
                            Next j
                            itmCode.CodeItems = codeItms
                        End If
                        colCodeList.Add(itmCode)
                    End If
                Next i
            End If
        Else
            If Not IsNothing(colTextList) Then
                If colTextList.Count > 0 Then
                    ' A list of three CPText items gives arrTempText(3, 2), which is four rows by
                    ' three columns.
                    ReDim arrTempText(3, colTextList.Count - 1)
                    For i = 0 To colTextList.Count - 1
                        arrTempText(0, i) = colTextList(i).ItemName
                        arrTempText(1, i) = colTextList(i).Caption
                        arrTempText(2, i) = ""
                        arrTempText(3, i) = colTextList(i).Mandatory
                    Next
                    arrTextList = arrTempText
                End If

                If colCodeList.Count > 0 Then
                    ReDim arrTempCode(3, colCodeList.Count - 1)
                    For i = 0 To colCodeList.Count - 1
                        arrTempCode(0, i) = colCodeList(i).ItemName
                        arrTempCode(1, i) = colCodeList(i).Caption
                        arrTempCode(3, i) = colCodeList(i).Mandatory
                        ' Options go out as a 2-D (2, n) array, with row 0 as text and row 1 as
                        ' value, instead of the nested (j)(0) form read on the way in. A code with
                        ' no options leaves row 2 of its column empty.
                        If colCodeList(i).CodeItems.Count > 0 Then
                            ' ReDim creates a new array for each code, so each column keeps its
                            ' own options instead of sharing one array.
                            ReDim arrCodeItem(2, colCodeList(i).CodeItems.Count - 1)
                            For j = 0 To colCodeList(i).CodeItems.Count - 1
                                arrCodeItem(0, j) = colCodeList(i).CodeItems(j).Text
                                arrCodeItem(1, j) = colCodeList(i).CodeItems(j).Value
                            Next
                            arrTempCode(2, i) = arrCodeItem
                        End If
                    Next
                    arrCodeList = arrTempCode
                End If
            End If
        End If
    End Sub
End Class
End Namespace

Namespace WCF
    Public Class OppExpense
        Implements IOppExpense

        Private ReadOnly _oppExpense As New Albezo.BrareLia.OppExpense

        Public Function GetList(sOpportunityId As String, iRetRows As Short) As WSDataSet Implements IOppExpense.GetList

            Return _oppExpense.GetList(sOpportunityId, iRetRows)

        End Function

        Public Function GetExpenseCategories() As WSDataSet Implements IOppExpense.GetExpenseCategories

            Return _oppExpense.GetExpenseCategories()

        End Function

        Public Function GetExpenseTypesByCategory(sCategoryId As String) As WSDataSet Implements IOppExpense.GetExpenseTypesByCategory

            Return _oppExpense.GetExpenseTypesByCategory(sCategoryId)

        End Function

    End Class

End Namespace

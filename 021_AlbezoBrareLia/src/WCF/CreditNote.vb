Namespace WCF
    ''' <summary>
    ''' WCF facade for credit notes. Each operation forwards to a single BrareLia.CreditNote held by
    ''' this service object.
    ''' </summary>
    Public Class CreditNote
        Implements ICreditNote

        Private ReadOnly _creditNote As New BrareLia.CreditNote()


        ''' <summary>
        ''' The filter uses ApiInvoice's ObraVanStatus enumeration and is passed on as given.
        ''' </summary>
        Public Function GetCreditNotes(status As CysaLia.ApiInvoice.ObraVanStatus) As WSDataSet Implements ICreditNote.GetCreditNotes
            Return _creditNote.GetCreditNotes(status)
        End Function


        ''' <summary>
        ''' Looks up by id here; GetCreditNote below looks up by credit note number.
        ''' </summary>
        Public Function GetCreditNoteById(sCreditNoteId As String) As WSCreditNote Implements ICreditNote.GetCreditNoteById
            Return _creditNote.GetCreditNoteById(sCreditNoteId)
        End Function

        Public Function GetCreditNote(sCreditNoteNumber As String) As WSCreditNote Implements ICreditNote.GetCreditNote
            Return _creditNote.GetCreditNote(sCreditNoteNumber)
        End Function
    End Class
End Namespace

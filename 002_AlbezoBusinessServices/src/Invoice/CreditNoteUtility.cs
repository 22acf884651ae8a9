using System;
using TuesPechkin;
using Albezo.BusinessServices.PDF;
using Albezo.BusinessServices.Repositories.Expenses;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Includes CreditNote extended methods
    /// </summary>
    public static class CreditNoteUtility
    {
		/// <summary>
		/// Convert credit note to PDF.
		/// </summary>
		/// <param name="creditNote">CreditNote object</param>
		/// <param name="converter">IConverter object to convert HTML -> PDF</param>
		/// <param name="options">An object containing default configuration details for PDF generation</param>
		/// <param name="invoicedExpensesAttachmentsRepository">Invoiced Expenses Attachments Repository</param>
		/// <param name="invoiceUrl">Url to retrieve the invoice HTML from</param>
		/// <param name="invoiceFormat">The invoice format provided by UI</param>
		/// <returns></returns>
		[CLSCompliant(false)]
		public static byte[] SaveAsPdf(this CreditNoteEntity creditNote, IConverter converter, PdfGenerationOptions options, IInvoicedExpensesAttachmentsRepository invoicedExpensesAttachmentsRepository, string invoiceUrl, string invoiceFormat, bool withAttachments = false, string enhancedCPSession = "")
        {
            // Returns null rather than throwing when the credit note or repository is missing; a
            // null converter is not checked here.
            if (creditNote == null || invoicedExpensesAttachmentsRepository == null)
            {
                return null;
            }

            // The format ASPID and language-switch flag are computed but not passed to the
            // converter below.
            var result = InvoiceCommand.GetInvoiceFormatASPID(creditNote.CreditNoteFormatID.Id);
            string invoiceFormatAspid = result.SResult;

            var allowLanguageSwitchResult = InvoiceCommand.IsAllowChangeLanguage(creditNote.InvoiceID.Id);
            bool allowChangeLanguage = allowLanguageSwitchResult.BResult;

            // The credit note's own HTML is used, while the title and attachment lookup come from
            // the linked invoice.
            return PdfGenerationHelper.ConvertUrlToPdf(creditNote.HTMLtext, creditNote.InvoiceID.Name, converter, options, invoiceUrl, invoicedExpensesAttachmentsRepository, creditNote.InvoiceID.Id,
                                                    withAttachments, enhancedCPSession);
        }
    }
}

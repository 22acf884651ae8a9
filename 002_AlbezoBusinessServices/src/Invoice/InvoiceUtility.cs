using System;
using TuesPechkin;
using Albezo.BusinessServices.PDF;
using Albezo.BusinessServices.Repositories.Expenses;

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// Includes Invoice extended methods
    /// </summary>
    public static class InvoiceUtility
    {
		/// <summary>
		/// Convert Invoice to PDF.
		/// </summary>
		/// <param name="invoice">Invoice object</param>
		/// <param name="converter">IConverter object to convert HTML -> PDF</param>
		/// <param name="options">An object containing default configuration details for PDF generation</param>
		/// <param name="invoicedExpensesAttachmentsRepository">Invoiced Expenses Attachments Repository</param>
		/// <param name="invoiceUrl">Url to retrieve the invoice HTML from</param>
		/// <param name="invoiceFormat">The invoice format prvided by UI</param>
		/// <returns></returns>
		[CLSCompliant(false)]
		public static byte[] SaveAsPdf(this InvoiceEntity invoice, IConverter converter, PdfGenerationOptions options, IInvoicedExpensesAttachmentsRepository invoicedExpensesAttachmentsRepository, string invoiceUrl, string invoiceFormat, bool withAttachments = false, string enhancedCPSession = "")
        {
            // Any missing required input yields null instead of an exception, so callers must
            // check for null.
            if (invoice == null || converter == null || invoicedExpensesAttachmentsRepository == null)
            {
                return null;
            }

            // Both command results below are read but not passed to the PDF conversion.
            var resultOneTouch = InvoiceCommand.GetInvoiceFormatASPID(invoice.InvoiceFormatId.Id);
            string invoiceFormatAspidOneTouch = resultOneTouch.SResult;

            var allowLanguageSwitchResult = InvoiceCommand.IsAllowChangeLanguage(invoice.InvoiceID);
            bool allowChangeLanguage = allowLanguageSwitchResult.BResult;

            // DisplayInvoiceID is passed as the document name, InvoiceID as the key for expense
            // attachments.
            return PdfGenerationHelper.ConvertUrlToPdf(invoice.HtmlText, invoice.DisplayInvoiceID, converter, options, invoiceUrl, invoicedExpensesAttachmentsRepository, invoice.InvoiceID, withAttachments, enhancedCPSession);
        }

        /// <summary>
        /// Convert Invoice to PDF.
        /// </summary>
        /// <param name="invoice">Invoice object</param>
        /// <param name="converter">IConverter object to convert HTML -> PDF</param>
        /// <param name="options">An object containing default configuration details for PDF generation</param>
        /// <param name="invoicedExpensesAttachmentsRepository">Invoiced Expenses Attachments Repository</param>
        /// <param name="invoiceUrl">Url to retrieve the invoice HTML from</param>
        /// <param name="invoiceFormat">The invoice format provided by UI</param>
        /// <returns></returns>
        [CLSCompliant(false)]
        public static byte[] SaveUrlAsPdf(this InvoiceEntity invoice, IConverter converter, PdfGenerationOptions options, IInvoicedExpensesAttachmentsRepository invoicedExpensesAttachmentsRepository, string invoiceUrl, string invoiceFormat, bool withAttachments = false, string enhancedCPSession = "")
        {
            // Same null guard as SaveAsPdf, so either overload returns null on missing input.
            if (invoice == null || converter == null || invoicedExpensesAttachmentsRepository == null)
            {
                return null;
            }
            
            // Skips the format and language lookups that SaveAsPdf performs and converts directly.
            return PdfGenerationHelper.ConvertUrlToPdf(invoice.HtmlText, invoice.DisplayInvoiceID, converter, options, invoiceUrl, invoicedExpensesAttachmentsRepository, invoice.InvoiceID, withAttachments, enhancedCPSession);
        }
    }
}

using System;
using System.IO;
using Albezo.BusinessServices.PDF;
using Albezo.BusinessServices.Repositories.Expenses;
using PdfSharp;
using PdfSharp.Pdf.IO;
using TuesPechkin;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Invoice PDFs: the engine the hosts convert with (PdfEngineInitializerService) turns the invoice's HTML into a
    /// PDF; the helper that lays the report and its attachments out with PDFsharp first reads its header captions
    /// from SQL Server, so here it gives no document.
    /// </summary>
    public class PdfTests
    {
        private const string Invoice = "<html><head><title>INV-4711</title></head><body><h1>Invoice INV-4711</h1><p>Consulting 12.5 h</p></body></html>";

        public PdfTests()
        {
            TestContext.Set();
        }

        [Fact]
        public void TheEngineTurnsInvoiceHtmlIntoAPdf()
        {
            PdfEngineInitializerService.CreateDeploymentPath();
            var document = new HtmlToPdfDocument
            {
                GlobalSettings = { DocumentTitle = "INV-4711" },
                Objects = { new ObjectSettings { HtmlText = Invoice.Replace("<h1>", "<h1 style='page-break-after:always'>") } }
            };

            var pdf = PdfEngineInitializerService.Converter.Convert(document);

            // The page break of the HTML gives the second page.
            using (var read = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import))
            {
                Assert.Equal(2, read.PageCount);
            }
        }

        [Fact]
        public void TheHelperGivesNoDocumentWithoutItsConverterAttachmentsOrCaptions()
        {
            var attachments = new InvoicedExpensesAttachmentsRepository();
            var options = new PdfGenerationOptions { PageSize = PageSize.Letter, FontSize = 8, Language = "E" };
            var converter = new CountingConverter(PdfEngineInitializerService.Converter);

            Assert.Null(PdfGenerationHelper.ConvertHtmlToPdf(Invoice, "INV-4711", null, options, attachments, Guid.NewGuid()));
            Assert.Null(PdfGenerationHelper.ConvertHtmlToPdf(Invoice, "INV-4711", converter, options, null, Guid.NewGuid()));

            // The header captions come from SQL Server before anything is converted.
            Assert.Null(PdfGenerationHelper.ConvertHtmlToPdf(Invoice, "INV-4711", converter, options, attachments, Guid.NewGuid(), true));
            Assert.Equal(0, converter.Calls);
        }

        /// <summary>The engine, counting the documents it is handed.</summary>
        private sealed class CountingConverter : IConverter
        {
            private readonly IConverter _inner;

            public CountingConverter(IConverter inner) => _inner = inner;

            public int Calls { get; private set; }

            public byte[] Convert(IDocument document)
            {
                Calls++;
                return _inner.Convert(document);
            }
        }
    }
}

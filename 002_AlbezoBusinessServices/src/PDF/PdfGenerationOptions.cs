/*
 * Settings read by the PDF helpers: page size for every added page, plus font, font size and
 * language for the header row and formats.
 */
using PdfSharp;

namespace Albezo.BusinessServices.PDF
{
    [System.CLSCompliant(false)]
    public class PdfGenerationOptions
    {
        public PageSize PageSize { get; set; }
        public string Font { get; set; }
        public double FontSize { get; set; }
        public string Language { get; set; }
    }
}

/*
 * Builds one PDF for an invoiced expense report. HTML or a URL is rendered through a TuesPechkin
 * converter, and the output is copied page by page into a PdfSharp document. Optionally, each JPG,
 * JPEG, PNG or PDF attachment of the invoice is appended after it under a header row. Before HTML
 * is rendered, its linked stylesheets and images are downloaded from the enterprise server and
 * inlined, and every address is checked by GetServerUri. Header captions are loaded per thread by
 * GetGlobalStrings, which each public method calls before any header is drawn.
 */
#nullable disable

using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Albezo.BusinessServices.Repositories.Expenses;
using Albezo.BusinessServices.WebEntities.Expenses;
using Albezo.CommonServices;
using Albezo.CommonServices.Shared;
using PdfSharp;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Annotations;
using PdfSharp.Pdf.IO;
using TuesPechkin;

namespace Albezo.BusinessServices.PDF
{
    public static class PdfGenerationHelper
    {
        /// <summary>
        /// Maps the language codes found in PdfGenerationOptions.Language to culture names;
        /// FormatDate and FormatNumber use en-US for any code not listed.
        /// </summary>
        private static Dictionary<string, string> LanguageDictionary = new Dictionary<string, string>
        {
            { "D", "de-DE" },
            { "E", "en-US" },
            { "F", "fr-FR" },
            { "I", "it-IT" },
            { "NL", "nl-NL" },
            { "P", "pt-BR" },
            { "S", "es-ES" }
        };

        /// <summary>
        /// Per-thread state set by GetGlobalStrings and read by AddPageHeader, so concurrent
        /// calls with different languages keep their own captions.
        /// </summary>
        [ThreadStatic]
        private static string ResourceCaption;
        /// <summary>
        /// Caption table keyed by "72130", "72132", "72133" and "72134". AddPageHeader calls
        /// ToString on each entry, so GetGlobalStrings must fill the table on the same thread
        /// first.
        /// </summary>
        [ThreadStatic]
        private static Hashtable HColStrings = new Hashtable();
        /// <summary>
        /// Both public methods write this into options.Font, so any font the caller set is replaced
        /// for every header.
        /// </summary>
        private const string DefaultFontName = "Calibri";

        /// <summary>
        /// Page setup shared by HTML and URL input: the given title, 1 cm margins on every side and
        /// Letter paper.
        /// </summary>
        private static GlobalSettings GetGlobalSettings(string title)
        {
            return new GlobalSettings
            {
                DocumentTitle = title,
                Margins = new MarginSettings
                {
                    Top = 1,
                    Bottom = 1,
                    Left = 1,
                    Right = 1,
                    Unit = Unit.Centimeters
                },
                PaperSize = (PechkinPaperSize)PaperKind.Letter,
                DPI = 1800
            };
        }

        /// <summary>
        /// Builds the converter's input. isHtml decides whether htmlOrUrl is the markup itself or a
        /// page address. Local links and form fields are kept in the output and external links are
        /// not. Backgrounds, print media styles and JavaScript apply while rendering.
        /// </summary>
        private static ObjectSettings GetObjectSettings(bool isHtml, string htmlOrUrl, string enhancedCPSession)
        {
            ObjectSettings toReturn = new ObjectSettings
            {
                ProduceLocalLinks = true,
                ProduceForms = true,
                ProduceExternalLinks = false,
                WebSettings = {
                    PrintBackground = true,
                    PrintMediaType = true,
                    EnableJavascript = true
                }
            };

            if (isHtml)
            {
                toReturn.HtmlText = htmlOrUrl;
            }
            else
            {
                toReturn.PageUrl = htmlOrUrl;
            }

            // The cookie is added only when a session value is given, so the default empty string
            // loads the page without it.
            if (!string.IsNullOrEmpty(enhancedCPSession))
            {
                toReturn.LoadSettings.Cookies.Add("CPSession", enhancedCPSession);
            }

            return toReturn;
        }

        /// <summary>
        /// Renders HTML and returns the final PDF bytes. Returns null when converter or repository
        /// is null, even if withAttachments is false. Also returns null when any later step throws,
        /// such as a failed stylesheet download.
        /// </summary>
        [CLSCompliant(false)]
        public static byte[] ConvertHtmlToPdf(string html, string title, IConverter converter, PdfGenerationOptions options, IInvoicedExpensesAttachmentsRepository invoicedExpensesAttachmentsRepository, Guid invoiceId, bool withAttachments = false, string enhancedCPSession = "")
        {
            if (converter == null || invoicedExpensesAttachmentsRepository == null)
            {
                return null;
            }

            try
            {
                options.Font = DefaultFontName;
                // Loads this thread's header captions for options.Language; AddPageHeader reads
                // them for the attachment pages added later.
                GetGlobalStrings(options);

                var cssString = GetCssString(html);
                // If the markup has no </head>, IndexOf gives -1, Insert throws and the method
                // returns null.
                var indexToInsert = html.IndexOf("</head>", StringComparison.InvariantCultureIgnoreCase);

                html = html.Insert(indexToInsert, "<style>" + cssString + "</style>");
                // Both inserts use the same index, so the meta tag lands before the style block:
                // <meta …><style>…</style></head>.
                html = html.Insert(indexToInsert, "<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\" ></meta>");
                // Each img tag is rewritten; see ReplaceImgWithBase64.
                html = ReplaceImgWithBase64(html);

                var doc = new HtmlToPdfDocument
                {
                    GlobalSettings = GetGlobalSettings(title),
                    Objects =
                    {
                        GetObjectSettings(true, html, enhancedCPSession)
                    }
                };

                var response = converter.Convert(doc);
                var pdfDocument = new PdfDocument();
                pdfDocument.Info.Title = title;

                // The converter output is wrapped as an attachment so AddPdf can copy its pages.
                // FileName stays empty, so the outline entry is named by the title, and no header
                // is drawn on these pages.
                var expenseReport = new InvoicedExpensesAttachmentsDTO
                {
                    Description = title,
                    Attachment = response
                };

                AddPdf(pdfDocument, expenseReport, options);
                if (withAttachments)
                {
                    ProcessInvoiceAttachments(pdfDocument, invoiceId, invoicedExpensesAttachmentsRepository, options);
                }

                using (var outputStream = new MemoryStream())
                {
                    // Saves without closing the stream, then copies its whole length into a new
                    // array that becomes the return value.
                    pdfDocument.Save(outputStream, false);

                    response = new byte[outputStream.Length];
                    outputStream.Seek(0, SeekOrigin.Begin);
                    outputStream.Flush();
                    outputStream.Read(response, 0, (int)outputStream.Length);
                }

                return response;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Same flow and null results as ConvertHtmlToPdf. Here the converter loads the page
        /// itself, so no stylesheets or images are inlined. enhancedCPSesion travels to that
        /// request as the CPSession cookie.
        /// </summary>
        [CLSCompliant(false)]
        public static byte[] ConvertUrlToPdf(string html, string title, IConverter converter, PdfGenerationOptions options, string invoiceReportUrl, IInvoicedExpensesAttachmentsRepository invoicedExpensesAttachmentsRepository, Guid invoiceId, bool withAttachments = false, string enhancedCPSesion = "")
        {
            if (converter == null || invoicedExpensesAttachmentsRepository == null)
            {
                return null;
            }

            try
            {
                options.Font = DefaultFontName;
                GetGlobalStrings(options);
                string uri = ServerSettingsInfo.GetServerSettingsInfo(null).EnterpriseURL;

                var doc = new HtmlToPdfDocument
                {
                    GlobalSettings = GetGlobalSettings(title),
                    Objects =
                    {
                        GetObjectSettings(false, uri + invoiceReportUrl, enhancedCPSesion)
                    }
                };

                var response = converter.Convert(doc);
                var pdfDocument = new PdfDocument();
                pdfDocument.Info.Title = title;

                var expenseReport = new InvoicedExpensesAttachmentsDTO
                {
                    Description = title,
                    Attachment = response
                };

                AddPdf(pdfDocument, expenseReport, options);
                if (withAttachments)
                {
                    ProcessInvoiceAttachments(pdfDocument, invoiceId, invoicedExpensesAttachmentsRepository, options);
                }

                using (var outputStream = new MemoryStream())
                {
                    pdfDocument.Save(outputStream, false);

                    response = new byte[outputStream.Length];
                    outputStream.Seek(0, SeekOrigin.Begin);
                    outputStream.Flush();
                    outputStream.Read(response, 0, (int)outputStream.Length);
                }

                return response;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Maps the language code through LanguageDictionary, sets that locale on a Globalization
        /// instance and loads the four column captions by id. The resource caption is looked up
        /// separately with the raw code, using "E" when the code is empty.
        /// </summary>
        private static void GetGlobalStrings(PdfGenerationOptions options)
        {
            string language = LanguageDictionary.ContainsKey(options.Language) ? LanguageDictionary[options.Language] : "E";
            Globalization globalization = new Globalization();
            globalization.CP_SetLocale(language);
            HColStrings = globalization.GetStrings(globalization.LangId, globalization.CodeId, new string[] { "72130", "72132", "72133", "72134" });
            ResourceCaption = globalization.GetStringLookUp(string.IsNullOrEmpty(options.Language) ? "E" : options.Language, globalization.CodeId, "72131");
        }

        /// <summary>
        /// Returns input unchanged when it fits rect.Width. Otherwise it drops one trailing
        /// character at a time, trimming spaces, until the text plus an ellipsis fits. For example,
        /// "Project Alpha" is tried as "Project Alph…", then "Project Alp…", and so on.
        /// </summary>
        private static string GetFittedStringToPrint(XGraphics gfx, XFont font, XRect rect, string input)
        {
            string str = input;
            XSize size = gfx.MeasureString(input, font);

            if (size.Width > rect.Width)
            {
                str = input;

                do
                {
                    str = str.Substring(0, str.Length - 1).Trim();
                    size = gfx.MeasureString(str + "…", font);
                } while (size.Width > rect.Width);

                str = str + "…";
            }

            return str;
        }

        /// <summary>
        /// Draws content cut to fit rect; when it was cut, a comment annotation holding the full
        /// text is added so the complete value stays readable.
        /// </summary>
        private static void DrawString(XGraphics gfx, PdfPage page, string content, XRect rect, XFont font)
        {
            var annotation = new PdfTextAnnotation { Contents = content, Icon = PdfTextAnnotationIcon.Comment };
            var s = GetFittedStringToPrint(gfx, font, rect, content);
            gfx.DrawString(s, font, XBrushes.Black, rect, XStringFormats.Default);

            // The test looks for the ellipsis in the drawn text, so a value that already contains
            // … also gets an annotation.
            if (s.Contains('…'))
            {
                // Places a 10 by 10 icon 20 units left of the column's right edge and 25 above its
                // top. The rectangle is converted from drawing coordinates to the page coordinates
                // that annotations use.
                XRect rect2 = gfx.Transformer.WorldToDefaultPage(new XRect(new XPoint(rect.Right - 20, rect.Top - 25), new XSize(10, 10)));
                annotation.Rectangle = new PdfRectangle(rect2);
                page.Annotations.Add(annotation);
            }
        }

        /// <summary>
        /// Uses the short date pattern of the mapped culture, or en-US for an unmapped code.
        /// </summary>
        private static string FormatDate(DateTime expenseDate, string language)
        {
            var culture = new CultureInfo(LanguageDictionary.ContainsKey(language) ? LanguageDictionary[language] : "en-US");
            return expenseDate.ToString(culture.DateTimeFormat.ShortDatePattern, culture);
        }

        /// <summary>
        /// N2 adds group separators and two decimals in the mapped culture, e.g. 1234.5 gives
        /// "1,234.50" for "E" and "1.234,50" for "D".
        /// </summary>
        private static string FormatNumber(decimal expenseTotal, string language)
        {
            var culture = new CultureInfo(LanguageDictionary.ContainsKey(language) ? LanguageDictionary[language] : "en-US");
            return expenseTotal.ToString("N2", culture);
        }

        /// <summary>
        /// Draws two rows at the top of an attachment page: captions on a baseline at y 5 and
        /// values at y 20. There are five columns starting at x 20 with widths from colSizes, so
        /// columns begin at x 20, 70, 230, 400 and 500. Only values pass through DrawString and get
        /// shortened.
        /// </summary>
        private static void AddPageHeader(XGraphics gfx, PdfPage page, InvoicedExpensesAttachmentsDTO attachment, PdfGenerationOptions options)
        {
            int[] colSizes = { 50, 160, 170, 100, 120 };
            int i = 0;
            XPdfFontOptions pdfOptions = new XPdfFontOptions(PdfFontEncoding.Unicode);
            XFont ft = new XFont(options.Font, options.FontSize, XFontStyleEx.Regular, pdfOptions);
            int x = 20, y = 5;

            XRect rect = new XRect(x, y, colSizes[i], 0);
            gfx.DrawString(HColStrings["72130"].ToString(), ft, XBrushes.Black, rect, XStringFormats.BaseLineLeft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            // The second caption comes from ResourceCaption instead of the table; GetGlobalStrings
            // sets both.
            gfx.DrawString(ResourceCaption, ft, XBrushes.Black, rect, XStringFormats.BaseLineLeft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            gfx.DrawString(HColStrings["72132"].ToString(), ft, XBrushes.Black, rect, XStringFormats.BaseLineLeft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            gfx.DrawString(HColStrings["72133"].ToString(), ft, XBrushes.Black, rect, XStringFormats.BaseLineLeft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            gfx.DrawString(HColStrings["72134"].ToString(), ft, XBrushes.Black, rect, XStringFormats.BaseLineLeft);

            y = 20;
            x = 20;
            i = 0;

            rect = new XRect(x, y, colSizes[i], 0);
            DrawString(gfx, page, FormatDate(attachment.ExpenseDate, options.Language), rect, ft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            DrawString(gfx, page, attachment.ExpenseResourceName, rect, ft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            DrawString(gfx, page, attachment.ProjectName, rect, ft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            DrawString(gfx, page, attachment.ExpenseType, rect, ft);
            x += colSizes[i++];

            rect = new XRect(x, y, colSizes[i], 0);
            // Amount and currency share the last column, e.g. "1,234.50 USD"; with no currency
            // code the text ends in a space.
            DrawString(gfx, page, FormatNumber(attachment.TotalAmount, options.Language) + " " + (string.IsNullOrEmpty(attachment.CurrencyCode) ? string.Empty : attachment.CurrencyCode), rect, ft);
        }

        /// <summary>
        /// Adds one page per image attachment, with the header row and an outline entry named by
        /// FileName.
        /// </summary>
        private static void AddImage(PdfDocument pdfDocument, InvoicedExpensesAttachmentsDTO attachment, PdfGenerationOptions options)
        {
            var pdfPage = pdfDocument.AddPage();
            pdfPage.Size = options.PageSize;
            pdfPage.TrimMargins.All = 5;

            var width = pdfPage.Width;
            var height = pdfPage.Height;
            var gfx = XGraphics.FromPdfPage(pdfPage);

            AddPageHeader(gfx, pdfPage, attachment, options);

            var img = XImage.FromStream(new MemoryStream(attachment.Attachment));
            // Physical size is pixels divided by resolution, e.g. 1200 px at 150 dpi is 8 inches,
            // 576 points.
            var heightInch = XUnit.FromInch(img.PixelHeight / img.VerticalResolution);
            var widthInch = XUnit.FromInch(img.PixelWidth / img.HorizontalResolution);

            // An image larger than the page in either direction is stretched into a box below the
            // header. The box starts at x 5, y 45 and is 10 narrower and 55 shorter than the page.
            // A smaller image keeps its natural size, centered and then shifted 10 up and left.
            if (widthInch > width || heightInch > height)
            {
                gfx.DrawImage(img, 5, 45, width - 10, height - 55);
            }
            else
            {
                gfx.DrawImage(img, (width - widthInch) / 2 - 10, (height - heightInch) / 2 - 10);
            }

            pdfDocument.Outlines.Add(attachment.FileName, pdfPage, true);
        }

        /// <summary>
        /// Copies every page of attachment.Attachment into pdfDocument, each drawn into a rectangle
        /// starting at y 55, optionally under the header row. Only the first copied page gets an
        /// outline entry, named by FileName or, when that is empty, by Description.
        /// </summary>
        private static void AddPdf(PdfDocument pdfDocument, InvoicedExpensesAttachmentsDTO attachment, PdfGenerationOptions options, bool addHeader = false)
        {
            // Opened only for the page count; the pages are drawn from xForm.
            var attachedPdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(new MemoryStream(attachment.Attachment), PdfDocumentOpenMode.Import);
            int numPages = attachedPdfDocument.PageCount;
            bool first = true;
            var xForm = XPdfForm.FromStream(new MemoryStream(attachment.Attachment));

            for (int i = 0; i < numPages; i++)
            {
                var pdfPage = pdfDocument.AddPage();
                pdfPage.TrimMargins.All = 5;
                pdfPage.Size = options.PageSize;
                PdfSharp.Drawing.XUnit width = pdfPage.Width;
                PdfSharp.Drawing.XUnit height = pdfPage.Height;
                XRect rect = new XRect(0, 55, width, height - 45);
                var gfx = XGraphics.FromPdfPage(pdfPage);

                if (addHeader)
                {
                    AddPageHeader(gfx, pdfPage, attachment, options);
                }

                // XPdfForm numbers pages from 1, while i counts from 0.
                xForm.PageNumber = i + 1;
                gfx.DrawImage(xForm, rect);

                if (first)
                {
                    pdfDocument.Outlines.Add(string.IsNullOrEmpty(attachment.FileName) ? attachment.Description : attachment.FileName, pdfPage, true);
                    first = false;
                }
            }
        }

        private static IEnumerable<string> GetCssFileNames(string html)
        {
            // Collects the href values of stylesheet link tags; each one is downloaded as CSS.
            var str = "(<link\\b[^>]*?href=)[\"']([^'\"]*)[\"']([^>]*>)";
            var regEx = new Regex(str, RegexOptions.IgnoreCase);
            var matches = regEx.Matches(html).Cast<Match>().ToList();
            var fileNames = new List<string>();

            if (matches.Any())
            {
                // A tag qualifies when its text contains "stylesheet" anywhere, so rel may come
                // before or after href. For example, <link rel="stylesheet" href="/css/site.css">
                // yields /css/site.css from group 2.
                matches.Where(f => f.Value.IndexOf("stylesheet", StringComparison.OrdinalIgnoreCase) >= 0).ToList().ForEach(f => fileNames.Add(f.Groups[2].ToString()));
            }

            return fileNames;
        }

        /// <summary>
        /// Downloads each linked stylesheet from the enterprise server in document order and joins
        /// the texts; a failed or rejected download throws to the caller.
        /// </summary>
        private static string GetCssString(string html)
        {
            StringBuilder cssString = new StringBuilder(512);
            List<string> cssFileNames = GetCssFileNames(html).ToList();
            string uri = ServerSettingsInfo.GetServerSettingsInfo(null).EnterpriseURL;

            using (var webClient = new WebClient())
            {
                cssFileNames.ForEach(f =>
                {
                    cssString.Append(webClient.DownloadString(GetServerUri(uri, f)));
                });
            }

            return cssString.ToString();
        }

        /// <summary>
        /// Appends relativePath to serverUri as text and returns the result only if its scheme,
        /// host and port match the server's and it carries no user info; otherwise throws.
        /// </summary>
        private static Uri GetServerUri(string serverUri, string relativePath)
        {
            var server = new Uri(serverUri, UriKind.Absolute);
            var target = new Uri(serverUri + relativePath, UriKind.Absolute);

            if (Uri.Compare(target, server, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) != 0 || !string.IsNullOrEmpty(target.UserInfo))
            {
                throw new InvalidOperationException("The requested address is not on the enterprise server.");
            }

            return target;
        }

        /// <summary>
        /// Appends the invoice's attachments in repository order. JPG, JPEG and PNG files each
        /// become one image page, PDF files have all pages copied under a header row, and other
        /// extensions are skipped. Dots are removed and case ignored, so ".jpg" and "JPG" match.
        /// </summary>
        private static void ProcessInvoiceAttachments(PdfDocument pdfDocument, Guid invoiceId, IInvoicedExpensesAttachmentsRepository invoicedExpensesAttachmentsRepository, PdfGenerationOptions options)
        {
            foreach (var attachment in invoicedExpensesAttachmentsRepository.Get(invoiceId))
            {
                switch (attachment.FileExtension.Replace(".", string.Empty).ToUpper())
                {
                    case "JPG":
                    case "JPEG":
                    case "PNG":
                        AddImage(pdfDocument, attachment, options);
                        break;
                    case "PDF":
                        AddPdf(pdfDocument, attachment, options, true);
                        break;
                }
            }
        }

        /// <summary>
        /// Turns an image path into replacement src text, taking the MIME subtype from the file
        /// extension, e.g. logo.png gives src = 'data:image/png;base64,…'. An empty path or any
        /// download or address failure gives an empty string.
        /// </summary>
        private static string GetDataUrl(string imgFile)
        {
            if (string.IsNullOrEmpty(imgFile))
            {
                return string.Empty;
            }

            try
            {
                return "src = 'data:image/" + Path.GetExtension(imgFile).Replace(".", "") + ";base64," + Convert.ToBase64String(GetImageData(imgFile)) + "'";
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Fetches the image bytes from the enterprise server; GetServerUri throws for any other
        /// address.
        /// </summary>
        private static byte[] GetImageData(string imageFileName)
        {
            string uri = ServerSettingsInfo.GetServerSettingsInfo(null).EnterpriseURL;

            using (var webClient = new WebClient())
            {
                return webClient.DownloadData(GetServerUri(uri, imageFileName));
            }
        }

        /// <summary>
        /// Each img tag is resolved on its own and rewritten with its data URL. When resolution
        /// fails, that img tag is removed.
        /// </summary>
        private static string ReplaceImgWithBase64(string htmlText)
        {
            // This match only decides whether any img tag exists; the replacement below visits
            // every tag.
            var imgTag = Regex.Match(htmlText, @"<img\b[^>]*>", RegexOptions.IgnoreCase);

            if (imgTag.Success)
            {
                return Regex.Replace(htmlText, @"<img\b[^>]*>", m =>
                {
                    var curTag = m.Value;
                    // Only the first src value is used. A tag without src yields an empty path and
                    // is removed too.
                    var newSource = GetDataUrl((Regex.Match(curTag, "src=[\"'](.+?)[\"']", RegexOptions.IgnoreCase)).Groups[1].Value);

                    return string.IsNullOrEmpty(newSource) ? string.Empty : Regex.Replace(curTag, "src=[\"'](.+?)[\"']", newSource, RegexOptions.IgnoreCase);
                }, RegexOptions.IgnoreCase);
            }

            return htmlText;
        }
    }
}

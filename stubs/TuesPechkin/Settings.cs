// Stand-in for TuesPechkin's document and settings classes (a replacement of the outside assembly, which is
// not served): the properties 002's PdfGenerationHelper sets. PdfToolset turns them into wkhtmltopdf options.
using System;
using System.Collections.Generic;
using System.Drawing.Printing;

namespace TuesPechkin
{
    public interface IDocument
    {
    }

    public class HtmlToPdfDocument : IDocument
    {
        public GlobalSettings GlobalSettings { get; set; } = new GlobalSettings();

        public IList<ObjectSettings> Objects { get; } = new List<ObjectSettings>();
    }

    public enum Unit
    {
        Inches,
        Millimeters,
        Centimeters
    }

    public class MarginSettings
    {
        public double? Top { get; set; }
        public double? Bottom { get; set; }
        public double? Left { get; set; }
        public double? Right { get; set; }
        public Unit Unit { get; set; } = Unit.Inches;
    }

    /// <summary>A paper size in millimetres.</summary>
    public class PechkinPaperSize
    {
        public PechkinPaperSize(string width, string height)
        {
            Width = width;
            Height = height;
        }

        public string Width { get; }
        public string Height { get; }

        /// <summary>The size of a printer paper kind.</summary>
        public static explicit operator PechkinPaperSize(PaperKind kind)
        {
            // Only these five paper kinds have a size in this stub, and any other kind throws
            // ArgumentOutOfRangeException. The library maps many more printer paper kinds.
            switch (kind)
            {
                case PaperKind.Letter: return new PechkinPaperSize("215.9mm", "279.4mm");
                case PaperKind.Legal: return new PechkinPaperSize("215.9mm", "355.6mm");
                case PaperKind.A3: return new PechkinPaperSize("297mm", "420mm");
                case PaperKind.A4: return new PechkinPaperSize("210mm", "297mm");
                case PaperKind.A5: return new PechkinPaperSize("148mm", "210mm");
                default: throw new ArgumentOutOfRangeException(nameof(kind), kind, "Paper kind has no known size.");
            }
        }
    }

    public class GlobalSettings
    {
        public string DocumentTitle { get; set; }
        public MarginSettings Margins { get; set; } = new MarginSettings();
        public PechkinPaperSize PaperSize { get; set; }
        public int? DPI { get; set; }
    }

    public class WebSettings
    {
        public bool? PrintBackground { get; set; }
        public bool? PrintMediaType { get; set; }
        public bool? EnableJavascript { get; set; }
    }

    public class LoadSettings
    {
        public Dictionary<string, string> Cookies { get; } = new Dictionary<string, string>();
    }

    public class ObjectSettings
    {
        public string HtmlText { get; set; }
        public string PageUrl { get; set; }
        public bool? ProduceLocalLinks { get; set; }
        public bool? ProduceForms { get; set; }
        public bool? ProduceExternalLinks { get; set; }
        public WebSettings WebSettings { get; set; } = new WebSettings();
        public LoadSettings LoadSettings { get; set; } = new LoadSettings();
    }
}

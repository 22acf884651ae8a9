// Stand-in for TuesPechkin's converter, toolsets and deployments (a replacement of the outside assembly, whose
// wkhtmltox native library is not served). PdfToolset hands each document to the wkhtmltopdf program
// (Debian package wkhtmltopdf; found in the deployment's folder, else on PATH) and returns the PDF it writes.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace TuesPechkin
{
    public interface IDeployment
    {
        string Path { get; }
    }

    /// <summary>A folder given by the caller.</summary>
    public class StaticDeployment : IDeployment
    {
        public StaticDeployment(string path)
        {
            Path = path;
        }

        public string Path { get; }
    }

    public interface IToolset
    {
        void Load(IDeployment deployment = null);

        byte[] Convert(IDocument document);
    }

    public interface IConverter
    {
        byte[] Convert(IDocument document);
    }

    /// <summary>Runs one conversion at a time over the toolset.</summary>
    public class ThreadSafeConverter : IConverter
    {
        private readonly object sync = new object();

        public ThreadSafeConverter(IToolset toolset)
        {
            Toolset = toolset ?? throw new ArgumentNullException(nameof(toolset));
        }

        public IToolset Toolset { get; }

        /// <summary>
        /// TuesPechkin's own ThreadSafeConverter runs every conversion on one dedicated worker
        /// thread, because the native library must stay on the thread that loaded it. This stub
        /// instead takes a lock and converts on the caller's thread, which a separate wkhtmltopdf
        /// process per call allows.
        /// </summary>
        public byte[] Convert(IDocument document)
        {
            lock (sync)
            {
                Toolset.Load();
                return Toolset.Convert(document);
            }
        }
    }

    /// <summary>
    /// Loads the inner toolset from the deployment. The conversions already run in a process of their own
    /// (the wkhtmltopdf program), so no separate application domain is set up.
    /// </summary>
    public class RemotingToolset<TToolset> : IToolset where TToolset : IToolset, new()
    {
        private readonly IDeployment deployment;
        private TToolset toolset;

        public RemotingToolset(IDeployment deployment)
        {
            this.deployment = deployment ?? throw new ArgumentNullException(nameof(deployment));
        }

        public void Load(IDeployment deployment = null)
        {
            if (toolset == null)
            {
                toolset = new TToolset();
                toolset.Load(deployment ?? this.deployment);
            }
        }

        public byte[] Convert(IDocument document)
        {
            Load();
            return toolset.Convert(document);
        }
    }

    /// <summary>Renders HTML documents to PDF through the wkhtmltopdf program.</summary>
    public class PdfToolset : IToolset
    {
        /// <summary>Seconds a conversion may take before the program is stopped.</summary>
        public const int TimeoutSeconds = 120;

        public string Program { get; private set; }

        public void Load(IDeployment deployment = null)
        {
            if (Program != null)
            {
                return;
            }

            var local = deployment == null ? null : System.IO.Path.Combine(deployment.Path, "wkhtmltopdf");
            Program = local != null && File.Exists(local) ? local : "wkhtmltopdf";
        }

        public byte[] Convert(IDocument document)
        {
            Load();
            // The library's converter reads the global and page settings through members of
            // IDocument, so any document kind works there. This stub's IDocument is empty, so only
            // HtmlToPdfDocument is accepted and any other document throws ArgumentException.
            var doc = document as HtmlToPdfDocument ?? throw new ArgumentException("Only HTML-to-PDF documents are converted.", nameof(document));
            if (doc.Objects.Count == 0)
            {
                throw new ArgumentException("The document has no page object.", nameof(document));
            }

            var work = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "pechkin-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(work);
            try
            {
                var args = new List<string> { "--quiet" };
                AddGlobal(args, doc.GlobalSettings ?? new GlobalSettings());
                for (int i = 0; i < doc.Objects.Count; i++)
                {
                    AddObject(args, doc.Objects[i], work, i);
                }

                var output = System.IO.Path.Combine(work, "out.pdf");
                args.Add(output);
                Run(args);
                return File.ReadAllBytes(output);
            }
            finally
            {
                try { Directory.Delete(work, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
            }
        }

        private static void AddGlobal(List<string> args, GlobalSettings settings)
        {
            if (!string.IsNullOrEmpty(settings.DocumentTitle))
            {
                args.Add("--title");
                args.Add(settings.DocumentTitle);
            }

            var margins = settings.Margins ?? new MarginSettings();
            AddMargin(args, "--margin-top", margins.Top, margins.Unit);
            AddMargin(args, "--margin-bottom", margins.Bottom, margins.Unit);
            AddMargin(args, "--margin-left", margins.Left, margins.Unit);
            AddMargin(args, "--margin-right", margins.Right, margins.Unit);
            if (settings.PaperSize != null)
            {
                args.AddRange(new[] { "--page-width", settings.PaperSize.Width, "--page-height", settings.PaperSize.Height });
            }

            if (settings.DPI.HasValue)
            {
                args.Add("--dpi");
                args.Add(settings.DPI.Value.ToString(CultureInfo.InvariantCulture));
            }
        }

        private static void AddMargin(List<string> args, string option, double? value, Unit unit)
        {
            if (value.HasValue)
            {
                var suffix = unit == Unit.Centimeters ? "cm" : unit == Unit.Millimeters ? "mm" : "in";
                args.Add(option);
                args.Add(value.Value.ToString(CultureInfo.InvariantCulture) + suffix);
            }
        }

        private static void AddObject(List<string> args, ObjectSettings settings, string work, int index)
        {
            string input;
            if (settings.HtmlText != null)
            {
                input = System.IO.Path.Combine(work, "page" + index + ".html");
                File.WriteAllText(input, settings.HtmlText, Encoding.UTF8);
            }
            else if (!string.IsNullOrEmpty(settings.PageUrl))
            {
                input = settings.PageUrl;
            }
            else
            {
                throw new ArgumentException("A page object needs HTML text or a page address.");
            }

            args.Add("page");
            args.Add(input);
            AddSwitch(args, settings.ProduceLocalLinks, "--enable-internal-links", "--disable-internal-links");
            AddSwitch(args, settings.ProduceExternalLinks, "--enable-external-links", "--disable-external-links");
            AddSwitch(args, settings.ProduceForms, "--enable-forms", "--disable-forms");
            var web = settings.WebSettings ?? new WebSettings();
            AddSwitch(args, web.PrintBackground, "--background", "--no-background");
            AddSwitch(args, web.PrintMediaType, "--print-media-type", "--no-print-media-type");
            AddSwitch(args, web.EnableJavascript, "--enable-javascript", "--disable-javascript");
            foreach (var cookie in (settings.LoadSettings ?? new LoadSettings()).Cookies)
            {
                args.AddRange(new[] { "--cookie", cookie.Key, Uri.EscapeDataString(cookie.Value ?? string.Empty) });
            }
        }

        private static void AddSwitch(List<string> args, bool? value, string on, string off)
        {
            if (value.HasValue)
            {
                args.Add(value.Value ? on : off);
            }
        }

        private void Run(List<string> args)
        {
            var info = new ProcessStartInfo(Program, string.Join(" ", args.Select(Quote)))
            {
                UseShellExecute = false,
                RedirectStandardError = true,
                RedirectStandardOutput = true,
                CreateNoWindow = true
            };
            info.EnvironmentVariables["QT_QPA_PLATFORM"] = "offscreen";

            using (var process = Process.Start(info))
            {
                var stderr = process.StandardError.ReadToEndAsync();
                process.StandardOutput.ReadToEnd();
                if (!process.WaitForExit(TimeoutSeconds * 1000))
                {
                    try { process.Kill(); } catch (InvalidOperationException) { }
                    throw new TimeoutException("wkhtmltopdf did not finish in " + TimeoutSeconds + " seconds.");
                }

                process.WaitForExit();
                // Exit code 1 with a written file means some resources of the page failed to load; the
                // PDF is still there.
                if (process.ExitCode != 0 && !(process.ExitCode == 1 && File.Exists(args[args.Count - 1])))
                {
                    throw new InvalidOperationException("wkhtmltopdf failed (" + process.ExitCode + "): " + stderr.Result.Trim());
                }
            }
        }

        private static string Quote(string arg)
        {
            return "\"" + arg.Replace("\"", "\\\"") + "\"";
        }
    }
}

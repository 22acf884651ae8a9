/*
 * Holds one process-wide PDF converter from TuesPechkin, built at type initialization with a
 * deployment rooted at a bin folder under the application base directory.
 */
using System.IO;
using TuesPechkin;

namespace Albezo.BusinessServices.PDF
{
    public static class PdfEngineInitializerService
    {
        private static readonly string _staticDeploymentPath = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "bin");

        [System.CLSCompliant(false)]
        public static IConverter Converter = new ThreadSafeConverter(new RemotingToolset<PdfToolset>(new WinAnyCPUEmbeddedDeployment(new StaticDeployment(_staticDeploymentPath))));

        /// <summary>
        /// Creates that bin folder when it is absent; an existing folder is left as it is.
        /// </summary>
        public static void CreateDeploymentPath()
        {
            if (!Directory.Exists(_staticDeploymentPath))
            {
                Directory.CreateDirectory(_staticDeploymentPath);
            }
        }
    }
}

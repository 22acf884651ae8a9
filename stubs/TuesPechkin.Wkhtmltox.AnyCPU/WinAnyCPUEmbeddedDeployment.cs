// Stand-in for TuesPechkin.Wkhtmltox.AnyCPU's embedded deployment (the native library it would unpack is not
// served). Nothing is unpacked: the folder of the physical deployment is where PdfToolset first looks for the
// wkhtmltopdf program before PATH.
namespace TuesPechkin
{
    public class WinAnyCPUEmbeddedDeployment : IDeployment
    {
        private readonly IDeployment physical;

        public WinAnyCPUEmbeddedDeployment(IDeployment physical)
        {
            this.physical = physical ?? throw new System.ArgumentNullException(nameof(physical));
        }

        public string Path => physical.Path;
    }
}

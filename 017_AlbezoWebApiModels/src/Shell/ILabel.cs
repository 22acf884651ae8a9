/*
 * Label and tooltip text, each as a plain string alongside a LabelModel configuration.
 */
namespace Albezo.WebApi.Models.Shell
{
    public interface ILabel
    {
        string Label { get; set; }

        LabelModel LabelConfig { get; set; }

        string Tooltip { get; set; }

        LabelModel TooltipConfig { get; set; }
    }
}

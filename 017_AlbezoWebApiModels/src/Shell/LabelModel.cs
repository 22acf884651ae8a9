/*
 * Empty abstract base for the literal, content, format and definition label types.
 */
namespace Albezo.WebApi.Models.Shell
{
    public abstract class LabelModel
    {
    }
}

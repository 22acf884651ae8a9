/*
 * Anything acting as a card exposes its CardType here.
 */
namespace Albezo.WebApi.Models.Shell
{
    public interface ICard
    {
        CardType CardType { get; }
    }
}

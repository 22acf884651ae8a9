/*
 * Card layouts reported through ICard, numbered from List at 0 up to ListView at 4.
 */
namespace Albezo.WebApi.Models.Shell
{
    public enum CardType
    {
        List,
        Standard,
        Table,
        Summary,
        ListView
    }
}

/*
 * Generic contract giving an entity a settable Id of type T.
 */
namespace Albezo.BusinessServices.WebEntities
{
    public interface IEntity<T>
    {
        T Id { get; set; }
    }
}

namespace Albezo.BusinessServices.Repositories.EntityChanges
{
    using Albezo.WebApi.Models.EntityChanges;

    /// <summary>
    /// Entity Changes Repository
    /// </summary>
    public interface IEntityChangesRepository
    {
        /// <summary>
        /// Registers the listener.
        /// </summary>
        /// <param name="model">
        /// The model.
        /// </param>
        void RegisterListener(EntityChangesModel model);

        /// <summary>
        /// Unregisters the listener.
        /// </summary>
        /// <param name="model">
        /// The model.
        /// </param>
        void UnregisterListener(EntityChangesModel model);
    }
}

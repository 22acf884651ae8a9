/*
 * Request for a configurable-fields search. FieldChanges starts empty. [Required] rejects a null
 * collection but lets an empty one pass.
 */
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.ConfigurableFields
{
    public class SearchModel
    {
        public SearchModel()
        {
            FieldChanges = new List<FieldChangeModel>();
        }

        public string AdditionalId { get; set; }

        [Required]
        public ICollection<FieldChangeModel> FieldChanges { get; set; }

        public Guid? EntityId { get; set; }

        public string SearchFilter { get; set; }
    }
}

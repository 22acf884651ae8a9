/*
 * One change posted in a configurable-fields search. FieldId is mandatory under data annotations,
 * while Key and Value may be null.
 */
using System.ComponentModel.DataAnnotations;

namespace Albezo.WebApi.Models.ConfigurableFields
{
    public class FieldChangeModel : IFieldChange
    {
        [Required]
        public string FieldId { get; set; }

        public string Key { get; set; }

        public string Value { get; set; }
    }
}

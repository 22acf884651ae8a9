/*
 * A field's value held in typed slots. CodeValues starts as an empty list and can be replaced only
 * inside the class.
 */
namespace Albezo.WebApi.Models.ConfigurableFields
{
    public class FieldValueModel
    {
        public FieldValueModel()
        {
            CodeValues = new List<IdentityModel<Guid>>();
        }

        public IList<IdentityModel<Guid>> CodeValues { get; private set; }

        public DateTime? DateValue { get; set; }

        public decimal? NumericValue { get; set; }

        public string TextValue { get; set; }
    }
}

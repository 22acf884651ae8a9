/*
 * Describes one column in a saved demand view: its placement through Order, Width and Frozen,
 * grouping and sorting, visibility, data type, and the providers that feed its values.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Collections.Generic;

    public class DemandViewColumnModel : BaseModel
    {
        public string AliasName { get; set; }

        public bool DisplayOnGroupLevel { get; set; }

        public string Entity { get; set; }

        public string EntityLevel { get; set; }

        public bool Frozen { get; set; }

        public bool GroupBy { get; set; }

        public Guid Id { get; set; }

        public bool IsHidden { get; set; }

        public bool IsMultiValues { get; set; }

        public string DataType { get; set; }

        public string OperandCode { get; set; }

        public int Order { get; set; }

        public string OrderBy { get; set; }

        /// <summary>
        /// Has no initializer, so it is null until assigned.
        /// </summary>
        public IEnumerable<DemandViewColumnProviderModel> ColumnProviders { get; set; }

        public string Caption { get; set; }

        public int Width { get; set; }

        public bool IsUDF { get; set; }

        public string UDFItems { get; set; }

        /// <summary>
        /// Nullable here, unlike the non-nullable BillingOfficeId in ColumnDefinitionModel.
        /// </summary>
        public Guid? BillingOfficeId { get; set; }
    }
}

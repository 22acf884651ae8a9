namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// A data item of a saved dataset's query: its name as written and as made safe for a model,
    /// its label, data type and usage codes and its aggregate.
    /// </summary>
    public class DataSetDataItem
    {
        public string Aggregate { get; set; }

        public int DataType { get; set; }

        public int DataUsage { get; set; }

        public string Label { get; set; }

        public string Name { get; set; }

        public string SanitizedName { get; set; }
    }
}

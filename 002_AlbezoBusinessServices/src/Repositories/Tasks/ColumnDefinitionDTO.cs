namespace Albezo.BusinessServices.Repositories.Tasks
{
    /// <summary>
    /// A worksheet column from TblColumnDefinition, read by the column definition queries of the
    /// task and assignment temp-db repositories. ColumnType is the SQL type name ("bit", "int",
    /// "nvarchar", ...); a controlled (4) or master/sub controlled (5) lookup keeps its ids in
    /// KeyColumnName.
    /// </summary>
    internal class ColumnDefinitionDTO
    {
        public string ColumnName { get; set; }
        public string ColumnType { get; set; }
        public short ControlType { get; set; }
        public string KeyColumnName { get; set; }
    }
}

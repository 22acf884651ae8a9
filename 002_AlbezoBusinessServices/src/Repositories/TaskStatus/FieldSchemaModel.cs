namespace Albezo.BusinessServices.Repositories.TaskStatus
{
    /// <summary>
    /// How a task status field is shown: whether it is mandatory, read-only and visible.
    /// </summary>
    public class FieldSchemaModel
    {
        public string Name { get; set; }
        public bool Mandatory { get; set; }
        public bool ReadOnly { get; set; }
        public bool Visible { get; set; }
    }
}

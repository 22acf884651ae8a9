/*
 * Row shape for custom-field metadata, filled by Dapper by column name.
 */
namespace Albezo.BusinessServices.KnowledgeManagement
{
    public class KmCustomFieldMetadata
    {
        public string Caption { get; set; }

        public bool Disabled { get; set; }

        public string Id { get; set; }
    }
}

/*
 * Carries one task error as a type string and a description.
 */
using Albezo.WebApi.Models.Error;
namespace Albezo.WebApi.Models.Task
{
    public class TaskErrorModel : BaseModel
    {
        public string Type { get; set; }
        public string Description { get; set; }
    }
}

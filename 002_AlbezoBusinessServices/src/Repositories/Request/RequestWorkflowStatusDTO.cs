/*
 * Holds the status id and name that GetRequestWorkflowStatusAsync reads for one request.
 */
namespace Albezo.BusinessServices.Repositories.Request
{
    public class RequestWorkflowStatusDTO
    {
        public string StatusId { get; set; }

        public string StatusName { get; set; }
    }
}

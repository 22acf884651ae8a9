/*
 * Batches time approval entries with one shared reject reason; the list starts empty but can be
 * replaced.
 */
using System.Collections.Generic;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeApprovalsModel : BaseModel
    {
        public TimeApprovalsModel()
        {
            TimeApproval = new List<TimeApprovalModel>();
        }
        public string RejectReason { get; set; }
        public IList<TimeApprovalModel> TimeApproval { get; set; }
    }
}

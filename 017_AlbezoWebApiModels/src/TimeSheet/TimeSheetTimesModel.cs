/*
 * Wraps a TimeModel; the constructor creates it, so Times starts non-null.
 */
namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeSheetTimesModel : BaseModel
    {
        public TimeSheetTimesModel()
        {
            Times = new TimeModel();
        }
        public TimeModel Times { get; set; }
    }
}

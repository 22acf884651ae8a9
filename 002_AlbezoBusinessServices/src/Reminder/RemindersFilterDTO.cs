/*
 * Carries the category switches that GetReminders copies into command flags; passing no filter
 * enables every category, and Workflow feeds the WF flag.
 */
namespace Albezo.BusinessServices.Reminder
{
    public class RemindersFilterDTO
    {
        public bool Expense { get; set; }
        public bool Invoice { get; set; }
        public bool Knowledge { get; set; }
        public bool Other { get; set; }
        public bool Request { get; set; }
        public bool Task { get; set; }
        public bool Time { get; set; }
        public bool Workflow { get; set; }
    }
}

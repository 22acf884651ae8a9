namespace Albezo.BusinessServices.Repositories.Timesheet
{
    /// <summary>
    /// Outcome of a timesheet copy: the @Results and @UpdateTaskToolTip outputs of the copy
    /// procedure (Results 0 means the copy ran).
    /// </summary>
    public class TimesheetCommandOutputDTO
    {
        public int Results { get; set; }
        public string UpdateTaskToolTip { get; set; }
        public bool Succeeded => Results == 0;
    }
}

namespace Albezo.BusinessServices.Repositories.Project
{
    /// <summary>
    /// Holds the values used to turn effort into full-time-equivalent figures for a project.
    /// </summary>
    public class ProjectDataForConversionToFTEDTO
    {
        /// <summary>
        /// Conversion factor to get a days worth of FTE.
        /// </summary>
        public decimal ConversionToDay { get; set; }

        /// <summary>
        /// Number of working days in project calendar.
        /// </summary>
        public long NumberOfWorkingDays { get; set; }
    }
}

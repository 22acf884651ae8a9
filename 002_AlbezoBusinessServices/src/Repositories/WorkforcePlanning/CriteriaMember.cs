/*
 * Plain data holder pairing a resource identifier with its daily capacity.
 */
namespace Albezo.BusinessServices.Repositories.WorkforcePlanning

{
    public class CriteriaMember
    {
        public System.Guid ResourceId {get;set;}
        /// <summary>
        /// Starts at 8 unless a caller assigns another value.
        /// </summary>
        public decimal DailyCapacity { get; set; } = 8M;
    }
}

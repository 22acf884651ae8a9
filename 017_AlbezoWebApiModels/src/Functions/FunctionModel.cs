using System;
namespace Albezo.WebApi.Models.Functions
{
    /// <summary>
    /// Represents Function that can be used in criteria.
    /// </summary>
    public class FunctionModel : BaseModel
    {
        /// <summary>
        /// Getter and setter of Function Id
        /// </summary>
        public Guid Id { get; set; }
        /// <summary>
        /// Getter and Setter of CreatedBy.
        /// </summary>
        public IdentityModel<Guid> CreatedBy { get; set; }
        /// <summary>
        /// Getter and Setter of CreatedOn.
        /// </summary>
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// Getter and Setter of Name.
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Getter and Setter of Description.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// Getter and Setter of UpdatedBy.
        /// </summary>
        public IdentityModel<Guid?> UpdatedBy { get; set; }
        /// <summary>
        /// Getter and Setter of UpdatedOn.
        /// </summary>
        public DateTime? UpdatedOn { get; set; }
    }
}

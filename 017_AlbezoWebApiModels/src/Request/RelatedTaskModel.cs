namespace Albezo.WebApi.Models.Request
{
    #region NameSpace(s) Referenced
    using System;
    #endregion NameSpace(s) Referenced

    /// <summary>
    ///  Related Task Model.
    /// </summary>
    public class RelatedTaskModel : BaseModel
    {
        /// <summary>
        /// Get/Set Manager.
        /// </summary>
        public IdentityModel<Guid> Manager { get; set; }

        /// <summary>
        /// Get/Set PlannedFinish.
        /// </summary>
        public DateTime PlannedFinish { get; set; }

        /// <summary>
        /// Get/Set PlannedHours.
        /// </summary>
        public decimal PlannedHours { get; set; }

        /// <summary>
        /// Get/Set PlannedStart.
        /// </summary>
        public DateTime PlannedStart { get; set; }

        /// <summary>
        /// Get/Set Project.
        /// </summary>
        public IdentityModel<Guid> Project { get; set; }

        /// <summary>
        /// Get/Set Task.
        /// </summary>
        public IdentityModel<Guid> Task { get; set; }
    }
}

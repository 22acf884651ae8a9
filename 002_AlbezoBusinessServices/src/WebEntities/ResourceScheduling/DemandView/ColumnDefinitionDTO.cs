namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView
{
    using System;

    /// <summary>
    /// Definition for select custom colums 
    /// </summary>
    public class ColumnDefinitionDTO
    {
        /// <summary>
        /// Gets or sets the Entity e.g: item, demand, schedule, project, sow, process, SOW Item, project task
        /// </summary>
        public string Entity { get; set; }

        /// <summary>
        /// Gets or sets the AliasName for column name e.g: Project_ActualCost
        /// </summary>
        public string AliasName { get; set; }

        /// <summary>
        /// Gets or sets the display caption e.g: Project Actual Cost
        /// </summary>
        public string Caption { get; set; }

        /// <summary>
        /// Gets or sets the Data type e.g:  int, string, bit, date time, number
        /// </summary>
        public string DataType { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether is multi values field, 
        /// like project group, multi select, project functional role, workgroup
        /// </summary>
        public bool IsMultiValues { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether unique
        /// </summary>
        public bool IsUnique { get; set; }

        /// <summary>
        /// Gets or sets target alias name for codes table
        /// </summary>
        public string TargetAliasNames { get; set; }

        /// <summary>
        /// Gets or sets billing office guid which is required for workgroup, multi select & multi select extended
        /// </summary>
        public Guid BillingOfficeId { get; set; }
    }
}

using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.Expenses
{
    /// <summary>
    /// Represents a dto of expense tree
    /// </summary>
    public class ExpenseTreeDTO
    {
        /// <summary>
        /// Gets or sets the all locations.
        /// </summary>
        /// <value>
        /// The all locations.
        /// </value>
        public Boolean AllLocations { get; set; }

        /// <summary>
        /// Gets or sets the allow expense override.
        /// </summary>
        /// <value>
        /// The allow expense override.
        /// </value>
        public Boolean AllowExpenseOveride { get; set; }

        /// <summary>
        /// Gets or sets the allow location override.
        /// </summary>
        /// <value>
        /// The allow location override.
        /// </value>
        public Boolean AllowLocationOverride { get; set; }

        /// <summary>
        /// Gets or sets the allow non project locations.
        /// </summary>
        /// <value>
        /// The allow non project locations.
        /// </value>
        public Boolean AllowNonProjectLocations { get; set; }

        /// <summary>
        /// Gets or sets the all work codes.
        /// </summary>
        /// <value>
        /// The all work codes.
        /// </value>
        public Boolean AllWorkCodes { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="ExpenseTreeDTO"/> is billable.
        /// </summary>
        /// <value>
        ///   <c>true</c> if billable; otherwise, <c>false</c>.
        /// </value>
        public Boolean Billable { get; set; }

        /// <summary>
        /// Gets or sets the customer identifier.
        /// </summary>
        /// <value>
        /// The customer identifier.
        /// </value>
        public Guid CustomerId { get; set; }

        /// <summary>
        /// Gets or sets the name of the customer.
        /// </summary>
        /// <value>
        /// The name of the customer.
        /// </value>
        public string CustomerName { get; set; }

        /// <summary>
        /// Gets or sets the engagement identifier.
        /// </summary>
        /// <value>
        /// The engagement identifier.
        /// </value>
        public Guid EngagementId { get; set; }

        /// <summary>
        /// Gets or sets the name of the engagement.
        /// </summary>
        /// <value>
        /// The name of the engagement.
        /// </value>
        public string EngagementName { get; set; }

        /// <summary>
        /// Gets or sets the fed audit.
        /// </summary>
        /// <value>
        /// The fed audit.
        /// </value>
        public Boolean FedAudit { get; set; }

        /// <summary>
        /// Gets or sets the project identifier.
        /// </summary>
        /// <value>
        /// The project identifier.
        /// </value>
        public Guid ProjectId { get; set; }

        /// <summary>
        /// Gets or sets the name of the project.
        /// </summary>
        /// <value>
        /// The name of the project.
        /// </value>
        public string ProjectName { get; set; }

        /// <summary>
        /// Gets or sets the work code category identifier.
        /// </summary>
        /// <value>
        /// The work code category identifier.
        /// </value>
        public Guid WorkCodeCategoryId { get; set; }

        /// <summary>
        /// Gets or sets the name of the work code category.
        /// </summary>
        /// <value>
        /// The name of the work code category.
        /// </value>
        public string WorkCodeCategoryName { get; set; }

        /// <summary>
        /// Gets or sets the work code identifier.
        /// </summary>
        /// <value>
        /// The work code identifier.
        /// </value>
        public Guid WorkCodeId { get; set; }
        /// <summary>
        /// Gets or sets the name of the work code.
        /// </summary>
        /// <value>
        /// The name of the work code.
        /// </value>
        public string WorkCodeName { get; set; }

        /// <summary>
        /// Gets or sets the work location group identifier.
        /// </summary>
        /// <value>
        /// The work location group identifier.
        /// </value>
        public Guid WorkLocationGroupId { get; set; }

        /// <summary>
        /// Gets or sets the name of the work location group.
        /// </summary>
        /// <value>
        /// The name of the work location group.
        /// </value>
        public string WorkLocationGroupName { get; set; }

        /// <summary>
        /// Gets or sets the work location identifier.
        /// </summary>
        /// <value>
        /// The work location identifier.
        /// </value>
        public Guid WorkLocationId { get; set; }

        /// <summary>
        /// Gets or sets the name of the work location.
        /// </summary>
        /// <value>
        /// The name of the work location.
        /// </value>
        public string WorkLocationName { get; set; }
    }

    /// <summary>
    /// Expenses tree entity
    /// </summary>
    public class ExpenseTreeEntity
    {
        /// <summary>
        /// ExpenseTree has an internal setter, so code outside this assembly cannot replace the
        /// list, only change its contents. Starting with an empty list means it is never null after
        /// construction.
        /// </summary>
        public ExpenseTreeEntity()
        {
            // An entity with no rows keeps this empty list, so callers see zero items instead of
            // null.
            ExpenseTree = new List<ExpenseTreeDTO>();
        }
        /// <summary>
        /// Gets or sets the expense tree.
        /// </summary>
        /// <value>
        /// The expense tree.
        /// </value>
        public IList<ExpenseTreeDTO> ExpenseTree { get; internal set; }
    }
}

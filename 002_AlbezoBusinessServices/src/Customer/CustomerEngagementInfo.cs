using System;
using System.Linq;

using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.Enumerations;
using System.Security.Principal;

namespace Albezo.BusinessServices.Customer
{
    /// <summary>
    /// A read-only class providing access to customer/engagement information.
    /// </summary>
    [Serializable()]
    public class CustomerEngagementInfo : CPReadOnlyBase<CustomerEngagementInfo>
    {
        /// <summary>
        /// Register the Customer property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerProperty = RegisterProperty<IdentityField<Guid>>(p => p.Customer);
        /// <summary>
        /// A read-only IdentityField of as unique identifier of type Guid for the Customer.
        /// </summary>
        public IdentityField<Guid> Customer
        {
            get
            {
                return GetProperty(CustomerProperty);
            }
        }

        /// <summary>
        /// Register the Engagement property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> EngagementProperty = RegisterProperty<IdentityField<Guid>>(p => p.Engagement);
        /// <summary>
        /// A read-only IdentityField of as unique identifier of type Guid for the Engagement.
        /// </summary>
        public IdentityField<Guid> Engagement
        {
            get
            {
                return GetProperty(EngagementProperty);
            }
        }

        /// <summary>
        /// Register the Manager property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ManagerProperty = RegisterProperty<IdentityField<Guid>>(p => p.Manager);
        /// <summary>
        /// A read-only IdentityField of as unique identifier of type Guid for the Manager.
        /// </summary>
        public IdentityField<Guid> Manager
        {
            get
            {
                return GetProperty(ManagerProperty);
            }
        }

        /// <summary>
        /// Register the HelpDesk property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> HelpDeskProperty = RegisterProperty<IdentityField<Guid>>(p => p.HelpDesk);
        /// <summary>
        /// A read-only IdentityField of as unique identifier of type Guid for the HelpDesk.
        /// </summary>
        public IdentityField<Guid> HelpDesk
        {
            get
            {
                return GetProperty(HelpDeskProperty);
            }
        }

        /// <summary>
        /// Register the EngagementStatus property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> EngagementStatusProperty = RegisterProperty<IdentityField<string>>(p => p.EngagementStatus);
        /// <summary>
        /// A read-only IdentityField of as unique identifier of type string for the EngagementStatus.
        /// </summary>
        public IdentityField<string> EngagementStatus
        {
            get
            {
                return GetProperty(EngagementStatusProperty);
            }
        }

        /// <summary>
        /// Register the availableToUser property.
        /// </summary>
        public static readonly PropertyInfo<bool> AvailableToUserProperty = RegisterProperty<bool>(p => p.availableToUser);
        /// <summary>
        /// A read-only bool indicating whether or not the user has access or not.
        /// </summary>
        public bool availableToUser
        {
            get
            {
                return GetProperty(AvailableToUserProperty);
            }
        }

        /// <summary>
        /// Register the CreatedOn property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// A read-only SmartDate indicating when the engagement was created.
        /// </summary>
        public SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
        }

        /// <summary>
        /// Register the UpdatedOn property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate?> UpdatedOnProperty = RegisterProperty<SmartDate?>(p => p.UpdatedOn);
        /// <summary>
        /// A read-only SmartDate indicating when the engagement was last updated.
        /// </summary>
        public SmartDate? UpdatedOn
        {
            get
            {
                return GetProperty(UpdatedOnProperty);
            }
        }

        #region Factory Methods
        /// <summary>
        /// This reads the current row of a reader the caller owns and advances.
        /// </summary>
        internal static CustomerEngagementInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<CustomerEngagementInfo>(reader);
        }

        public CustomerEngagementInfo()
        {
        }

        #endregion

        #region Child Data Access

        /// <summary>
        /// Loads the CustomerEngagementInfo object with values from the CPSafeDataReader.
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The third column names the alternate value of each identity field. Customer,
            // engagement and manager each carry one, while the help desk has none.
            LoadProperty(CustomerProperty, reader.GetIdentityField("customerId", "customerName", "cusalt"));
            LoadProperty(EngagementProperty, reader.GetIdentityField("engagementId", "Name", "engalt"));
            LoadProperty(ManagerProperty, reader.GetIdentityField("resourceId", "Manager", "mgralt"));
            LoadProperty(HelpDeskProperty, reader.GetIdentityField("HelpDeskId", "HelpDesk"));
            // Status is loaded as a code field from Code and Status, so EngagementStatus holds a
            // string key rather than a Guid.
            LoadProperty(EngagementStatusProperty, reader.GetCodeField("Code", "Status"));
            // The stored procedure supplies availableToUser for each row. Unlike contacts, rows
            // the user cannot access may still be returned, carrying false here.
            LoadProperty(AvailableToUserProperty, reader.GetBoolean("availableToUser"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // UpdatedOn is a nullable SmartDate. Whether a NULL column becomes null or an empty
            // SmartDate depends on GetSmartDate.
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
        }
        # endregion
    }
}

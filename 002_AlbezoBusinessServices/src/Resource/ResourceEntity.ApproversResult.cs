/*
 * Defines the constructor of the nested approvers result type, which stores a time approver's and
 * an expense approver's identifier, name and alternate name on the instance.
 */
using System;
using System.Data.Common;
using System.Transactions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Csla;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.SqlServer.Server;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Resource entity class definition file
    /// </summary>
    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata
    {
        #region Nested Classes
        public partial class DeafaultApproversResult
        {
            /// <summary>
            /// Arguments form two groups with the same types, time approver first and expense
            /// approver second, each ordered as id, name, alternate name; swapping the groups
            /// compiles without error but stores values under the wrong approver.
            /// </summary>
            public DeafaultApproversResult(Guid taId, string taName, string taAltName, Guid expId,
                string expName, string expAltName)
            {
                this.timeApproverId = taId;
                this.timeApproverName = taName;
                this.timeApproverAltName = taAltName;
                // The values are assigned as given, with no check for null names or an empty id.
                this.expenseApproverId = expId;
                this.expenseApproverName = expName;
                this.expenseApproverAltName = expAltName;
            }
        }
        #endregion
    }
}

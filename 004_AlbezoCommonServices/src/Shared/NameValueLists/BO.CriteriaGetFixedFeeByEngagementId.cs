/*
 * Wraps the engagement id passed to GetFixedFeeByEngagementId. The data portal matches this
 * criteria type to the fetch that returns the engagement's undeleted ScheduleItem '0' rows,
 * ordered by billing date.
 */
using System;

using Csla;

using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public partial class EngagementsFixedFeeNameValueList
    {
        [Serializable()]
        protected internal class CriteriaGetFixedFeeByEngagementId : CPCriteriaBase<CriteriaGetFixedFeeByEngagementId>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> EngagementIdProperty =
                RegisterProperty<Guid>(c => c.EngagementId);

            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            #endregion

            internal CriteriaGetFixedFeeByEngagementId() { }

            /// <summary>
            /// The id is later bound as a Guid SQL parameter, so it is never placed into the query
            /// text. The parameterless constructor leaves it at the Guid default.
            /// </summary>
            internal CriteriaGetFixedFeeByEngagementId(Guid EngagementId)
            {
                this.EngagementId = EngagementId;
            }
        }
    }
}

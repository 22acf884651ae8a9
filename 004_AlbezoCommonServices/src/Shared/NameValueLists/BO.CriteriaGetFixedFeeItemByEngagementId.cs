/*
 * Wraps an engagement id for GetFixedFeeItemByEngagementId. Its type alone separates it from the
 * other engagement criteria with the same single Guid field, and that type routes the data portal
 * to the ScheduleItem '1' fetch.
 */
using System;

using Csla;

using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public partial class EngagementsFixedFeeNameValueList
    {
        [Serializable()]
        protected internal class CriteriaGetFixedFeeItemByEngagementId : CPCriteriaBase<CriteriaGetFixedFeeItemByEngagementId>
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

            internal CriteriaGetFixedFeeItemByEngagementId() { }

            /// <summary>
            /// Each factory call creates a new criteria object, and nothing here changes the id
            /// afterwards.
            /// </summary>
            internal CriteriaGetFixedFeeItemByEngagementId(Guid EngagementId)
            {
                this.EngagementId = EngagementId;
            }
        }
    }
}

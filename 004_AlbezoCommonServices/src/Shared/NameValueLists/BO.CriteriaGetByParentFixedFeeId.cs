/*
 * Carries one Guid, the parent schedule row id, from GetByParentFixedFeeId to the data portal. The
 * data portal picks the DataPortal_Fetch overload by the criteria's type, so this type, not its
 * contents, selects the query that lists rows under that parent.
 */
using System;

using Csla;

using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public partial class EngagementsFixedFeeNameValueList
    {
        /// <summary>
        /// Marked Serializable so the data portal can carry the criteria across a process boundary
        /// when it runs remotely.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetByParentFixedFeeId : CPCriteriaBase<CriteriaGetByParentFixedFeeId>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> FixedFeeIdProperty =
                RegisterProperty<Guid>(c => c.FixedFeeId);

            internal Guid FixedFeeId
            {
                get { return ReadProperty<Guid>(FixedFeeIdProperty); }
                set { LoadProperty<Guid>(FixedFeeIdProperty, value); }
            }

            #endregion

            internal CriteriaGetByParentFixedFeeId() { }

            /// <summary>
            /// The id is written through LoadProperty. The parameterless constructor leaves it at
            /// the Guid default.
            /// </summary>
            internal CriteriaGetByParentFixedFeeId(Guid FixedFeeId)
            {
                this.FixedFeeId = FixedFeeId;
            }
        }
    }
}

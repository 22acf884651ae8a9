/*
 * Carries a fixedfeeid and a Type string for GetFixedFeeById, and routes the data portal to the
 * fetch that joins in engagement, customer, resource and GL code names. The fetch compares Type
 * with "ffi" after lowering its case. A match both adds the computed HasUsed column and restricts
 * the result to ScheduleItem '1' rows.
 */
using System;

using Csla;

using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public partial class EngagementsFixedFeeNameValueList
    {
        [Serializable()]
        protected internal class CriteriaGetFixedFeeById : CPCriteriaBase<CriteriaGetFixedFeeById>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> FixedFeeIdProperty =
                RegisterProperty<Guid>(c => c.FixedFeeId);

            internal Guid FixedFeeId
            {
                get { return ReadProperty<Guid>(FixedFeeIdProperty); }
                set { LoadProperty<Guid>(FixedFeeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> TypeProperty =
                RegisterProperty<string>(c => c.Type);

            internal string Type
            {
                get { return ReadProperty<string>(TypeProperty); }
                set { LoadProperty<string>(TypeProperty, value); }
            }

            #endregion

            internal CriteriaGetFixedFeeById() { }

            /// <summary>
            /// Type is stored exactly as given. A null is accepted here, but the fetch throws when
            /// it calls ToString on it.
            /// </summary>
            internal CriteriaGetFixedFeeById(Guid FixedFeeId, string Type)
            {
                this.FixedFeeId = FixedFeeId;
                this.Type = Type;
            }
        }
    }
}

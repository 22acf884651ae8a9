/*
 * Holds the row limit for GetFixedFeeList. The fetch adds a TOP clause and its parameter only when
 * MaxRecords is above zero, so zero or a negative value loads every matching row.
 */
using System;

using Csla;

using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public partial class EngagementsFixedFeeNameValueList
    {
        [Serializable()]
        protected internal class CriteriaGetFixedFeeList : CPCriteriaBase<CriteriaGetFixedFeeList>
        {
            #region Properties

            public static readonly PropertyInfo<int> MaxRecordsProperty =
                RegisterProperty<int>(c => c.MaxRecords);

            internal int MaxRecords
            {
                get { return ReadProperty<int>(MaxRecordsProperty); }
                set { LoadProperty<int>(MaxRecordsProperty, value); }
            }

            #endregion

            internal CriteriaGetFixedFeeList() { }

            /// <summary>
            /// Example: 100 limits the list to the first 100 rows in engagement-name order.
            /// </summary>
            internal CriteriaGetFixedFeeList(int maxRecords)
            {
                this.MaxRecords = maxRecords;
            }
        }
    }
}

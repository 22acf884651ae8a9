/*
 * Holds one read-only row of an opportunity's budget worksheet, filled from the current row of a
 * CPSafeDataReader. A caller positions the reader and calls GetItem. GetItem goes through
 * DataPortal.FetchChild to Child_Fetch and then to Fetch, which copies each column into a
 * registered property with LoadProperty. The public properties have getters only, so outside code
 * cannot change the values after the fetch. Type, StartDate and EndDate are loaded only when their
 * column text parses; otherwise they keep their defaults.
 */
using System;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Opportunity
{
    [Serializable]
    public class WrkBudgetInfo : CPReadOnlyBase<WrkBudgetInfo>
    {
        /// <summary>
        /// Every value follows the same pattern: a static PropertyInfo registered against the
        /// property, and a getter that reads through GetProperty. Values are written only by
        /// LoadProperty in Fetch.
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
        public Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
        }

        public static readonly PropertyInfo<string> TitleProperty = RegisterProperty<string>(c => c.Title);
        public string Title
        {
            get { return GetProperty(TitleProperty); }
        }

        public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
        public Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
        }

        public static readonly PropertyInfo<Guid> FiscalYearIdProperty = RegisterProperty<Guid>(c => c.FiscalYearId);
        public Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
        }

        /// <summary>
        /// The Guid inside is nullable, so a row may carry no fiscal period.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> FiscalPeriodIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.FiscalPeriodId);
        public IdentityField<Guid?> FiscalPeriodId
        {
            get { return GetProperty(FiscalPeriodIdProperty); }
        }

        public static readonly PropertyInfo<int> TypeProperty = RegisterProperty<int>(c => c.Type);
        public int Type
        {
            get { return GetProperty(TypeProperty); }
        }

        public static readonly PropertyInfo<decimal> TotalQuantityProperty = RegisterProperty<decimal>(c => c.TotalQuantity);
        public decimal TotalQuantity
        {
            get { return GetProperty(TotalQuantityProperty); }
        }

        public static readonly PropertyInfo<decimal> TotalBillingAmtProperty = RegisterProperty<decimal>(c => c.TotalBillingAmt);
        public decimal TotalBillingAmt
        {
            get { return GetProperty(TotalBillingAmtProperty); }
        }

        public static readonly PropertyInfo<decimal> TotalCostAmtProperty = RegisterProperty<decimal>(c => c.TotalCostAmt);
        public decimal TotalCostAmt
        {
            get { return GetProperty(TotalCostAmtProperty); }
        }

        public static readonly PropertyInfo<decimal> TotalMarginProperty = RegisterProperty<decimal>(c => c.TotalMargin);
        public decimal TotalMargin
        {
            get { return GetProperty(TotalMarginProperty); }
        }

        /// <summary>
        /// The hid-prefixed totals come from their own columns of the same row and are loaded
        /// independently of the unprefixed totals, so the two sets can hold different numbers.
        /// </summary>
        public static readonly PropertyInfo<decimal> hidTotalQuantityProperty = RegisterProperty<decimal>(c => c.hidTotalQuantity);
        public decimal hidTotalQuantity
        {
            get { return GetProperty(hidTotalQuantityProperty); }
        }

        public static readonly PropertyInfo<decimal> hidTotalBillingAmtProperty = RegisterProperty<decimal>(c => c.hidTotalBillingAmt);
        public decimal hidTotalBillingAmt
        {
            get { return GetProperty(hidTotalBillingAmtProperty); }
        }

        public static readonly PropertyInfo<decimal> hidTotalCostAmtProperty = RegisterProperty<decimal>(c => c.hidTotalCostAmt);
        public decimal hidTotalCostAmt
        {
            get { return GetProperty(hidTotalCostAmtProperty); }
        }

        public static readonly PropertyInfo<decimal> hidTotalMarginProperty = RegisterProperty<decimal>(c => c.hidTotalMargin);
        public decimal hidTotalMargin
        {
            get { return GetProperty(hidTotalMarginProperty); }
        }

        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
        public SmartDate StartDate
        {
            get { return GetProperty(StartDateProperty); }
        }

        public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
        public SmartDate EndDate
        {
            get { return GetProperty(EndDateProperty); }
        }

        public static readonly PropertyInfo<decimal> TotalEstimatedTimeDisplayProperty = RegisterProperty<decimal>(c => c.TotalEstimatedTimeDisplay);
        public decimal TotalEstimatedTimeDisplay
        {
            get { return GetProperty(TotalEstimatedTimeDisplayProperty); }
        }

        public static readonly PropertyInfo<decimal> hidTotalEstimatedTimeDisplayProperty = RegisterProperty<decimal>(c => c.hidTotalEstimatedTimeDisplay);
        public decimal hidTotalEstimatedTimeDisplay
        {
            get { return GetProperty(hidTotalEstimatedTimeDisplayProperty); }
        }

        public static readonly PropertyInfo<string> FiscalPeriodItemTypeProperty = RegisterProperty<string>(c => c.FiscalPeriodItemType);
        public string FiscalPeriodItemType
        {
            get { return GetProperty(FiscalPeriodItemTypeProperty); }
        }


         #region Factory methods

        /// <summary>
        /// Does not advance the reader: the caller must already have called Read, so the reader
        /// sits on the row to load. FetchChild routes the call to Child_Fetch below.
        /// </summary>
        internal static WrkBudgetInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkBudgetInfo>(reader);
        }

        #endregion

        #region Data access

        /// <summary>
        /// DataPortal.FetchChild calls this when GetItem runs; it only delegates to Fetch.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        /// <summary>
        /// Columns are looked up by the literal names below, so these strings have to match the
        /// column names in the result set.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
            LoadProperty(TitleProperty, reader.GetString("Title"));
            LoadProperty(FPBillingOfficeIdProperty, reader.GetGuid("FPBillingOfficeId"));
            LoadProperty(FiscalYearIdProperty, reader.GetGuid("FiscalYearId"));
            // Passes both the FiscalPeriodId and Period column names to build one nullable
            // identity field.
            LoadProperty(FiscalPeriodIdProperty, reader.GetNullableIdentityField("FiscalPeriodId", "Period"));

            // Type is read as raw value text and then parsed. Text "12" loads 12, while
            // non-integer or empty text skips LoadProperty, so Type keeps its default.
            int iType = 0;
            if (int.TryParse(reader.GetValue("Type").ToString(), out iType))
            {
                LoadProperty(TypeProperty, iType);
            }
            
            LoadProperty(TotalQuantityProperty, reader.GetDecimal("TotalQuantity"));
            LoadProperty(TotalBillingAmtProperty, reader.GetDecimal("TotalBillingAmt"));
            LoadProperty(TotalCostAmtProperty, reader.GetDecimal("TotalCostAmt"));
            LoadProperty(TotalMarginProperty, reader.GetDecimal("TotalMargin"));
            LoadProperty(hidTotalQuantityProperty, reader.GetDecimal("hidTotalQuantity"));
            LoadProperty(hidTotalBillingAmtProperty, reader.GetDecimal("hidTotalBillingAmt"));
            LoadProperty(hidTotalCostAmtProperty, reader.GetDecimal("hidTotalCostAmt"));
            LoadProperty(hidTotalMarginProperty, reader.GetDecimal("hidTotalMargin"));
            LoadProperty(TotalEstimatedTimeDisplayProperty, reader.GetDecimal("TotalEstimatedTimeDisplay"));
            LoadProperty(hidTotalEstimatedTimeDisplayProperty, reader.GetDecimal("hidTotalEstimatedTimeDisplay"));

            LoadProperty(FiscalPeriodItemTypeProperty, reader.GetString("FiscalPeriodItemType"));

            // One SmartDate variable is reused for both dates, starting from
            // SmartDate.EmptyValue.MinDate. Each date is stored only when its own parse succeeds,
            // so a failed parse never writes into that property.
            SmartDate smartDate = new SmartDate(SmartDate.EmptyValue.MinDate);
            if (SmartDate.TryParse(reader.GetValue("startdate").ToString(), ref smartDate))
            {
                LoadProperty(StartDateProperty, smartDate);
            }
            // EndDate is parsed on its own, so a row can load a start date without an end date or
            // the reverse.
            if (SmartDate.TryParse(reader.GetValue("enddate").ToString(), ref smartDate))
            {
                LoadProperty(EndDateProperty, smartDate);
            }
        }        

        #endregion
    }
}

/*
 * Loads the fiscal periods for an opportunity, billing office and resource from the
 * Opp_GetFiscalPeriods stored procedure into a read-only list keyed by fiscal period id. GetList
 * wraps its four arguments in a criteria object and hands it to the CSLA data portal, which calls
 * DataPortal_Fetch. Each returned row becomes a Result carrying the fiscal year and period ids, a
 * name, start and end dates, and a display flag. The list is unlocked, and its change events are
 * suppressed, only while rows are being added, then locked again.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class OpportunityFiscalPeriodNameValueList : CPNameValueListBase<Guid, OpportunityFiscalPeriodNameValueList.Result>
    {      
        /// <summary>
        /// AllFiscalPeriods is passed unchanged to the stored procedure as a boolean. Which periods
        /// it includes or leaves out is decided inside the procedure, not here.
        /// </summary>
        public static OpportunityFiscalPeriodNameValueList GetList(Guid OpportunityId, Guid BillingOfficeId, Guid ResourceId, bool AllFiscalPeriods)
        {
            var criteria = new CriteriaGetFiscalPeriod(OpportunityId, BillingOfficeId, ResourceId, AllFiscalPeriods);
            return DataPortal.Fetch<OpportunityFiscalPeriodNameValueList>(criteria);
        }

        /// <summary>
        /// Called by the data portal. The list must be made writable before Add, and read-only mode
        /// and change events are restored only after every row is in. An exception while reading
        /// skips that restore.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFiscalPeriod criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();

            // The parameter names below must match the stored procedure's declared parameters,
            // because each value is bound by name.
            using (var dbCommand = CPUtilities.GetStoredProcCommand(db, "Opp_GetFiscalPeriods"))
            {
                db.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(dbCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
                db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(dbCommand, "@AllFiscalPeriods", DbType.Boolean, criteria.AllFiscalPeriods);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The key is FiscalPeriodId. The columns FYName, SDate and ENDate map to
                        // Name, FStartDate and FEndDate. Every loaded entry gets FDisplay set to
                        // true, whatever the row holds.
                        this.Add(new NameValuePair(reader.GetGuid("FiscalPeriodId"),
                                                     new Result(reader.GetGuid("FiscalYearId"),
                                                                reader.GetGuid("FiscalPeriodId"),
                                                                reader.GetString("FYName"),
                                                                reader.GetSmartDate("SDate"),
                                                                reader.GetSmartDate("ENDate"),
                                                                true)));
                    }
                }
            }
            // Locks the list again so callers cannot add or remove entries, then re-enables change
            // notifications for bound consumers.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        
        #region Criteria

        /// <summary>
        /// Carries the opportunity, billing office, resource and all-periods flag through the data
        /// portal. The property values are read and written with ReadProperty and LoadProperty,
        /// which skip authorization checks.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetFiscalPeriod : CPCriteriaBase<CriteriaGetFiscalPeriod>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty<Guid>(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty<Guid>(BillingOfficeIdProperty); }
                set { LoadProperty<Guid>(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> AllFiscalPeriodsProperty = RegisterProperty<bool>(c => c.AllFiscalPeriods);
            internal bool AllFiscalPeriods
            {
                get { return ReadProperty<bool>(AllFiscalPeriodsProperty); }
                set { LoadProperty<bool>(AllFiscalPeriodsProperty, value); }
            }

            internal CriteriaGetFiscalPeriod()
            { }

            internal CriteriaGetFiscalPeriod(Guid OpportunityId, Guid BillingOfficeId, Guid ResourceId, bool AllFiscalPeriods)
            {
                this.OpportunityId = OpportunityId;
                this.BillingOfficeId = BillingOfficeId;
                this.ResourceId = ResourceId;
                this.AllFiscalPeriods = AllFiscalPeriods;
            }
        }

        #endregion

        #region Result

        /// <summary>
        /// One fiscal period entry. Every setter is public and uses LoadProperty, and every getter
        /// uses ReadProperty, so no CSLA authorization or rule checks run on either side.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            
            public Guid FiscalYearId
            {
                get { return ReadProperty<Guid>(FiscalYearIdProperty); }
                set { LoadProperty<Guid>(FiscalYearIdProperty, value); }
            }

            public Guid FiscalPeriodId
            {
                get { return ReadProperty<Guid>(FiscalPeriodIdProperty); }
                set { LoadProperty<Guid>(FiscalPeriodIdProperty, value); }
            }

            public string Name
            {
                get { return ReadProperty<string>(NameProperty); }
                set { LoadProperty<string>(NameProperty, value); }
            }

            public SmartDate FStartDate
            {
                get { return ReadProperty<SmartDate>(FStartDateProperty); }
                set { LoadProperty<SmartDate>(FStartDateProperty, value); }
            }

            public SmartDate FEndDate
            {
                get { return ReadProperty<SmartDate>(FEndDateProperty); }
                set { LoadProperty<SmartDate>(FEndDateProperty, value); }
            }

            public bool FDisplay
            {
                get { return ReadProperty<bool>(FDisplayProperty); }
                set { LoadProperty<bool>(FDisplayProperty, value); }
            }

            /// <summary>
            /// The property accessors above use these static fields only when they are called,
            /// after the static initializers have run, so they can be declared below the
            /// properties.
            /// </summary>
            public static readonly PropertyInfo<Guid> FiscalYearIdProperty = RegisterProperty<Guid>(c => c.FiscalYearId);
            public static readonly PropertyInfo<Guid> FiscalPeriodIdProperty = RegisterProperty<Guid>(c => c.FiscalPeriodId);
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public static readonly PropertyInfo<SmartDate> FStartDateProperty = RegisterProperty<SmartDate>(c => c.FStartDate);
            public static readonly PropertyInfo<SmartDate> FEndDateProperty = RegisterProperty<SmartDate>(c => c.FEndDate);
            public static readonly PropertyInfo<bool> FDisplayProperty = RegisterProperty<bool>(c => c.FDisplay);

            public Result()
            { }

            /// <summary>
            /// The startDate and endDate arguments fill FStartDate and FEndDate. DataPortal_Fetch
            /// always passes true for fDisplay.
            /// </summary>
            public Result(Guid fiscalYearId, Guid fiscalPeriodId, string name, SmartDate startDate, SmartDate endDate, bool fDisplay)
            {
                FiscalYearId = fiscalYearId;
                FiscalPeriodId = fiscalPeriodId;
                Name = name;
                FStartDate = startDate;
                FEndDate = endDate;
                FDisplay = fDisplay;
            }
        }

        #endregion

    }
}

using System;
using System.Data;
using System.Data.SqlClient;
using Albezo.BusinessServices.Calendar;
using Albezo.CommonServices.BO;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Calendar
{
    /// <summary>
    /// <i>(This is a ReadOnly class)</i>
    /// AvailabilityInfo object which represents the Availability Time Off like PTO,Vacation,Sickleave etc.
    /// </summary>
    /// <remarks>
    /// AvailabilityInfo is a dynamically generated (CPSafeReader Creator MetaClass) Read-only BusinessClass
    /// object.  Please be sure to check any Business Rules and/or Custom Code 
    /// for validity and completeness.
    /// </remarks>
    [Serializable]
    public class AvailabilityInfo : CPReadOnlyBase<AvailabilityInfo>
    {
        #region Business Methods

        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);
        /// <summary>
        ///Gets ResourceId
        /// </summary>
        public Guid ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
        }

        public static readonly PropertyInfo<Guid> AvailabilityIdProperty = RegisterProperty<Guid>(p => p.AvailabilityId);
        /// <summary>
        ///Gets AvailabilityId
        /// </summary>
        public Guid AvailabilityId
        {
            get { return GetProperty(AvailabilityIdProperty); }
        }

        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
        /// <summary>
        ///Gets Description
        /// </summary>
        public String Description
        {
            get { return GetProperty(DescriptionProperty); }
        }

        public static readonly PropertyInfo<SmartDate> ResourceAvailabilityDateProperty = RegisterProperty<SmartDate>(p => p.ResourceAvailabilityDate);
        /// <summary>
        ///Gets ResourceAvailabilityDate
        /// </summary>
        public SmartDate ResourceAvailabilityDate
        {
            get { return GetProperty(ResourceAvailabilityDateProperty); }
        }

        public static readonly PropertyInfo<Boolean> FullDayProperty = RegisterProperty<Boolean>(p => p.FullDay);
        /// <summary>
        ///Gets FullDay
        /// </summary>
        public Boolean FullDay
        {
            get { return GetProperty(FullDayProperty); }
        }

        public static readonly PropertyInfo<SmartDate> StartTimeProperty = RegisterProperty<SmartDate>(p => p.StartTime);
        /// <summary>
        ///Gets StartTime
        /// </summary>
        public SmartDate StartTime
        {
            get { return GetProperty(StartTimeProperty); }
        }

        public static readonly PropertyInfo<SmartDate> EndTimeProperty = RegisterProperty<SmartDate>(p => p.EndTime);
        /// <summary>
        ///Gets EndTime
        /// </summary>
        public SmartDate EndTime
        {
            get { return GetProperty(EndTimeProperty); }
        }

        public static readonly PropertyInfo<Boolean> FlexibleProperty = RegisterProperty<Boolean>(p => p.Flexible);
        /// <summary>
        ///Gets Flexible
        /// </summary>
        public Boolean Flexible
        {
            get { return GetProperty(FlexibleProperty); }
        }

        public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(p => p.EndDate);
        /// <summary>
        ///Gets END Date
        /// </summary>
        public SmartDate EndDate
        {
            get { return GetProperty(EndDateProperty); }
        }

        public static readonly PropertyInfo<SmartDate> MonthDateProperty = RegisterProperty<SmartDate>(p => p.MonthDate);
        /// <summary>
        /// Gets the MonthDate null if not provided
        /// </summary>
        public SmartDate MonthDate
        {
            get { return GetProperty(MonthDateProperty); }
        }

        public static readonly PropertyInfo<SmartDate> SelectedDateProperty = RegisterProperty<SmartDate>(p => p.SelectedDate);
        /// <summary>
        /// Gets the SelectedDate
        /// </summary>
        public SmartDate SelectedDate
        {
            get { return GetProperty(SelectedDateProperty); }
        }

        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
        /// <summary>
        /// Gets the StartDate
        /// </summary>
        public SmartDate StartDate
        {
            get { return GetProperty(StartDateProperty); }
        }

        public static readonly PropertyInfo<Boolean> WeekendOnProperty = RegisterProperty<Boolean>(p => p.WeekendOn);
        /// <summary>
        /// Gets the WeekendOn
        /// </summary>
        public Boolean WeekendOn
        {
            get { return GetProperty(WeekendOnProperty); }
        }

        /// <summary>
        /// This is filled only on the delete path. Calendar items leave it at 0.
        /// </summary>
        public static readonly PropertyInfo<int> RecordLockCountProperty = RegisterProperty<int>(p => p.RecordLockCount);
        /// <summary>
        /// Gets the RecordLockCount
        /// </summary>
        public int RecordLockCount
        {
            get { return GetProperty(RecordLockCountProperty); }
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Factory method. Loads a <see cref="AvailabilityInfo"/> object from the given CPSafeDataReader.
        /// </summary>
        /// <param name="reader">The CPSafeDataReader to use.</param>
        /// <returns>A reference to the created <see cref="AvailabilityInfo"/> object.</returns>
        internal static AvailabilityInfo GetAvailabilityForCalendarItem(CPSafeDataReader reader, AvailabilityInfoList.AvailabilityForCalendarCriteria criteria)
        {
            // FetchChild picks the Child_Fetch overload whose parameter types match the reader and
            // criteria passed, so this call loads the calendar shape of the row.
            return DataPortal.FetchChild<AvailabilityInfo>(reader, criteria);
        }

        /// <summary>
        /// Factory method. Loads a <see cref="AvailabilityInfo"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <returns>A reference to the created <see cref="AvailabilityInfo"/> object.</returns>
        internal static AvailabilityInfo GetAvailabilityItemForDelete(CPSafeDataReader reader, AvailabilityInfoList.GetAvailabilityForDeleteCriteria criteria)
        {
            // Passing the delete criteria type sends FetchChild to the delete overload of
            // Child_Fetch, which reads a smaller column set.
            return DataPortal.FetchChild<AvailabilityInfo>(reader, criteria);
        }
        #endregion
        #region Data Access

        /// <summary>
        /// This method is called by AvailabilityInfoList to copy data
        /// load from the database. It copies the current reader row to Business Object (readonly).
        /// </summary>
        /// <param name="reader">The reader to use.</param>
        /// <param name="criteria">The criteria to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader, AvailabilityInfoList.AvailabilityForCalendarCriteria criteria)
        {
            FetchAvailabilityForCalendar(reader, criteria);
        }

        // Called to fetch Availability FOR Calendar
        private void FetchAvailabilityForCalendar(CPSafeDataReader reader, AvailabilityInfoList.AvailabilityForCalendarCriteria criteria)
        {
            // ResourceId and StartDate come from the criteria, not the row, so every item in one
            // calendar list shares the same resource and requested start date.
            LoadProperty(ResourceIdProperty, criteria.ResourceId);
            LoadProperty(StartDateProperty, criteria.StartDate);
            // The column names here must match what the GetAvailabilityForCalendar procedure
            // returns. A missing column fails at read time, not at compile time.
            LoadProperty(AvailabilityIdProperty, reader.GetGuid("availabilityid"));
            LoadProperty(DescriptionProperty, reader.GetString("description"));
            LoadProperty(ResourceAvailabilityDateProperty, reader.GetSmartDate("ResourceAvailabilitydate"));
            LoadProperty(FullDayProperty, reader.GetBoolean("fullday"));
            LoadProperty(StartTimeProperty, reader.GetSmartDate("starttime"));
            LoadProperty(EndTimeProperty, reader.GetSmartDate("endtime"));
            LoadProperty(FlexibleProperty, reader.GetBoolean("flexible"));
            LoadProperty(EndDateProperty, reader.GetSmartDate("enddate"));
            LoadProperty(WeekendOnProperty, reader.GetBoolean("weekendon"));
            // MonthDate is read from the "mthdate" column. Only this calendar path fills it, so it
            // stays at its default on items loaded for delete.
            LoadProperty(MonthDateProperty, reader.GetSmartDate("mthdate"));
        }

        /// <summary>
        /// This method is called by AvailabilityInfoList to copy data
        /// load from the database. It copies the current reader row to Business Object (readonly).
        /// </summary>
        /// <param name="reader">The reader to use.</param>
        /// <param name="criteria">The criteria to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader, AvailabilityInfoList.GetAvailabilityForDeleteCriteria criteria)
        {
            FetchGetAvailabilityForDelete(reader, criteria);
        }

        // Called to Fetch Availability For Delete/Cancel
        private void FetchGetAvailabilityForDelete(CPSafeDataReader reader, AvailabilityInfoList.GetAvailabilityForDeleteCriteria criteria)
        {
            // ResourceId takes LoggedInUserId, which the criteria constructor fills from its
            // resourceId argument. The rows themselves are selected by UserId, so these two ids
            // can differ.
            LoadProperty(ResourceIdProperty, criteria.LoggedInUserId);
            // These names must match the columns of the delete query in AvailabilityInfoList.
            // Description, StartTime, EndTime, Flexible, WeekendOn, StartDate and MonthDate are
            // not selected there and keep their defaults.
            LoadProperty(AvailabilityIdProperty, reader.GetGuid("AvailabilityId"));
            LoadProperty(ResourceAvailabilityDateProperty, reader.GetSmartDate("ResourceAvailabilityDate"));
            LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
            LoadProperty(FullDayProperty, reader.GetBoolean("FullDay"));
            // This is the count computed by the RecordLockCount subquery for this availability
            // row. Zero means the subquery found no matching RecordLock rows.
            LoadProperty(RecordLockCountProperty, reader.GetInt32("RecordLockCount"));
        }
        #endregion
    }

}

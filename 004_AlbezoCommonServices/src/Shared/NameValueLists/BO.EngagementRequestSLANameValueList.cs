using System;
using System.Data;
using Csla;
using System.Data.Common;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// EngagementRequestSLANameValueList Name Value List Read Only Class.
    /// This class is a read only collection of <see cref="EngagementRequest"/> business objects.
    /// </summary>
    [Serializable()]
    public class EngagementRequestSLANameValueList
        : CPNameValueListBase<System.Guid, EngagementRequestSLANameValueList.Result>
    {
        #region Fields and Properties

        /// <summary>
        /// Read only collection of <see cref="EngagementRequestSLANameValueList" /> business objects for staff.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Fields and Properties
            /// <summary>
            /// The EngagementRequestSLA ID.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementRequestSLAIdProperty =
                RegisterProperty<Guid>(c => c.EngagementRequestSLAId);
            /// <summary>
            /// Gets the EngagementRequestSLA ID.
            /// </summary>
            /// <value>The EngagementRequestSLA ID.</value>
            public Guid EngagementRequestSLAId
            {
                // The setter is private, so this id can only be set by the constructors in this
                // class. The list uses the same value as its key.
                get { return GetProperty(EngagementRequestSLAIdProperty); }
                private set { LoadProperty(EngagementRequestSLAIdProperty, value); }
            }

            /// <summary>
            /// The Engagement id property.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            /// <summary>
            /// Gets or sets the Engagement ID value.
            /// </summary>
            /// <value>The Engagement ID.</value>
            public Guid EngagementId
            {
                get { return GetProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            /// <summary>
            /// The Engagement name property.
            /// </summary>
            public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);
            /// <summary>
            /// Gets or sets the Engagement Name.
            /// </summary>
            /// <value>The Engagement name.</value>
            public string EngagementName
            {
                get { return GetProperty(EngagementNameProperty); }
                set { LoadProperty(EngagementNameProperty, value); }
            }

            /// <summary>
            /// The CustomerId id property.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            /// <summary>
            /// Gets or sets the Customer ID value.
            /// </summary>
            /// <value>The CustomerId.</value>
            public Guid CustomerId
            {
                get { return GetProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            /// <summary>
            /// The By24x7 property.
            /// </summary>
            public static readonly PropertyInfo<bool> By24x7Property = RegisterProperty<bool>(c => c.By24x7);
            /// <summary>
            /// Gets or sets the By24x7 value.
            /// </summary>
            /// <value>The value indicates whether the EngagementRequestSLA staff By24x7.</value>
            public bool By24x7
            {
                get { return GetProperty(By24x7Property); }
                set { LoadProperty(By24x7Property, value); }
            }

            /// <summary>
            /// The Effective Date property.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(c => c.EffectiveDate);
            /// <summary>
            /// Gets or sets the Effective Date value.
            /// </summary>
            /// <value>The value indicates the future date at which the EngagementRequestSLA becomes effective.</value>
            public SmartDate EffectiveDate
            {
                get { return GetProperty(EffectiveDateProperty); }
                set { LoadProperty(EffectiveDateProperty, value); }
            }

            /// <summary>
            /// The End Day property.
            /// </summary>
            public static readonly PropertyInfo<int> EndDayProperty = RegisterProperty<int>(c => c.EndDay);
            /// <summary>
            /// Gets or sets the End Day value.
            /// </summary>
            /// <value>The value indicates the erd day of the week for EngagementRequestSLA processing.</value>
            public int EndDay
            {
                get { return GetProperty(EndDayProperty); }
                set { LoadProperty(EndDayProperty, value); }
            }

            /// <summary>
            /// The End Time property.
            /// </summary>
            public static readonly PropertyInfo<string> EndTimeProperty = RegisterProperty<string>(c => c.EndTime);
            /// <summary>
            /// Gets or sets the End Time value.
            /// </summary>
            /// <value>The value indicates the erd time of the day for EngagementRequestSLA processing.</value>
            public string EndTime
            {
                get { return GetProperty(EndTimeProperty); }
                set { LoadProperty(EndTimeProperty, value); }
            }

            /// <summary>
            /// The Escalation property.
            /// </summary>
            public static readonly PropertyInfo<decimal> EscalationHoursProperty = RegisterProperty<decimal>(c => c.EscalationHours);
            /// <summary>
            /// Gets or sets the Escalation value.
            /// </summary>
            /// <value>The value indicates the EngagementRequestSLA escalation hours.</value>
            public decimal EscalationHours
            {
                get { return GetProperty(EscalationHoursProperty); }
                set { LoadProperty(EscalationHoursProperty, value); }
            }

            /// <summary>
            /// The Expiry Date property.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> ExpiryDateProperty = RegisterProperty<SmartDate>(c => c.ExpiryDate);
            /// <summary>
            /// Gets or sets the Expiry Date value.
            /// </summary>
            /// <value>The value indicates the date the EngagementRequestSLA expires.</value>
            public SmartDate ExpiryDate
            {
                get { return GetProperty(ExpiryDateProperty); }
                set { LoadProperty(ExpiryDateProperty, value); }
            }

            /// <summary>
            /// The License property.
            /// </summary>
            public static readonly PropertyInfo<string> LicenseProperty = RegisterProperty<string>(c => c.License);
            /// <summary>
            /// Gets or sets the License value.
            /// </summary>
            /// <value>The value indicates the License Id of the EngagementRequestSLA object.</value>
            public string License
            {
                get { return GetProperty(LicenseProperty); }
                set { LoadProperty(LicenseProperty, value); }
            }

            /// <summary>
            /// The Onsite property.
            /// </summary>
            public static readonly PropertyInfo<bool> OnsiteProperty = RegisterProperty<bool>(c => c.Onsite);
            /// <summary>
            /// Gets or sets the Onsite value.
            /// </summary>
            /// <value>The value indicates whether the EngagementRequestSLA is for onsite support.</value>
            public bool Onsite
            {
                get { return GetProperty(OnsiteProperty); }
                set { LoadProperty(OnsiteProperty, value); }
            }

            /// <summary>
            /// The Priority property.
            /// </summary>
            public static readonly PropertyInfo<Guid> PriorityProperty = RegisterProperty<Guid>(c => c.Priority);
            /// <summary>
            /// Gets or sets the Priority value.
            /// </summary>
            /// <value>The value indicates the Priority of the EngagementRequestSLA.</value>
            public Guid Priority
            {
                get { return GetProperty(PriorityProperty); }
                set { LoadProperty(PriorityProperty, value); }
            }

            /// <summary>
            /// The PriorityName property.
            /// </summary>
            public static readonly PropertyInfo<string> PriorityNameProperty = RegisterProperty<string>(c => c.PriorityName);
            /// <summary>
            /// Gets or sets the PriorityName value.
            /// </summary>
            /// <value>The value indicates the PriorityName of the EngagementRequestSLA.</value>
            public string PriorityName
            {
                get { return GetProperty(PriorityNameProperty); }
                set { LoadProperty(PriorityNameProperty, value); }
            }

            /// <summary>
            /// The Product Id property.
            /// </summary>
            public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);
            /// <summary>
            /// Gets or sets the Product Id value.
            /// </summary>
            /// <value>The value indicates the Product of the EngagementRequestSLA.</value>
            public Guid ProductId
            {
                get { return GetProperty(ProductIdProperty); }
                set { LoadProperty(ProductIdProperty, value); }
            }

            /// <summary>
            /// The ProductName property.
            /// </summary>
            public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(c => c.ProductName);
            /// <summary>
            /// Gets or sets the ProductName value.
            /// </summary>
            /// <value>The value indicates the ProductName of the EngagementRequestSLA.</value>
            public string ProductName
            {
                get { return GetProperty(ProductNameProperty); }
                set { LoadProperty(ProductNameProperty, value); }
            }

            /// <summary>
            /// The Request Type property.
            /// </summary>
            public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);
            /// <summary>
            /// Gets or sets the Request Type value.
            /// </summary>
            /// <value>The value indicates the Request Type of the EngagementRequestSLA.</value>
            public string RequestType
            {
                get { return GetProperty(RequestTypeProperty); }
                set { LoadProperty(RequestTypeProperty, value); }
            }

            /// <summary>
            /// The RTDescription property.
            /// </summary>
            public static readonly PropertyInfo<string> RTDescriptionProperty = RegisterProperty<string>(c => c.RTDescription);
            /// <summary>
            /// Gets or sets the RTDescription value.
            /// </summary>
            /// <value>The value indicates the Request Type Description of the EngagementRequestSLA.</value>
            public string RTDescription
            {
                get { return GetProperty(RTDescriptionProperty); }
                set { LoadProperty(RTDescriptionProperty, value); }
            }

            /// <summary>
            /// The Resolution property.
            /// </summary>
            public static readonly PropertyInfo<decimal> ResolutionHoursProperty = RegisterProperty<decimal>(c => c.ResolutionHours);
            /// <summary>
            /// Gets or sets the Resolution value.
            /// </summary>
            /// <value>The value indicates the EngagementRequestSLA Resolution hours.</value>
            public decimal ResolutionHours
            {
                get { return GetProperty(ResolutionHoursProperty); }
                set { LoadProperty(ResolutionHoursProperty, value); }
            }

            /// <summary>
            /// The Response property.
            /// </summary>
            public static readonly PropertyInfo<decimal> ResponseHoursProperty = RegisterProperty<decimal>(c => c.ResponseHours);
            /// <summary>
            /// Gets or sets the Response value.
            /// </summary>
            /// <value>The value indicates the EngagementRequestSLA Response hours.</value>
            public decimal ResponseHours
            {
                get { return GetProperty(ResponseHoursProperty); }
                set { LoadProperty(ResponseHoursProperty, value); }
            }

            /// <summary>
            /// The Start Day property.
            /// </summary>
            public static readonly PropertyInfo<int> StartDayProperty = RegisterProperty<int>(c => c.StartDay);
            /// <summary>
            /// Gets or sets the Start Day value.
            /// </summary>
            /// <value>The value indicates the start day of the week for EngagementRequestSLA processing.</value>
            public int StartDay
            {
                get { return GetProperty(StartDayProperty); }
                set { LoadProperty(StartDayProperty, value); }
            }

            /// <summary>
            /// The Start Time property.
            /// </summary>
            public static readonly PropertyInfo<string> StartTimeProperty = RegisterProperty<string>(c => c.StartTime);
            /// <summary>
            /// Gets or sets the Start Time value.
            /// </summary>
            /// <value>The value indicates the start time of the day for EngagementRequestSLA processing.</value>
            public string StartTime
            {
                get { return GetProperty(StartTimeProperty); }
                set { LoadProperty(StartTimeProperty, value); }
            }

            /// <summary>
            /// The Time Zone property.
            /// </summary>
            public static readonly PropertyInfo<string> TimeZoneProperty = RegisterProperty<string>(c => c.TimeZone);
            /// <summary>
            /// Gets or sets the Time Zone value.
            /// </summary>
            /// <value>The value indicates the TimeZone of the EngagementRequestSLA.</value>
            public string TimeZone
            {
                get { return GetProperty(TimeZoneProperty); }
                set { LoadProperty(TimeZoneProperty, value); }
            }

            /// <summary>
            /// The TimeZoneName property.
            /// </summary>
            public static readonly PropertyInfo<string> TimeZoneNameProperty = RegisterProperty<string>(c => c.TimeZoneName);
            /// <summary>
            /// Gets or sets the TimeZoneName value.
            /// </summary>
            /// <value>The value indicates the TimeZoneName of the EngagementRequestSLA.</value>
            public string TimeZoneName
            {
                get { return GetProperty(TimeZoneNameProperty); }
                set { LoadProperty(TimeZoneNameProperty, value); }
            }

            /// <summary>
            /// The CreatedBy property.
            /// </summary>
            public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
            /// <summary>
            /// Gets or sets the CreatedBy value.
            /// </summary>
            /// <value>The value indicates by whom the EngagementRequestSLA was created.</value>
            public Guid CreatedBy
            {
                get { return GetProperty(CreatedByProperty); }
                set { LoadProperty(CreatedByProperty, value); }
            }

            /// <summary>
            /// The CreatedOn property.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
            /// <summary>
            /// Gets or sets the CreatedOn value.
            /// </summary>
            /// <value>The value indicates the date when the EngagementRequestSLA was created.</value>
            public SmartDate CreatedOn
            {
                get { return GetProperty(CreatedOnProperty); }
                set { LoadProperty(CreatedOnProperty, value); }
            }

            /// <summary>
            /// The UpdatedBy property.
            /// </summary>
            public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(c => c.UpdatedBy);
            /// <summary>
            /// Gets or sets the UpdatedBy value.
            /// </summary>
            /// <value>The value indicates by whom the EngagementRequestSLA was last saved.</value>
            public Guid UpdatedBy
            {
                get { return GetProperty(UpdatedByProperty); }
                set { LoadProperty(UpdatedByProperty, value); }
            }

            /// <summary>
            /// The UpdatedOn property.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(c => c.UpdatedOn);
            /// <summary>
            /// Gets or sets the UpdatedOn value.
            /// </summary>
            /// <value>The value indicates the date when the EngagementRequestSLA was last updated.</value>
            public SmartDate UpdatedOn
            {
                get { return GetProperty(UpdatedOnProperty); }
                set { LoadProperty(UpdatedOnProperty, value); }
            }

            /// <summary>
            /// The Engagement alt name property.
            /// </summary>
            public static readonly PropertyInfo<string> EngagementAltNameProperty = RegisterProperty<string>(c => c.EngagementAltName);
            /// <summary>
            /// Gets or sets the Engagement Alt Name.
            /// </summary>
            /// <value>The Engagement Alt name.</value>
            public string EngagementAltName
            {
                get { return GetProperty(EngagementAltNameProperty); }
                private set { LoadProperty(EngagementAltNameProperty, value); }
            }

            /// <summary>
            /// The Customer name property.
            /// </summary>
            public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
            /// <summary>
            /// Gets or sets the Customer Name.
            /// </summary>
            /// <value>The Customer name.</value>
            public string CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            /// <summary>
            /// The Customer alt name property.
            /// </summary>
            public static readonly PropertyInfo<string> CustomerAltNameProperty = RegisterProperty<string>(c => c.CustomerAltName);
            /// <summary>
            /// Gets or sets the Customer Alt Name.
            /// </summary>
            /// <value>The Customer Alt name.</value>
            public string CustomerAltName
            {
                get { return GetProperty(CustomerAltNameProperty); }
                private set { LoadProperty(CustomerAltNameProperty, value); }
            }

            /// <summary>
            /// The CreatedByName name property.
            /// </summary>
            public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(c => c.CreatedByName);
            /// <summary>
            /// Gets or sets the CreatedBy Name.
            /// </summary>
            /// <value>The CreatedBy name.</value>
            public string CreatedByName
            {
                get { return GetProperty(CreatedByNameProperty); }
                private set { LoadProperty(CreatedByNameProperty, value); }
            }

            /// <summary>
            /// The CreatedByAltName property.
            /// </summary>
            public static readonly PropertyInfo<string> CreatedByAltNameProperty = RegisterProperty<string>(c => c.CreatedByAltName);
            /// <summary>
            /// Gets or sets the CreatedBy Alt Name.
            /// </summary>
            /// <value>The CreatedBy Alt name.</value>
            public string CreatedByAltName
            {
                get { return GetProperty(CreatedByAltNameProperty); }
                private set { LoadProperty(CreatedByAltNameProperty, value); }
            }

            /// <summary>
            /// The UpdatedByName property.
            /// </summary>
            public static readonly PropertyInfo<string> UpdatedByNameProperty = RegisterProperty<string>(c => c.UpdatedByName);
            /// <summary>
            /// Gets or sets the UpdatedBy Name.
            /// </summary>
            /// <value>The UpdatedBy name.</value>
            public string UpdatedByName
            {
                get { return GetProperty(UpdatedByNameProperty); }
                private set { LoadProperty(UpdatedByNameProperty, value); }
            }

            /// <summary>
            /// The UpdatedByAltName property.
            /// </summary>
            public static readonly PropertyInfo<string> UpdatedByAltNameProperty = RegisterProperty<string>(c => c.UpdatedByAltName);
            /// <summary>
            /// Gets or sets the UpdatedBy Alt Name.
            /// </summary>
            /// <value>The UpdatedBy Alt name.</value>
            public string UpdatedByAltName
            {
                get { return GetProperty(UpdatedByAltNameProperty); }
                private set { LoadProperty(UpdatedByAltNameProperty, value); }
            }
            #endregion

            #region Constructor
            /// <summary>
            /// Initializes a new instance of the <see cref="Result"/> class.
            /// This class is a read only collection of <see cref="EngagementRequest" /> business objects.
            /// </summary>
            public Result()
            {
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="Result"/> class.
            /// This class is a read only collection of <see cref="EngagementRequest" /> business objects.
            /// </summary>
            public Result(Guid engagementRequestSLAId, Guid engagementId, Guid customerId, bool by24x7, SmartDate effectiveDate,
                int endDay, string endTime, decimal escalationHours, SmartDate expiryDate, string license, bool onsite, Guid priority, string priorityName, 
                Guid productId, string productName, string requestType, decimal resolutionHours, decimal responseHours, string rtDescription, 
                int startDay, string startTime, string timeZone, string timeZoneName,Guid createdBy, SmartDate createdOn, Guid updatedBy,
                SmartDate updatedOn, string EngagementName, string EngagementAltName, string CustomerName,
                string CustomerAltName, string CreatedByName, string CreatedByAltName, string UpdatedByName, string UpdatedByAltName)
            {
                EngagementRequestSLAId = engagementRequestSLAId;
                EngagementId = engagementId;
                CustomerId = customerId;
                By24x7 = by24x7;
                EffectiveDate = effectiveDate;
                EndDay = endDay;
                EndTime = endTime;
                EscalationHours = escalationHours;
                ExpiryDate = expiryDate;
                License = license;
                Onsite = onsite;
                Priority = priority;
                PriorityName = priorityName;
                ProductId = productId;
                ProductName = productName;
                RequestType = requestType;
                ResolutionHours = resolutionHours;
                ResponseHours = responseHours;
                RTDescription = rtDescription;
                StartDay = startDay;
                StartTime = startTime;
                TimeZone = timeZone;
                TimeZoneName = timeZoneName;
                CreatedBy = createdBy;
                CreatedOn = createdOn;
                UpdatedBy = updatedBy;
                UpdatedOn = updatedOn;
                // The last eight constructor parameters have the same names as the properties, so
                // "this." is needed to assign the properties. Without it, each parameter would be
                // assigned to itself.
                this.EngagementName = EngagementName;
                this.EngagementAltName = EngagementAltName;
                this.CustomerName = CustomerName;
                this.CustomerAltName = CustomerAltName;
                this.CreatedByName = CreatedByName;
                this.CreatedByAltName = CreatedByAltName;
                this.UpdatedByName = UpdatedByName;
                this.UpdatedByAltName = UpdatedByAltName;
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="Result"/> class.
            /// </summary>
            /// <param name="customerId">CustomerId.</param>
            /// <param name="engagementId">EngagementId.</param>
            /// <param name="engagementName">EngagementName.</param>
            public Result(Guid customerId, Guid engagementId, string engagementName, Guid engagementRequestSLAId, Guid productId, string productName)
            {
                // Used by the capped list. Only these six properties are set here.
                CustomerId = customerId;
                EngagementId = engagementId;
                EngagementName = engagementName;
                EngagementRequestSLAId = engagementRequestSLAId;
                ProductId = productId;
                ProductName = productName;
            }
            #endregion
        }
        #endregion Fields and Properties
        #region Criteria

        /// <summary>
        /// Criteria for getting an EngagementRequestSLANameValueList list.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRequestSLA : CPCriteriaBase<CriteriaGetRequestSLA>
        {
            #region Fields and Properties
            /// <summary>
            /// The EngagementSLA Id property.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementSLAIdProperty = RegisterProperty<Guid>(c => c.EngagementSLAId);
            /// <summary>
            /// Gets or sets the EngagementSLA Id value.
            /// </summary>
            /// <value>The EngagementSLA Id value.</value>
            internal Guid EngagementSLAId
            {
                get { return ReadProperty(EngagementSLAIdProperty); }
                set { LoadProperty(EngagementSLAIdProperty, value); }
            }

            /// <summary>
            /// The Engagement Id property.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            /// <summary>
            /// Gets or sets the Engagement Id value.
            /// </summary>
            /// <value>The Engagement Id value.</value>
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            #endregion

            #region Constructor
            /// <summary>
            /// Used by MobileFormatter to create the criteria.
            /// </summary>
            internal CriteriaGetRequestSLA() { }

            /// <summary>
            /// Used by MobileFormatter to create the criteria.
            /// </summary>
            /// <param name="engagementSLAId">The EngagementSLA Id.</param>
            internal CriteriaGetRequestSLA(Guid engagementSLAId, Guid engagementId)
            {
                // Either id may be Guid.Empty. The fetch treats Guid.Empty as "not set".
                EngagementSLAId = engagementSLAId;
                EngagementId = engagementId;
            }
            #endregion
        }

        /// <summary>
        /// Criteria for getting an EngagementRequestSLANameValueList list.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList>
        {
            #region Fields and Properties
            /// <summary>
            /// The MaxRecords property.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary>
            /// Gets or sets the maximum number of records that should be returned in the list. 
            /// </summary>
            /// <value>The maximum records.</value>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Constructor
            /// <summary>
            /// Used by MobileFormatter to create the criteria.
            /// </summary>
            internal CriteriaGetList() { }

            /// <summary>
            /// Used by MobileFormatter to create the criteria.
            /// </summary>
            /// <param name="maxRecords">The max records.</param>
            internal CriteriaGetList(int maxRecords)
            {
                // A value of zero or below means no cap when the list is fetched.
                MaxRecords = maxRecords;
            }
            #endregion
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// Gets the maximum number of EngagementRequestSLA that are allowed in the list.
        /// </summary>
        /// <param name="maxRecords">The maximum number EngagementRequestSLA to return.</param>
        /// <returns></returns>
        public static EngagementRequestSLANameValueList GetList(int maxRecords)
        {
            // The cap is passed through as given. Zero or a negative value means no limit.
            return DataPortal.Fetch<EngagementRequestSLANameValueList>(new CriteriaGetList(maxRecords));
        }

        /// <summary>
        /// Gets the EngagementRequestSLA list.
        /// </summary>
        /// <param name="EngagementSLAId">The EngagementSLA Id.</param>
        /// <returns></returns>
        public static EngagementRequestSLANameValueList GetRequestSLA(Guid EngagementSLAId)
        {
            // Guid.Empty marks the engagement filter as unused, so only the agreement id filters
            // the query. Passing Guid.Empty here returns every row.
            return DataPortal.Fetch<EngagementRequestSLANameValueList>(new CriteriaGetRequestSLA(EngagementSLAId, Guid.Empty));
        }

        /// <summary>
        /// Gets the EngagementRequests by Project Id list.
        /// </summary>
        /// <param name="EngagementId">The Engagement Id.</param>
        /// <returns></returns>
        public static EngagementRequestSLANameValueList GetSLAsByEngagementId(Guid EngagementId)
        {
            // Guid.Empty marks the agreement filter as unused, so the query filters on the
            // engagement alone. This depends on the order of the checks in DataPortal_Fetch.
            return DataPortal.Fetch<EngagementRequestSLANameValueList>(new CriteriaGetRequestSLA(Guid.Empty, EngagementId));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Loads the collection with Engagement SLAs for Given Engagement Id.
        /// </summary>
        /// <param name="criteria">The 'CriteriaGetRequestSLA' containing search criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetRequestSLA criteria)
        {
            // Events are turned off and the list is unlocked only while rows are added. Add is
            // refused while IsReadOnly is true.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbCommand = new StringBuilder(512);

            sbCommand.Append("SELECT ES.EngagementSLA,ES.CustomerId,ES.EngagementId,ES.By24x7,ES.EffectiveDate,ES.EndDay,ES.EndTime,");
            sbCommand.Append(" ES.Escalation,ES.ExpiryDate,ES.License,ES.Onsite,ES.Priority,ES.ProductId,ES.RequestType,ES.Resolution,");
            sbCommand.Append(" ES.Response,ES.StartTime,ES.StartDay,ES.TimeZone,ES.CreatedBy,ES.CreatedOn,ES.UpdatedBy,ES.UpdatedOn,");
            sbCommand.Append(" T.Name TimeZoneName,P.ProductName, RP.Description AS PriorityName, RT.Description AS RTDescription, ");
            sbCommand.Append(" en.name engagementname, ");
            sbCommand.Append(" en.alternatename engagementaltname, ");
            sbCommand.Append(" cus.name customername, ");
            sbCommand.Append(" cus.alternatename customeraltname, ");
            // The isnull wrappers give an empty string when the creating or updating resource has
            // no row, because these joins are outer joins. The engagement and customer names have
            // no such wrapper; their inner joins already require those rows to exist.
            sbCommand.Append(" isnull(r1.name, '') createdbyname, ");
            sbCommand.Append(" isnull(r1.alternatename, '') createdbyaltname, ");
            sbCommand.Append(" isnull(r2.name, '') updatedbyname, ");
            sbCommand.Append(" isnull(r2.alternatename, '') updatedbyaltname ");
            // NOLOCK reads uncommitted data, so the list can include rows from transactions that
            // are later rolled back.
            sbCommand.Append(" FROM EngagementSLA ES  WITH (NOLOCK) ");
            // Because these are inner joins, an agreement is left out entirely when its product,
            // engagement or engagement's customer row is missing.
            sbCommand.Append(" inner join Product P  WITH (NOLOCK) on ES.ProductId = P.ProductId ");
            sbCommand.Append(" INNER JOIN engagement en WITH (NOLOCK) ");
            sbCommand.Append("    ON ES.engagementid = en.engagementid ");
            sbCommand.Append(" INNER JOIN customer cus WITH (NOLOCK) ");
            sbCommand.Append("    ON cus.customerid = en.customerid ");
            // Priority, request type and time zone are outer joins, so their description columns
            // can come back null when no code matches.
            sbCommand.Append(" left outer join RequestPriority RP  WITH (NOLOCK) on ES.Priority = RP.Code ");
            sbCommand.Append(" left outer join RequestType RT  WITH (NOLOCK) on ES.RequestType = RT.Code ");
            sbCommand.Append(" left outer join TimeZone T WITH (NOLOCK) on T.Code = ES.TimeZone ");
            sbCommand.Append(" LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ");
            sbCommand.Append("    ON r1.resourceid = ES.createdby ");
            sbCommand.Append(" LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            sbCommand.Append("    ON r2.resourceid = ES.updatedby ");
            // The EngagementSLA id wins over the engagement id. If both are set, only the
            // agreement filter applies. If neither is set, no WHERE clause is added, so every
            // joined row is returned, including rows whose Deleted flag is set.
            if (!criteria.EngagementSLAId.Equals(Guid.Empty))
            {
                sbCommand.Append(" WHERE ES.EngagementSLA = @EngagementSLAId AND ES.Deleted = 0 ");
            }
            else if (!criteria.EngagementId.Equals(Guid.Empty))
            {
                sbCommand.Append(" WHERE ES.EngagementId = @EngagementId AND ES.Deleted = 0 ");
            }

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbCommand.ToString()))
            {
                // This must follow the same if/else order as the WHERE clause above. A parameter
                // added without a matching placeholder, or a placeholder left without its
                // parameter, makes the command fail.
                if (!criteria.EngagementSLAId.Equals(Guid.Empty))
                {
                    db.AddInParameter(cmd, "@EngagementSLAId", DbType.Guid, criteria.EngagementSLAId);
                }
                else if (!criteria.EngagementId.Equals(Guid.Empty))
                {
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                }
                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (sdr.Read())
                    {
                        // The agreement id is read twice: once as the list key and once as the
                        // Result's own id. The argument order must match the long Result
                        // constructor exactly. Several neighbouring arguments share a type, so a
                        // swap would still compile.
                        Add(new NameValuePair(sdr.GetGuid("EngagementSLA"), new Result(sdr.GetGuid("EngagementSLA"),
                            sdr.GetGuid("EngagementId"), sdr.GetGuid("CustomerId"), sdr.GetBoolean("By24x7"), sdr.GetSmartDate("EffectiveDate"), 
                            sdr.GetInt32("EndDay"), sdr.GetString("EndTime"), sdr.GetDecimal("Escalation"), sdr.GetSmartDate("ExpiryDate"), 
                            sdr.GetString("License"), sdr.GetBoolean("Onsite"),sdr.GetGuid("Priority"), sdr.GetString("PriorityName"),
                            sdr.GetGuid("ProductId"),sdr.GetString("ProductName"), sdr.GetString("RequestType"), sdr.GetDecimal("Resolution"),
                            sdr.GetDecimal("Response"), sdr.GetString("RTDescription"), sdr.GetInt32("StartDay"), sdr.GetString("StartTime"),
                            sdr.GetString("TimeZone"),sdr.GetString("TimeZoneName"), sdr.GetGuid("CreatedBy"), sdr.GetSmartDate("CreatedOn"),
                            sdr.GetGuid("UpdatedBy"), sdr.GetSmartDate("UpdatedOn"), sdr.GetString("engagementname"), sdr.GetString("engagementaltname"),
                            sdr.GetString("customername"), sdr.GetString("customeraltname"), 
                            sdr.GetString("createdbyname"), sdr.GetString("createdbyaltname"), sdr.GetString("updatedbyname"), sdr.GetString("updatedbyaltname"))));
                    }
                }
            }
            // The list is locked again and events are turned back on only after a successful read.
            // If the query throws, these two lines are skipped.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the collection with the Engagement SLAs for max records.
        /// </summary>
        /// <param name="criteria">The 'CriteriaGetList' containing search criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetList criteria)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sbCommand = new StringBuilder(512);
            // TOP is added only for a positive cap. Zero or a negative value returns all
            // non-deleted agreements.
            if (criteria.MaxRecords > 0)
            {
                // TOP is applied after the ORDER BY below. With a cap of 10, the list holds the
                // first 10 agreements sorted by engagement name and then product name.
                sbCommand.Append("SELECT TOP (@MaxRecords) ES.CustomerId,ES.EngagementId,E.Name As EngagementName,ES.EngagementSLA, ");
            }
            else
            {
                sbCommand.Append("SELECT  ES.CustomerId,ES.EngagementId,E.Name As EngagementName,ES.EngagementSLA, ");
            }
            sbCommand.Append(" ES.ProductId,P.ProductName FROM EngagementSLA ES  WITH (NOLOCK) ");
            sbCommand.Append(" inner join Product P  WITH (NOLOCK) on ES.ProductId = P.ProductId ");
            // Engagement is an outer join here, unlike in the detailed query. Agreements without
            // an engagement row are still listed, with a null EngagementName, and they sort
            // together in the ORDER BY.
            sbCommand.Append(" left outer join Engagement E  WITH (NOLOCK) on ES.EngagementId = E.EngagementId ");
            // Deleted agreements are always excluded in this query, whatever the cap.
            sbCommand.Append(" WHERE ES.Deleted = 0 ORDER BY E.Name,P.ProductName");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbCommand.ToString()))
            {
                // This check must match the one that built the SELECT, so @MaxRecords is bound
                // exactly when TOP (@MaxRecords) appears in the text.
                if (criteria.MaxRecords > 0)
                {
                    db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }
                using (CPSafeDataReader sdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (sdr.Read())
                    {
                        // This short form fills only the customer, engagement, agreement and
                        // product fields. Every other Result property keeps its default value.
                        Add(new NameValuePair(sdr.GetGuid("EngagementSLA"), new Result(sdr.GetGuid("CustomerId"),
                            sdr.GetGuid("EngagementId"), sdr.GetString("EngagementName"), sdr.GetGuid("EngagementSLA"), sdr.GetGuid("ProductId"), 
                            sdr.GetString("ProductName"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}

/*
 * Holds one demand row of a request as a CSLA child business object: dates, effort in several
 * units, resource, workgroup and function identities, and scheduling flags. Instances come from
 * Child_Create, or from Child_Fetch through GetRequestDemandEntity with a data reader. Both read
 * the record lock state and then run the business rules. Save checks that lock before letting an
 * existing object persist. Child_Insert writes the row with parameterised SQL on the caller's
 * connection, while Child_DeleteSelf removes it. Deletes, and updates that touched certain fields,
 * record a DemandChange on the owning RequestEntity. A private flag set in PropertyHasChanged
 * decides whether the start/end date rule reports errors.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Transactions;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Locking;
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;


namespace Albezo.BusinessServices.Request
{
	/// <summary>
	/// Serializable so the data portal can move it between tiers; as a child, its persistence runs
	/// through the Child_ methods that CSLA's child data portal calls for the parent.
	/// </summary>
	[Serializable]
	public class RequestDemandEntity : CPBusinessBase<RequestDemandEntity>,
		IRecordLock, IPNDMetadata
	{
		/// <summary>
		/// Set to true the first time one of the scheduling properties listed in PropertyHasChanged
		/// changes, and never reset in this class. RequestDemandStartDateAndEndDateRule only adds
		/// an error while it is true, so rule checks made during create or fetch never flag the
		/// dates.
		/// </summary>
		private bool _changeRuleChanged = false;

		#region Constructors

		/// <summary>
		/// Inhibits the ability to call new outside of the business object.
		/// </summary>
		public RequestDemandEntity()
		{
			// Marks the object as a child, so its lifetime and persistence follow the parent
			// collection rather than standing alone.
			MarkAsChild();
			// Turns off CSLA's IEditableObject handling, so data binding does not begin, cancel or
			// commit edits on this object.
			DisableIEditableObject = true;
		}

		#endregion // Constructors

		#region Business Object Properties and Methods

		#region Property Declarations

		/// <summary>
		/// Conversion To Day property.
		/// </summary>
		public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(typeof(RequestDemandEntity), new PropertyInfo<decimal>("ConversionToDay"));

		/// <summary>
		/// Gets or sets the Conversion To Day value.
		/// </summary>
		/// <value>The Conversion To Day.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public decimal ConversionToDay
		{
			get { return GetProperty<decimal>(ConversionToDayProperty); }
			set { SetProperty<decimal>(ConversionToDayProperty, value); }
		}

		/// <summary>
		/// Created By property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(typeof(RequestDemandEntity), new PropertyInfo<IdentityField<Guid>>("CreatedBy"));

		/// <summary>
		/// Gets the Created By value.
		/// </summary>
		/// <value>The Created By.</value>

		[ReportPersonID(ChangeField = true)]

		public CommonServices.BO.DataTypes.IdentityField<Guid> CreatedBy
		{
			// No setter: the value is set only through LoadProperty in
			// InitializeReferenceTypeProperties, Child_Insert and Child_Fetch.
			get { return GetProperty<IdentityField<Guid>>(CreatedByProperty); }
		}

		/// <summary>
		/// Created On property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(typeof(RequestDemandEntity), new PropertyInfo<SmartDate>("CreatedOn", new SmartDate(SmartDate.EmptyValue.MinDate)));

		/// <summary>
		/// Gets or sets the Created On value.
		/// </summary>
		/// <value>The Created On.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public SmartDate CreatedOn
		{
			get { return GetProperty<SmartDate>(CreatedOnProperty); }
		}

        /// <summary>
        /// Effort property.
        /// </summary>
        public static readonly PropertyInfo<decimal> EffortProperty = RegisterProperty<decimal>(typeof(RequestDemandEntity), new PropertyInfo<decimal>("Effort"));

		/// <summary>
		/// Gets or sets the Effort value.
		/// </summary>
		/// <value>The Effort.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.Effort, AllowZeroValue: true, OmitPropertyIfNoPNDPermission: true)]
		public decimal Effort
		{
            // Fallback effort: Child_Insert writes this value only when PNDUnitType is not "H",
            // "D" or "F". Child_Fetch loads it from the same Effort column as the three PND effort
            // properties.
            get { return GetProperty<decimal>(EffortProperty); }
            set { SetProperty<decimal>(EffortProperty, value); }
		}

		/// <summary>
		/// Effort Hours property.
		/// </summary>
		public static readonly PropertyInfo<decimal> EffortHoursProperty = RegisterProperty<decimal>(typeof(RequestDemandEntity), new PropertyInfo<decimal>("EffortHours"));

		/// <summary>
		/// Gets or sets the Effort Hours value.
		/// </summary>
		/// <value>The Effort Hours.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public decimal EffortHours
		{
			// Read-only; only Child_Fetch fills it, from the EffortHours column, and Child_Insert
			// does not write it back.
			get { return GetProperty<decimal>(EffortHoursProperty); }
		}

		/// <summary>
		/// End Date property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(typeof(RequestDemandEntity), new PropertyInfo<SmartDate>("EndDate", new SmartDate(SmartDate.EmptyValue.MinDate)));

		/// <summary>
		/// Gets or sets the End Date value.
		/// </summary>
		/// <value>The End Date.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public SmartDate EndDate
		{
			get { return GetProperty<SmartDate>(EndDateProperty); }
			set { SetProperty<SmartDate>(EndDateProperty, value); }
		}
		/// <summary>
		/// Function Id property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> FunctionIdProperty = RegisterProperty<IdentityField<Guid?>>(typeof(RequestDemandEntity), new PropertyInfo<IdentityField<Guid?>>("FunctionId"));

		/// <summary>
		/// Gets or sets the Function Id value.
		/// </summary>
		/// <value>The Function Id.</value>

		[AlbezoPNDConfigurable(PNDColumnMap.Function, OmitPropertyIfNoPNDPermission: true)]
		
		
		public IdentityField<Guid?> FunctionId
		{
			get { return GetProperty<IdentityField<Guid?>>(FunctionIdProperty); }
			set { SetProperty<IdentityField<Guid?>>(FunctionIdProperty, value); }
		}

		/// <summary>
		/// Is linked to funding source property.
		/// </summary>
		public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(typeof(RequestDemandEntity), new PropertyInfo<bool>("IsLinkedToFundingSource"));

		/// <summary>
		/// Gets or sets the IsLinkedToFundingSource value.
		/// </summary>
		/// <value>The IsLinkedToFundingSource.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public bool IsLinkedToFundingSource
		{
			// Read-only; Child_Fetch fills it by converting an integer column to bool.
			get { return GetProperty<bool>(IsLinkedToFundingSourceProperty); }
		}

		/// <summary>
		/// Builds a new MetadataCache on each read and looks up entries by this type's name;
		/// nothing is stored on the object.
		/// </summary>
		[ReportMetadata(ReportMetadataType.RequestDemandEntity)]
		public MetaDataEntityList MetaData => new MetadataCache().Get(nameof(RequestDemandEntity));

        /// <summary>
        /// PNDD Effort property.
        /// </summary>
        public static readonly PropertyInfo<decimal> PNDDEffortProperty = RegisterProperty<decimal>(p => p.PNDDEffort);

		/// <summary>
		/// Gets or sets the PNDD Effort value.
		/// </summary>
		/// <value>The PNDD Effort.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.Effort, AllowZeroValue: true, OmitPropertyIfNoPNDPermission: true)]
		public decimal PNDDEffort
		{
            // When PNDUnitType is "D", Child_Insert writes this value into the Effort column
            // instead of Effort.
            get { return GetProperty<decimal>(PNDDEffortProperty); }
            set { SetProperty<decimal>(PNDDEffortProperty, value); }
		}

        /// <summary>
        /// PNDF Effort property.
        /// </summary>
        public static readonly PropertyInfo<decimal> PNDFEffortProperty = RegisterProperty<decimal>(p => p.PNDFEffort);

		/// <summary>
		/// Gets or sets the PNDF Effort value.
		/// </summary>
		/// <value>The PNDF Effort.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.Effort, AllowZeroValue: true, OmitPropertyIfNoPNDPermission: true)]
		public decimal PNDFEffort
		{
            // When PNDUnitType is "F", this is the value Child_Insert writes to the Effort column.
            get { return GetProperty<decimal>(PNDFEffortProperty); }
            set { SetProperty<decimal>(PNDFEffortProperty, value); }
		}

        /// <summary>
        /// PNDH Effort property.
        /// </summary>
        public static readonly PropertyInfo<decimal> PNDHEffortProperty = RegisterProperty<decimal>(p => p.PNDHEffort);

		/// <summary>
		/// Gets or sets the PNDH Effort value.
		/// </summary>
		/// <value>The PNDH Effort.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.Effort, AllowZeroValue: true, OmitPropertyIfNoPNDPermission: true)]
		public decimal PNDHEffort
		{
            // When PNDUnitType is "H", this is the value Child_Insert writes to the Effort column.
            get { return GetProperty<decimal>(PNDHEffortProperty); }
            set { SetProperty<decimal>(PNDHEffortProperty, value); }
		}

		/// <summary>
		/// RequestDemand Id property.
		/// </summary>
		public static readonly PropertyInfo<Guid> RequestDemandIdProperty = RegisterProperty<Guid>(typeof(RequestDemandEntity), new PropertyInfo<Guid>("RequestDemandId"));

		/// <summary>
		/// Gets or sets the RequestDemand Id value.
		/// </summary>
		/// <value>The RequestDemand Id.</value>
		[ReportVisible((int)SecurityFeature.Requests_GetRequests)]
		public Guid RequestDemandId
		{
			// Read-only key: Child_Create gives it a new Guid, and Child_Fetch reads it from the
			// row. The lock calls and the DELETE statement all use it.
			get { return GetProperty<Guid>(RequestDemandIdProperty); }
		}
		/// <summary>
		/// Request Id property.
		/// </summary>
		public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(typeof(RequestDemandEntity), new PropertyInfo<Guid>("RequestId"));

		/// <summary>
		/// Gets or sets the Request Id value.
		/// </summary>
		/// <value>The Request Id.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public Guid RequestId
		{
			// Read-only; Child_Create copies it from the parent RequestEntity, and Child_Fetch
			// reads it from the row.
			get { return GetProperty<Guid>(RequestIdProperty); }
		}

		/// <summary>
		/// Request Num property.
		/// </summary>
		public static readonly PropertyInfo<string> RequestNumProperty = RegisterProperty<string>(typeof(RequestDemandEntity), new PropertyInfo<string>("RequestNum"));

		/// <summary>
		/// Gets the Request Num value.
		/// </summary>
		/// <value>The Request Num.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public string RequestNum
		{
			// Read-only and set only by Child_Fetch; the instance AquireLock passes it to
			// LockRecord along with the id.
			get { return GetProperty<string>(RequestNumProperty); }
		}
		/// <summary>
		/// Resource Id property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> ResourceIdProperty = RegisterProperty<IdentityField<Guid?>>(typeof(RequestDemandEntity), new PropertyInfo<IdentityField<Guid?>>("ResourceId"));

		/// <summary>
		/// Gets or sets the Resource Id value.
		/// </summary>
		/// <value>The Resource Id.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.AssignedResource, OmitPropertyIfNoPNDPermission: true)]
		
		[PersonIdentityField]
		public IdentityField<Guid?> ResourceId
		{
			get { return GetProperty<IdentityField<Guid?>>(ResourceIdProperty); }
			set { SetProperty<IdentityField<Guid?>>(ResourceIdProperty, value); }
		}

		/// <summary>
		/// Resource Planning Updated property.
		/// </summary>
		public static readonly PropertyInfo<bool> ResPlanningUpdatedProperty = RegisterProperty<bool>(typeof(RequestDemandEntity), new PropertyInfo<bool>("ResPlanningUpdated"));

		/// <summary>
		/// Gets or sets the Resource Planning Updated value.
		/// </summary>
		/// <value>The Resource Planning Updated.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public bool ResPlanningUpdated
		{
			// Child_Create starts this as true; Child_Fetch takes it from the row.
			get { return GetProperty<bool>(ResPlanningUpdatedProperty); }
			set { SetProperty<bool>(ResPlanningUpdatedProperty, value); }
		}

		/// <summary>
		/// Show On Timesheet property.
		/// </summary>
		public static readonly PropertyInfo<bool> ShowOnTimesheetProperty = RegisterProperty<bool>(typeof(RequestDemandEntity), new PropertyInfo<bool>("ShowOnTimesheet"));

		/// <summary>
		/// Gets or sets the Show On Timesheet value.
		/// </summary>
		/// <value>The Show On Timesheet.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.ShowOnTimesheet, OmitPropertyIfNoPNDPermission: true)]
		public bool ShowOnTimesheet
		{
			get { return GetProperty<bool>(ShowOnTimesheetProperty); }
			set { SetProperty<bool>(ShowOnTimesheetProperty, value); }
		}

		/// <summary>
		/// Softbooked property.
		/// </summary>
		public static readonly PropertyInfo<bool> SoftbookedProperty = RegisterProperty<bool>(typeof(RequestDemandEntity), new PropertyInfo<bool>("Softbooked"));

		/// <summary>
		/// Gets or sets the Softbooked value.
		/// </summary>
		/// <value>The Softbooked.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public bool Softbooked
		{
			get { return GetProperty<bool>(SoftbookedProperty); }
			set { SetProperty<bool>(SoftbookedProperty, value); }
		}

		/// <summary>
		/// Start Date property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(typeof(RequestDemandEntity), new PropertyInfo<SmartDate>("StartDate", new SmartDate(SmartDate.EmptyValue.MinDate)));

		/// <summary>
		/// Gets or sets the Start Date value.
		/// </summary>
		/// <value>The Start Date.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public SmartDate StartDate
		{
			get { return GetProperty<SmartDate>(StartDateProperty); }
			set { SetProperty<SmartDate>(StartDateProperty, value); }
		}

		/// <summary>
		/// Update Availability property.
		/// </summary>
		public static readonly PropertyInfo<bool> UpdateAvailabilityProperty = RegisterProperty<bool>(typeof(RequestDemandEntity), new PropertyInfo<bool>("UpdateAvailability"));

		/// <summary>
		/// Gets or sets the Update Availability value.
		/// </summary>
		/// <value>The Update Availability.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public bool UpdateAvailability
		{
			get { return GetProperty<bool>(UpdateAvailabilityProperty); }
			set { SetProperty<bool>(UpdateAvailabilityProperty, value); }
		}

		/// <summary>
		/// Updated By property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(typeof(RequestDemandEntity), new PropertyInfo<IdentityField<Guid?>>("UpdatedBy"));

		/// <summary>
		/// Gets the Updated By value.
		/// </summary>
		/// <value>The Updated By.</value>

		[ReportPersonID(ChangeField = true)]
		public CommonServices.BO.DataTypes.IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty<IdentityField<Guid?>>(UpdatedByProperty); }
		}

		/// <summary>
		/// Updated On property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(typeof(RequestDemandEntity), new PropertyInfo<SmartDate>("UpdatedOn", new SmartDate(SmartDate.EmptyValue.MinDate)));

		/// <summary>
		/// Gets or sets the Updated On value.
		/// </summary>
		/// <value>The Updated On.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public SmartDate UpdatedOn
		{
			get { return GetProperty<SmartDate>(UpdatedOnProperty); }
		}

		/// <summary>
		/// Workgroup Id property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> WorkgroupIdProperty = RegisterProperty<IdentityField<Guid?>>(typeof(RequestDemandEntity), new PropertyInfo<IdentityField<Guid?>>("WorkgroupId"));

		/// <summary>
		/// Gets or sets the Workgroup Id value.
		/// </summary>
		/// <value>The Workgroup Id.</value>
		[AlbezoPNDConfigurable(PNDColumnMap.Workgroup, OmitPropertyIfNoPNDPermission: true)]
		
		[PersonIdentityField]
		public IdentityField<Guid?> WorkgroupId
		{
			get { return GetProperty<IdentityField<Guid?>>(WorkgroupIdProperty); }
			set { SetProperty<IdentityField<Guid?>>(WorkgroupIdProperty, value); }
		}

		/// <summary>
		/// Working Days property.
		/// </summary>
		public static readonly PropertyInfo<int> WorkingDaysProperty = RegisterProperty<int>(typeof(RequestDemandEntity), new PropertyInfo<int>("WorkingDays"));

		/// <summary>
		/// Gets or sets the Working Days value.
		/// </summary>
		/// <value>The Working Days.</value>
		[ReportVisible((int)SecurityFeature.GetRequests)]
		public int WorkingDays
		{
			get { return GetProperty<int>(WorkingDaysProperty); }
			set { SetProperty<int>(WorkingDaysProperty, value); }
		}
		
		/// <summary>
		/// Selects which effort property Child_Insert stores in the Effort column. This value
		/// itself is neither inserted nor loaded by Child_Fetch.
		/// </summary>
		public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(p => p.PNDUnitType);
		[AlbezoPNDConfigurable(PNDColumnMap.UnitType, AllowZeroValue: true, OmitPropertyIfNoPNDPermission: true)]
		public string PNDUnitType
		{
			get { return GetProperty<string>(PNDUnitTypeProperty); }
			set { SetProperty<string>(PNDUnitTypeProperty, value); }
		}

		#endregion

		#region Lock records
		/// <summary>
		/// Takes the lock for this demand under the "RED" record type and stores the returned lock,
		/// so Save's later ReadLock sees an Owner status.
		/// </summary>
		public void AquireLock()
		{
			LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.LockRecord("RED", RequestDemandId, RequestNum));
		}

		/// <summary>
		/// Only reads the current lock state for this id without taking it. Save, Child_Create and
		/// Child_Fetch call it so RecordLock is never stale when checked.
		/// </summary>
		public void ReadLock()
		{
			LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.GetRecordLock("RED", RequestDemandId));

		}


		/// <summary>
		/// Has no setter; AquireLock and ReadLock are the only places that fill it.
		/// </summary>
		public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);
		public RecordLockEntity RecordLock
		{
			get { return GetProperty<RecordLockEntity>(RecordLockProperty); }
		}

		/// <summary>
		/// Releases the lock for this id but does not reload RecordLock, so the property keeps the
		/// status read before the release.
		/// </summary>
		public void ReleaseLock()
		{
			RecordLockEntity.UnLockRecord("RED", RequestDemandId, "", false);
		}

		/// <summary>
		/// Static overloads lock or unlock by id without an instance; the lock object returned by
		/// LockRecord is discarded.
		/// </summary>
		public static void AquireLock(Guid requestDemandId, string requestNum)
		{
			RecordLockEntity.LockRecord("RED", requestDemandId, requestNum);
		}
		public static void ReleaseLock(Guid requestDemandId)
		{
			RecordLockEntity.UnLockRecord("RED", requestDemandId, "", false);
		}
		#endregion

		/// <summary>
		/// New objects save without any lock check. Existing ones must either be owned by an
		/// internal client or be unlocked for an external client; any other state throws
		/// RecordLockException.
		/// </summary>
		public override RequestDemandEntity Save()
		{
			if (this.IsNew) // When we are creating the request, we don't need to lock it.
			{
				return base.Save();
			}

			// Refreshes RecordLock right before deciding, so the check uses the current lock owner
			// rather than the state read at fetch time.
			this.ReadLock();

			// Internal clients must hold the lock themselves. For example, an internal client
			// seeing Owner saves, but one seeing the record locked by someone else falls through
			// to the exception.
			if(!ExternalClient && RecordLock.LockStatus == LockStatus.Owner)
			{
				if (!this.IsDeleted)
				{
					return base.Save();
				}
				else
				{
					// Deleted objects are saved first and the lock released afterwards, because
					// the object cannot be updated once it is deleted.
					var returnValue = base.Save();

					// we need to release the lock because you can't update the object afterwards.
					this.ReleaseLock();

					return returnValue;
				}
			}
			else if (ExternalClient && RecordLock.LockStatus == LockStatus.Unlocked)
			{
				return base.Save();
			}
			else
			{
				// If we make it here chances are that we don't own the record lock, so we should throw an exception.
				throw new RecordLockException();
			}
		}
		#endregion // Business Object Properties and Methods

        #region Validation Rules

        /// <summary>
        /// Loads the metadata and page content rules for this object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules are registered first. The loader command is then run with two request
            // identifiers and this type's name, and its page content and metadata feed AddRules.
            base.AddBusinessRules();
            Csla.Core.MobileList<string> requestList = new Csla.Core.MobileList<string>();
            requestList.Add("99999");
            requestList.Add("99998");
            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(requestList, typeof(RequestDemandEntity).Name);
            AddRules(command.PageContent, command.MetaData);
        }

		#endregion // Validation Rules

		#region Security Rules

		#endregion // Security Rules

		#region Factory Methods

		#region Create
		/// <summary>
		/// Initializes a new <see cref="RequestDemandEntity"/> object.
		/// </summary>
		protected void Child_Create(SingleCriteria<RequestDemandEntity, 
			RequestEntity> criteria)
		{
			// Fills the identity fields with empty objects first, so later code and getters never
			// see a null IdentityField.
			InitializeReferenceTypeProperties();
			#region RequestDemand specific
			LoadProperty<Guid>(RequestDemandIdProperty, Guid.NewGuid());
			// criteria.Value is the parent RequestEntity; only its RequestId is copied.
			LoadProperty<Guid>(RequestIdProperty, criteria.Value.RequestId);
			// Start and end both begin as today, so the date rule holds for a new demand.
			LoadProperty<SmartDate>(StartDateProperty, new SmartDate(DateTime.Today));
			LoadProperty<SmartDate>(EndDateProperty, new SmartDate(DateTime.Today));
			LoadProperty<Boolean>(ResPlanningUpdatedProperty, true);

			// Reads the lock state for the freshly generated id so that RecordLock is populated
			// before any Save.
			this.ReadLock();
			#endregion //RequestDemand specific

			// Runs after all values are loaded. The date rule adds nothing here because no tracked
			// property has changed yet.
			base.BusinessRules.CheckRules();
		}
		#endregion // Create

		#region Fetch
		#endregion //Fetch

		#region Insert
		/// <summary>
		/// Insert <see cref="RequestDemandEntity"/> object in database.
		/// </summary>
		protected void Child_Insert(SqlConnection connection)
		{
			#region <RequestDemand specific>

			// Initialize created by/on and updated by/on
			this.LoadProperty<IdentityField<Guid>>(CreatedByProperty,
				new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			// Both CreatedBy and UpdatedBy come from the "LoggedInUser" entry of GlobalContext,
			// which must hold a Guid string or the Guid constructor throws.
			this.LoadProperty<IdentityField<Guid?>>(UpdatedByProperty,
				new IdentityField<Guid?>(new Guid?(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())),
				true));

			// The database object is used only to build the command and its parameters; the
			// command itself runs on the connection passed in.
			SqlDatabase db = CPUtilities.CreateDatabase();

			// CreatedOn and UpdatedOn are filled by GETDATE() on the server, not from the
			// properties, so the in-memory CreatedOn and UpdatedOn keep their earlier values after
			// the insert.
			string identityCommand =
				"INSERT INTO RequestDemand\r\n" +
				"(RequestDemandId,\r\n " +
				" RequestId,\r\n " +
				" ResourceId,\r\n " +
				" WorkgroupId,\r\n " +
				" FunctionId,\r\n " +
				" StartDate,\r\n " +
				" EndDate,\r\n " +
				" Effort,\r\n " +
				" CreatedOn,\r\n " +
				" CreatedBy,\r\n " +
				" UpdatedOn,\r\n " +
				" UpdatedBy,\r\n " +
				" ResPlanningUpdated,\r\n " +
				" Softbooked,\r\n " +
				" UpdateAvailability,\r\n " +
				" ShowOnTimesheet,\r\n " +
				" WorkingDays,\r\n " +
				" ConversionToDay\r\n" +
				")\r\n" +
				"VALUES\r\n" +
				"(@RequestDemandId,\r\n " +
				" @RequestId,\r\n " +
				" @ResourceId,\r\n " +
				" @WorkgroupId,\r\n " +
				" @FunctionId,\r\n " +
				" @StartDate,\r\n " +
				" @EndDate,\r\n " +
				" @Effort,\r\n " +
				" GETDATE(),\r\n " +
				" @CreatedBy,\r\n " +
				" GETDATE(),\r\n " +
				" @UpdatedBy,\r\n " +
				" @ResPlanningUpdated,\r\n " +
				" @Softbooked,\r\n " +
				" @UpdateAvailability,\r\n " +
				" @ShowOnTimesheet,\r\n " +
				" @WorkingDays,\r\n " +
				" @ConversionToDay\r\n);";

			using (DbCommand command = CPUtilities.GetSqlStringCommand(db, identityCommand))
			{
				// Binds the command to the caller's connection so the insert shares it with the
				// parent's other writes.
				command.Connection = connection;

				db.AddInParameter(command, "@RequestDemandId", DbType.Guid, this.ReadProperty<Guid>(RequestDemandIdProperty));
				db.AddInParameter(command, "@RequestId", DbType.Guid, this.ReadProperty<Guid>(RequestIdProperty));
				// Nullable identity fields are passed through their DBValue, while CreatedBy below
				// uses its non-nullable Id.
				db.AddInParameter(command, "@ResourceId", DbType.Guid, this.ReadProperty<IdentityField<Guid?>>(ResourceIdProperty).DBValue);
				db.AddInParameter(command, "@WorkgroupId", DbType.Guid, this.ReadProperty<IdentityField<Guid?>>(WorkgroupIdProperty).DBValue);
				db.AddInParameter(command, "@FunctionId", DbType.Guid, this.ReadProperty<IdentityField<Guid?>>(FunctionIdProperty).DBValue);
				db.AddInParameter(command, "@StartDate", DbType.DateTime, this.StartDate.DBValue);
				db.AddInParameter(command, "@EndDate", DbType.DateTime, this.ReadProperty<SmartDate>(EndDateProperty));
				// Chooses the effort source from PNDUnitType. For example, with "D" and PNDDEffort
				// 3 while Effort is 5, the row gets 3; a null or any other unit value writes
				// Effort, giving 5.
				switch (this.ReadProperty<string>(PNDUnitTypeProperty))
				{
					case "H":
						db.AddInParameter(command, "@Effort", DbType.Decimal, this.ReadProperty<decimal>(PNDHEffortProperty));
						break;
					case "D":
						db.AddInParameter(command, "@Effort", DbType.Decimal, this.ReadProperty<decimal>(PNDDEffortProperty));
						break;
					case "F":
						db.AddInParameter(command, "@Effort", DbType.Decimal, this.ReadProperty<decimal>(PNDFEffortProperty));
						break;
					default:
						db.AddInParameter(command, "@Effort", DbType.Decimal, this.ReadProperty<decimal>(EffortProperty));
						break;
				}
				db.AddInParameter(command, "@CreatedBy", DbType.Guid, this.ReadProperty<IdentityField<Guid>>(CreatedByProperty).Id);
				db.AddInParameter(command, "@UpdatedBy", DbType.Guid, this.ReadProperty<IdentityField<Guid?>>(UpdatedByProperty).DBValue);
				db.AddInParameter(command, "@ResPlanningUpdated", DbType.Boolean, this.ReadProperty<bool>(ResPlanningUpdatedProperty));
				db.AddInParameter(command, "@Softbooked", DbType.Boolean, this.ReadProperty<bool>(SoftbookedProperty));
				db.AddInParameter(command, "@UpdateAvailability", DbType.Boolean, this.ReadProperty<bool>(UpdateAvailabilityProperty));
				db.AddInParameter(command, "@ShowOnTimesheet", DbType.Boolean, this.ReadProperty<bool>(ShowOnTimesheetProperty));
				db.AddInParameter(command, "@WorkingDays", DbType.Int32, this.ReadProperty<int>(WorkingDaysProperty));
				db.AddInParameter(command, "@ConversionToDay", DbType.Decimal, this.ReadProperty<decimal>(ConversionToDayProperty));

				// Runs the insert directly on the bound connection; no result is read back.
				command.ExecuteNonQuery();
			}
			#endregion </RequestDemand specific>

		}
		#endregion

		#region Update
		/// <summary>
		/// Update <see cref="RequestDemandEntity"/> object in database.
		/// </summary>
		protected void Child_Update(SqlConnection connection)
		{
			// Runs no SQL; it only records an Update DemandChange on the owning request when one
			// of the fields checked in AddDemandChangeToPublish has an original value recorded.
			this.AddDemandChangeToPublish(ChangeType.Update, RequestDemandId);
		}
		#endregion

		#region Delete
		/// <summary>
		/// Self deletes the <see cref="RequestDemandEntity"/> object.
		/// </summary>
		protected void Child_DeleteSelf()
		{
			// Deletes by RequestDemandId through the Enterprise Library database object, which
			// opens its own connection, and then records a Delete DemandChange.
			SqlDatabase db = CPUtilities.CreateDatabase();

			using (DbCommand command = CPUtilities.GetSqlStringCommand(db,
				"DELETE FROM [RequestDemand] WHERE  RequestDemandId = @RequestDemandId"))
			{

				db.AddInParameter(command, "@RequestDemandId", DbType.Guid, this.ReadProperty<Guid>(RequestDemandIdProperty));
				db.ExecuteNonQuery(command);
			}

			// Runs after the DELETE statement, so a failing delete throws before any change is
			// recorded.
			this.AddDemandChangeToPublish(ChangeType.Delete, RequestDemandId);
		}
		#endregion

		#endregion // Factory Methods

		/// <summary>
		/// The child data portal creates the instance and calls Child_Fetch with this reader; the
		/// reader must be positioned on a row.
		/// </summary>
		internal static RequestDemandEntity GetRequestDemandEntity(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<RequestDemandEntity>(reader);
		}

		/// <summary>
		/// Gives every identity property an empty object before real values arrive. CreatedBy uses
		/// an empty Guid because its type is not nullable.
		/// </summary>
		protected void InitializeReferenceTypeProperties()
		{
			this.LoadProperty<IdentityField<Guid?>>(ResourceIdProperty, new IdentityField<Guid?>());
			this.LoadProperty<IdentityField<Guid?>>(WorkgroupIdProperty, new IdentityField<Guid?>());
			this.LoadProperty<IdentityField<Guid?>>(FunctionIdProperty, new IdentityField<Guid?>());
			this.LoadProperty<IdentityField<Guid>>(CreatedByProperty, new IdentityField<Guid>(Guid.Empty));
			this.LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, new IdentityField<Guid?>());
		}

		#region Separated from Child_Fetch
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Runs first so that identity properties hold objects even before the reader values
			// replace them.
			InitializeReferenceTypeProperties();
			LoadProperty<Guid>(RequestDemandIdProperty, reader.GetGuid("RequestDemandId"));
			LoadProperty<Guid>(RequestIdProperty, reader.GetGuid("RequestId"));
			LoadProperty<IdentityField<Guid?>>(ResourceIdProperty,
                reader.GetNullableIdentityField("ResourceId", "ResourceName", "ResourceAlternateName"));
			LoadProperty<IdentityField<Guid?>>(WorkgroupIdProperty,
                reader.GetNullableIdentityField("WorkgroupId", "WorkgroupName", "WorkgroupAlternateName"));
			LoadProperty<IdentityField<Guid?>>(FunctionIdProperty,
                reader.GetNullableIdentityField("FunctionId", "FunctionName"));
			// Empty dates are read using the EmptyIsMin setting of the registered default, which
			// is a MinDate-empty SmartDate.
			LoadProperty<SmartDate>(StartDateProperty,
				reader.GetSmartDate("StartDate", StartDate.EmptyIsMin));
			LoadProperty<SmartDate>(EndDateProperty,
				reader.GetSmartDate("EndDate", EndDate.EmptyIsMin));
			LoadProperty<decimal>(EffortProperty, reader.GetDecimal("Effort"));
            // All three PND effort properties take the same Effort column value, so after a fetch
            // they all equal Effort until one of them is edited.
            LoadProperty<decimal>(PNDHEffortProperty, reader.GetDecimal("Effort"));
            LoadProperty<decimal>(PNDDEffortProperty, reader.GetDecimal("Effort"));
            LoadProperty<decimal>(PNDFEffortProperty, reader.GetDecimal("Effort"));
			LoadProperty<SmartDate>(CreatedOnProperty,
				reader.GetSmartDate("CreatedOn", CreatedOn.EmptyIsMin));
			LoadProperty<IdentityField<Guid>>(CreatedByProperty,
                reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			LoadProperty<SmartDate>(UpdatedOnProperty,
				reader.GetSmartDate("UpdatedOn", UpdatedOn.EmptyIsMin));
			LoadProperty<IdentityField<Guid?>>(UpdatedByProperty,
                reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty<bool>(ResPlanningUpdatedProperty, reader.GetBoolean("ResPlanningUpdated"));
			LoadProperty<bool>(SoftbookedProperty, reader.GetBoolean("Softbooked"));
			LoadProperty<bool>(UpdateAvailabilityProperty, reader.GetBoolean("UpdateAvailability"));
			LoadProperty<bool>(ShowOnTimesheetProperty, reader.GetBoolean("ShowOnTimesheet"));
			LoadProperty<decimal>(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
			LoadProperty<int>(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
			LoadProperty<decimal>(EffortHoursProperty, reader.GetDecimal("EffortHours"));
			// The column is read as an integer; Convert.ToBoolean turns 0 into false and any other
			// value into true.
			LoadProperty<bool>(IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetInt32("IsLinkedToFundingSource")));
			LoadProperty<string>(RequestNumProperty, reader.GetString("RequestNum"));

			// Runs after RequestDemandId is loaded, because the lock lookup is keyed by that id.
			this.ReadLock();

			// Rules run once every value is loaded; the date rule stays silent because the change
			// flag starts false.
			BusinessRules.CheckRules();
		}
		#endregion

		#region OnUpOnSchedulingPropertyChange

		/// <summary>
		/// Lets CSLA do its own change handling first, then sets the flag that enables the date
		/// rule when a tracked property changes.
		/// </summary>
		protected override void PropertyHasChanged(Csla.Core.IPropertyInfo property)
		{
			base.PropertyHasChanged(property);

			var propertyName = property.Name;

			// Once the flag is true, later changes skip the name checks entirely.
			if (!_changeRuleChanged)
			{
				switch (propertyName)
				{
					// Both case groups set the same flag. Names outside these lists, such as
					// WorkingDays, ConversionToDay or PNDUnitType, leave it unchanged.
					case var value when value == nameof(StartDate):
					case var value1 when value1 == nameof(EndDate):
						_changeRuleChanged = true;
						break;
					case var value when value == nameof(ResourceId):
					case var value1 when value1 == nameof(FunctionId):
					case var value2 when value2 == nameof(WorkgroupId):
					case var value3 when value3 == nameof(Effort):
					case var value4 when value4 == nameof(PNDHEffort):
					case var value5 when value5 == nameof(PNDDEffort):
					case var value6 when value6 == nameof(PNDFEffort):
					case var value7 when value7 == nameof(Softbooked):
					case var value8 when value8 == nameof(UpdateAvailability):
					case var value9 when value9 == nameof(ShowOnTimesheet):
					case var value10 when value10 == "NegotiatedCostRate":
						_changeRuleChanged = true;
						break;
				}
			}
		}

		#endregion

		/// <summary>
		/// Delete always records a change. Update records one only when OriginalValueMaps has a
		/// StartDate, EndDate, Effort or ResourceId key; for example, an update with none of those
		/// keys records nothing.
		/// </summary>
		private void AddDemandChangeToPublish(ChangeType changeType, Guid entityId)
        {
            // The change goes on the grandparent, reached through the parent collection. If that
            // grandparent is not a RequestEntity, the null-conditional call skips the add.
            if (changeType == ChangeType.Delete ||
                (changeType == ChangeType.Update && (OriginalValueMaps.ContainsKey("StartDate") ||
                                                    OriginalValueMaps.ContainsKey("EndDate") ||
                                                    OriginalValueMaps.ContainsKey("Effort") ||
                                                    OriginalValueMaps.ContainsKey("ResourceId"))))
                (this.Parent.Parent as RequestEntity)?.DemandChanges.Add(new DemandChange(changeType, entityId));
        }

        /// <summary>
        /// Metadata rules are added in read-only mode when metadata is present. The date rule is
        /// added only when page content was loaded, with its caption taken from that content.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // add rules from the MetaData collection
            metaData?.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.ReadOnly);

            if (pc != null)
                BusinessRules.AddRule(new RequestDemandStartDateAndEndDateRule(null, pc.GetPageContentValue("70240")));
        }

		/// <summary>
		/// Object-level rule: it is built with a null primary property and checks StartDate against
		/// EndDate on the target entity.
		/// </summary>
		private class RequestDemandStartDateAndEndDateRule : CPBusinessRule
		{
			/// <summary>
			/// Page content id used when no other id is given; the error text is looked up under
			/// it.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "70240";

            /// <summary>
            /// The short constructor fills in the default page content id and the
            /// StartDateAfterEndDate error code.
            /// </summary>
            public RequestDemandStartDateAndEndDateRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)ErrorType.StartDateAfterEndDate)
			{

			}

            public RequestDemandStartDateAndEndDateRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{

			}

			/// <summary>
			/// Reports an error only after a tracked property has changed and StartDate is later
			/// than EndDate. For example, start on the 10th and end on the 9th fails, while equal
			/// dates pass.
			/// </summary>
			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				RequestDemandEntity target = (RequestDemandEntity)context.Target;

				if (target._changeRuleChanged)
				{
					if (target.StartDate > target.EndDate)
						context.AddErrorResult((PageContentNameValueList.GetStrings(new string[] { PageContentId })).GetPageContentValue(PageContentId));
				}
			}
		}
	}
}

/*
 * Defines a CSLA editable business object for one fixed-fee line of an engagement, with its child
 * lists of schedules, milestones and split-bill overrides and two rules that validate them
 * together. Objects come from NewFixedFee (DataPortal_Create, which only stamps the customer,
 * engagement and fee ids), GetFixedFee (DataPortal_Fetch, which reads six result sets from one
 * stored procedure in a fixed order) or GetItem (Child_Fetch on a parent's reader). Both fetch
 * paths share the private Fetch worker, and every create and fetch path calls InitializeLists
 * before loading, so the four child lists start non-null. Saving runs through Child_Insert,
 * Child_Update or Child_DeleteSelf, each stamping the logged-in user from the CSLA global context
 * before calling a stored procedure; insert and update also send the children as one XML parameter
 * inside a transaction. OnChildChanged re-runs the object rules whenever a child change named
 * "Count" arrives.
 */
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Csla;
using Csla.Core;
using Csla.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Xml;

using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.MetaDataV2;
using System.Linq;

namespace Albezo.BusinessServices.Engagement
{

	/// <summary>
	/// Serializable so the object, with its child lists, can be copied across the CSLA data portal;
	/// IMetadata is met by the MetaData property below.
	/// </summary>
	[Serializable()]
	public class FixedFeeEntity : Albezo.CommonServices.BO.CPBusinessBase<FixedFeeEntity>, Albezo.CommonServices.BO.IMetadata
	{
        /// <summary>
        /// Builds a new MetadataCache on every read and asks it for the entry keyed
        /// "FixedFeeEntity", so each access repeats the lookup and callers get whatever the cache
        /// holds for that type name.
        /// </summary>
        public Albezo.CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
        	get
        	{
        		return new Albezo.CommonServices.MetaDataV2.MetadataCache().Get("FixedFeeEntity");
        	}
        }
        #region Attributes
		/// <summary>
		/// Each PropertyInfo registers a managed field with CSLA. The public properties go through
		/// GetProperty/SetProperty, so assigning one runs authorization and business rules and
		/// marks the object dirty, while the LoadProperty calls in the data-access methods fill the
		/// same fields without rules or dirty tracking.
		/// </summary>
		public static readonly PropertyInfo<System.Guid> customerIdProperty = RegisterProperty<System.Guid>(p => p.CustomerId);
		public static readonly PropertyInfo<System.Guid> engagementIDProperty = RegisterProperty<System.Guid>(p => p.EngagementID);
		public static readonly PropertyInfo<System.Guid> fixedFeeIDProperty = RegisterProperty<System.Guid>(p => p.FixedFeeID);
		public static readonly PropertyInfo<Csla.SmartDate> billingDateProperty = RegisterProperty<Csla.SmartDate>(p => p.BillingDate);
		public static readonly PropertyInfo<System.Nullable<decimal>> billingAmountProperty = RegisterProperty<System.Nullable<decimal>>(p => p.BillingAmount);
		public static readonly PropertyInfo<string> deliverableProperty = RegisterProperty<string>(p => p.Deliverable);
		public static readonly PropertyInfo<bool> billedProperty = RegisterProperty<bool>(p => p.Billed);
		public static readonly PropertyInfo<string> userDefinedFixedFeeIDProperty = RegisterProperty<string>(p => p.UserDefinedFixedFeeID);
		/// <summary>
		/// IdentityField properties hold a key plus display text read from a second column, for
		/// example WorkLocationId with WorkLocationName; the save methods send only the key through
		/// DBValue.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> workLocationGroupIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.WorkLocationGroupId);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> workLocationIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.WorkLocationId);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> workCodeCategoryIDProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.WorkCodeCategoryID);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> workCodeIDProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.WorkCodeID);
		/// <summary>
		/// The key is a nullable int: the revenue-method rule counts a non-null Id as a method
		/// being chosen, and a null field is sent as null on insert but as 0 on update.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>> revenueMethodProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>>(p => p.RevenueMethod);
		public static readonly PropertyInfo<System.Nullable<decimal>> ppcProperty = RegisterProperty<System.Nullable<decimal>>(p => p.Ppc);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> drGLProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.DrGL);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> crGLProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.CrGL);
		public static readonly PropertyInfo<bool> prepaidProperty = RegisterProperty<bool>(p => p.Prepaid);
		public static readonly PropertyInfo<bool> capitalProperty = RegisterProperty<bool>(p => p.Capital);
		public static readonly PropertyInfo<bool> doNotInvoiceProperty = RegisterProperty<bool>(p => p.DoNotInvoice);
		public static readonly PropertyInfo<bool> invoiceWhenTaskCompletedProperty = RegisterProperty<bool>(p => p.InvoiceWhenTaskCompleted);
		public static readonly PropertyInfo<bool> scheduleItemProperty = RegisterProperty<bool>(p => p.ScheduleItem);
		public static readonly PropertyInfo<bool> allowTaskLinkProperty = RegisterProperty<bool>(p => p.AllowTaskLink);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> parentFixedFeeIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.ParentFixedFeeId);
		public static readonly PropertyInfo<Csla.SmartDate> createdOnProperty = RegisterProperty<Csla.SmartDate>(p => p.CreatedOn);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>> createdByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(p => p.CreatedBy);
		public static readonly PropertyInfo<Csla.SmartDate> updatedOnProperty = RegisterProperty<Csla.SmartDate>(p => p.UpdatedOn);
		/// <summary>
		/// Unlike CreatedBy, the key here is nullable and Fetch reads it with
		/// GetNullableIdentityField, so a row that was never updated can load with no updater.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>> updatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<System.Nullable<decimal>> totalRevenueProperty = RegisterProperty<System.Nullable<decimal>>(p => p.TotalRevenue);
        public static readonly PropertyInfo<System.Nullable<decimal>> revTentProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevTent);
        public static readonly PropertyInfo<System.Nullable<decimal>> revPrevProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevPrev);
        public static readonly PropertyInfo<Csla.SmartDate> revPrevDateProperty = RegisterProperty<Csla.SmartDate>(p => p.RevPrevDate);
        public static readonly PropertyInfo<System.Nullable<decimal>> revRecProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevRec);
        public static readonly PropertyInfo<Csla.SmartDate> revRecDateProperty = RegisterProperty<Csla.SmartDate>(p => p.RevRecDate);
        public static readonly PropertyInfo<System.Nullable<decimal>> revAdjProperty = RegisterProperty<System.Nullable<decimal>>(p => p.RevAdj);
        public static readonly PropertyInfo<bool> rRUpdateProperty = RegisterProperty<bool>(p => p.RRUpdate);
		public static readonly PropertyInfo<decimal> splitBillPercentProperty = RegisterProperty<decimal>(p => p.SplitBillPercent);
        public static readonly PropertyInfo<decimal> invoicedAmountProperty = RegisterProperty<decimal>(p => p.InvoicedAmount);
        public static readonly PropertyInfo<bool> updatedProperty = RegisterProperty<bool>(p => p.Updated);
        public static readonly PropertyInfo<bool> processProperty = RegisterProperty<bool>(p => p.Process);
        public static readonly PropertyInfo<decimal> totalHoursProperty = RegisterProperty<decimal>(p => p.TotalHours);
        public static readonly PropertyInfo<bool> deletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public static readonly PropertyInfo<Csla.SmartDate> parentDateProperty = RegisterProperty<Csla.SmartDate>(p => p.ParentDate);
        public static readonly PropertyInfo<decimal> totalRequestHoursProperty = RegisterProperty<decimal>(p => p.TotalRequestHours);
        public static readonly PropertyInfo<bool> updatedRequestProperty = RegisterProperty<bool>(p => p.UpdatedRequest);
        public static readonly PropertyInfo<bool> processRequestProperty = RegisterProperty<bool>(p => p.ProcessRequest);
        /// <summary>
        /// Nullable, and read with GetNullableBoolean, so a database null stays null instead of
        /// turning into false.
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<bool>> rTReRunProperty = RegisterProperty<System.Nullable<bool>>(p => p.RTReRun);
		/// <summary>
		/// Only the Fetch worker sets this to true, so it stays false on objects built by the
		/// create paths and tells callers whether the values were read from the database.
		/// </summary>
		public static readonly PropertyInfo<System.Boolean> bFromDBProperty = RegisterProperty<System.Boolean>(c => c.bFromDB);
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>> invoiceGLAIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(p => p.InvoiceGLAId);
		/// <summary>
		/// These nine fields are filled from the fetch row and their accessors use
		/// ReadProperty/LoadProperty, so assigning them runs no rules and does not dirty the
		/// object; neither Child_Insert nor Child_Update sends any of them back.
		/// </summary>
		public static readonly PropertyInfo<System.Decimal> ItemsAmountProperty = RegisterProperty<System.Decimal>(c => c.ItemsAmount);
		public static readonly PropertyInfo<Csla.SmartDate> MinItemDateProperty = RegisterProperty<Csla.SmartDate>(c => c.MinItemDate);
		public static readonly PropertyInfo<System.Boolean> HasScheduleItemsProperty = RegisterProperty<System.Boolean>(c => c.HasScheduleItems);
		public static readonly PropertyInfo<System.Boolean> HasRevMethItemsProperty = RegisterProperty<System.Boolean>(c => c.HasRevMethItems);
		public static readonly PropertyInfo<System.Boolean> ShowScheduleProperty = RegisterProperty<System.Boolean>(c => c.ShowSchedule);
		public static readonly PropertyInfo<System.Boolean> IsFixedFeeParentProperty = RegisterProperty<System.Boolean>(c => c.IsFixedFeeParent);
		public static readonly PropertyInfo<System.Boolean> IsBudgetUsedProperty = RegisterProperty<System.Boolean>(c => c.IsBudgetUsed);
		public static readonly PropertyInfo<System.Boolean> CheckTaskByFixedFeeIdProperty = RegisterProperty<System.Boolean>(c => c.CheckTaskByFixedFeeId);
		public static readonly PropertyInfo<System.Boolean> CheckBilledProperty = RegisterProperty<System.Boolean>(c => c.CheckBilled);
		/// <summary>
		/// The four child lists are registered with explicit name strings instead of lambdas, so
		/// the compiler does not check them against the property names; renaming a property,
		/// including the FixedFeeScheldules spelling, means changing its string too.
		/// </summary>
		public static readonly PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList> ScheduleMilestonesProperty = RegisterProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(new PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>("ScheduleMilestones"));
		public static readonly PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList> FixedFeeScheldulesProperty = RegisterProperty<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList>(new PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList>("FixedFeeScheldules"));
		public static readonly PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList> MilestonesProperty = RegisterProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(new PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>("Milestones"));
		public static readonly PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList> SplitBillOverridesProperty = RegisterProperty<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList>(new PropertyInfo<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList>("SplitBillOverrides"));
        public System.Guid CustomerId
        {
			get { return GetProperty<System.Guid>(customerIdProperty); }
			set { SetProperty<System.Guid>(customerIdProperty, value); }
        }

        public System.Guid EngagementID
        {
			get { return GetProperty<System.Guid>(engagementIDProperty); }
			set { SetProperty<System.Guid>(engagementIDProperty, value); }
        }

        public System.Guid FixedFeeID
        {
			get { return GetProperty<System.Guid>(fixedFeeIDProperty); }
			set { SetProperty<System.Guid>(fixedFeeIDProperty, value); }
        }

        /// <summary>
        /// SmartDate fields are saved through DBValue, so an empty date goes to the database as
        /// null rather than as a minimum date.
        /// </summary>
        public Csla.SmartDate BillingDate
        {
			get { return GetProperty<Csla.SmartDate>(billingDateProperty); }
			set { SetProperty<Csla.SmartDate>(billingDateProperty, value); }
        }

        /// <summary>
        /// Nullable; in split-by-amount mode the override amounts must add up to exactly this
        /// value, and a null here never equals a sum, so the split-bill rule then always reports a
        /// mismatch.
        /// </summary>
        public System.Nullable<decimal> BillingAmount
        {
			get { return GetProperty<System.Nullable<decimal>>(billingAmountProperty); }
			set { SetProperty<System.Nullable<decimal>>(billingAmountProperty, value); }
        }

        public string Deliverable
        {
			get { return GetProperty<string>(deliverableProperty); }
			set { SetProperty<string>(deliverableProperty, value); }
        }

		/// <summary>
		/// Once Billed is true, any change to SplitBillOverrides makes the split-bill rule fail
		/// with its billed message before any other check runs.
		/// </summary>
		public bool Billed
        {
			get { return GetProperty<bool>(billedProperty); }
			set { SetProperty<bool>(billedProperty, value); }
        }

        public string UserDefinedFixedFeeID
        {
			get { return GetProperty<string>(userDefinedFixedFeeIDProperty); }
			set { SetProperty<string>(userDefinedFixedFeeIDProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> WorkLocationGroupId
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationGroupIdProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationGroupIdProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> WorkLocationId
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationIdProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationIdProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> WorkCodeCategoryID
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeCategoryIDProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeCategoryIDProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> WorkCodeID
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeIDProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeIDProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>> RevenueMethod
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>>(revenueMethodProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>>(revenueMethodProperty, value); }
        }

        public System.Nullable<decimal> Ppc
        {
			get { return GetProperty<System.Nullable<decimal>>(ppcProperty); }
			set { SetProperty<System.Nullable<decimal>>(ppcProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> DrGL
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CrGL
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty, value); }
        }

		public bool Prepaid
        {
			get { return GetProperty<bool>(prepaidProperty); }
			set { SetProperty<bool>(prepaidProperty, value); }
        }

		public bool Capital
        {
			get { return GetProperty<bool>(capitalProperty); }
			set { SetProperty<bool>(capitalProperty, value); }
        }

		/// <summary>
		/// When true and any split-bill override exists, the split-bill rule reports an error
		/// instead of checking the totals.
		/// </summary>
		public bool DoNotInvoice
        {
			get { return GetProperty<bool>(doNotInvoiceProperty); }
			set { SetProperty<bool>(doNotInvoiceProperty, value); }
        }

		public bool InvoiceWhenTaskCompleted
        {
			get { return GetProperty<bool>(invoiceWhenTaskCompletedProperty); }
			set { SetProperty<bool>(invoiceWhenTaskCompletedProperty, value); }
        }

		public bool ScheduleItem
        {
			get { return GetProperty<bool>(scheduleItemProperty); }
			set { SetProperty<bool>(scheduleItemProperty, value); }
        }

		public bool AllowTaskLink
        {
			get { return GetProperty<bool>(allowTaskLinkProperty); }
			set { SetProperty<bool>(allowTaskLinkProperty, value); }
        }

        /// <summary>
        /// Loaded with the parent's deliverable as display text; insert and update read its DBValue
        /// with no null check, so the field itself must not be null when saving.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> ParentFixedFeeId
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(parentFixedFeeIdProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(parentFixedFeeIdProperty, value); }
        }

        public Csla.SmartDate CreatedOn
        {
			get { return GetProperty<Csla.SmartDate>(createdOnProperty); }
			set { SetProperty<Csla.SmartDate>(createdOnProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CreatedBy
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(createdByProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(createdByProperty, value); }
        }

        public Csla.SmartDate UpdatedOn
        {
			get { return GetProperty<Csla.SmartDate>(updatedOnProperty); }
			set { SetProperty<Csla.SmartDate>(updatedOnProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>> UpdatedBy
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(updatedByProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(updatedByProperty, value); }
        }

        /// <summary>
        /// TotalRevenue through RRUpdate, and SplitBillPercent, InvoicedAmount and the hours and
        /// request fields below, are loaded by Fetch but sent by neither Child_Insert nor
        /// Child_Update, so assigning them dirties the object without those values reaching the
        /// database through this class.
        /// </summary>
        public System.Nullable<decimal> TotalRevenue
        {
            get { return GetProperty<System.Nullable<decimal>>(totalRevenueProperty); }
            set { SetProperty<System.Nullable<decimal>>(totalRevenueProperty, value); }
        }

        public System.Nullable<decimal> RevTent
        {
            get { return GetProperty<System.Nullable<decimal>>(revTentProperty); }
            set { SetProperty<System.Nullable<decimal>>(revTentProperty, value); }
        }

        public System.Nullable<decimal> RevPrev
        {
            get { return GetProperty<System.Nullable<decimal>>(revPrevProperty); }
            set { SetProperty<System.Nullable<decimal>>(revPrevProperty, value); }
        }

        public Csla.SmartDate RevPrevDate
        {
            get { return GetProperty<Csla.SmartDate>(revPrevDateProperty); }
            set { SetProperty<Csla.SmartDate>(revPrevDateProperty, value); }
        }

        public System.Nullable<decimal> RevRec
        {
            get { return GetProperty<System.Nullable<decimal>>(revRecProperty); }
            set { SetProperty<System.Nullable<decimal>>(revRecProperty, value); }
        }

        public Csla.SmartDate RevRecDate
        {
            get { return GetProperty<Csla.SmartDate>(revRecDateProperty); }
            set { SetProperty<Csla.SmartDate>(revRecDateProperty, value); }
        }

        public System.Nullable<decimal> RevAdj
        {
            get { return GetProperty<System.Nullable<decimal>>(revAdjProperty); }
            set { SetProperty<System.Nullable<decimal>>(revAdjProperty, value); }
        }

        public bool RRUpdate
        {
            get { return GetProperty<bool>(rRUpdateProperty); }
            set { SetProperty<bool>(rRUpdateProperty, value); }
        }

		public decimal SplitBillPercent
        {
			get { return GetProperty<decimal>(splitBillPercentProperty); }
			set { SetProperty<decimal>(splitBillPercentProperty, value); }
        }

        public decimal InvoicedAmount
        {
            get { return GetProperty<decimal>(invoicedAmountProperty); }
            set { SetProperty<decimal>(invoicedAmountProperty, value); }
        }

        public bool Updated
        {
            get { return GetProperty<bool>(updatedProperty); }
            set { SetProperty<bool>(updatedProperty, value); }
        }

        public bool Process
        {
            get { return GetProperty<bool>(processProperty); }
            set { SetProperty<bool>(processProperty, value); }
        }

        public decimal TotalHours
        {
            get { return GetProperty<decimal>(totalHoursProperty); }
            set { SetProperty<decimal>(totalHoursProperty, value); }
        }

        public bool Deleted
        {
            get { return GetProperty<bool>(deletedProperty); }
            set { SetProperty<bool>(deletedProperty, value); }
        }

        public Csla.SmartDate ParentDate
        {
            get { return GetProperty<Csla.SmartDate>(parentDateProperty); }
            set { SetProperty<Csla.SmartDate>(parentDateProperty, value); }
        }

        public decimal TotalRequestHours
        {
            get { return GetProperty<decimal>(totalRequestHoursProperty); }
            set { SetProperty<decimal>(totalRequestHoursProperty, value); }
        }

        public bool UpdatedRequest
        {
            get { return GetProperty<bool>(updatedRequestProperty); }
            set { SetProperty<bool>(updatedRequestProperty, value); }
        }

        public bool ProcessRequest
        {
            get { return GetProperty<bool>(processRequestProperty); }
            set { SetProperty<bool>(processRequestProperty, value); }
        }

        public System.Nullable<bool> RTReRun
        {
            get { return GetProperty<System.Nullable<bool>>(rTReRunProperty); }
            set { SetProperty<System.Nullable<bool>>(rTReRunProperty, value); }
        }

		public System.Boolean bFromDB
		{
			get { return GetProperty<System.Boolean>(bFromDBProperty); }
			set { SetProperty<System.Boolean>(bFromDBProperty, value); }
		}

        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>> InvoiceGLAId
        {
			get { return GetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(invoiceGLAIdProperty); }
			set { SetProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(invoiceGLAIdProperty, value); }
        }

		public System.Decimal ItemsAmount
		{
			get { return ReadProperty<System.Decimal>(ItemsAmountProperty); }
			set { LoadProperty<System.Decimal>(ItemsAmountProperty, value); }
		}

		public Csla.SmartDate MinItemDate
		{
			get { return ReadProperty<Csla.SmartDate>(MinItemDateProperty); }
			set { LoadProperty<Csla.SmartDate>(MinItemDateProperty, value); }
		}

		public System.Boolean HasScheduleItems
		{
			get { return ReadProperty<System.Boolean>(HasScheduleItemsProperty); }
			set { LoadProperty<System.Boolean>(HasScheduleItemsProperty, value); }
		}

		public System.Boolean HasRevMethItems
		{
			get { return ReadProperty<System.Boolean>(HasRevMethItemsProperty); }
			set { LoadProperty<System.Boolean>(HasRevMethItemsProperty, value); }
		}

		public System.Boolean ShowSchedule
		{
			get { return ReadProperty<System.Boolean>(ShowScheduleProperty); }
			set { LoadProperty<System.Boolean>(ShowScheduleProperty, value); }
		}

		public System.Boolean IsFixedFeeParent
		{
			get { return ReadProperty<System.Boolean>(IsFixedFeeParentProperty); }
			set { LoadProperty<System.Boolean>(IsFixedFeeParentProperty, value); }
		}

		public System.Boolean IsBudgetUsed
		{
			get { return ReadProperty<System.Boolean>(IsBudgetUsedProperty); }
			set { LoadProperty<System.Boolean>(IsBudgetUsedProperty, value); }
		}

		public System.Boolean CheckTaskByFixedFeeId
		{
			get { return ReadProperty<System.Boolean>(CheckTaskByFixedFeeIdProperty); }
			set { LoadProperty<System.Boolean>(CheckTaskByFixedFeeIdProperty, value); }
		}

		public System.Boolean CheckBilled
		{
			get { return ReadProperty<System.Boolean>(CheckBilledProperty); }
			set { LoadProperty<System.Boolean>(CheckBilledProperty, value); }
		}

		/// <summary>
		/// Starts as the empty list from InitializeLists; DataPortal_Fetch attaches schedule
		/// milestones to each FixedFeeScheduleEntity's own ScheduleMilestones instead, so this list
		/// stays empty after a fetch.
		/// </summary>
		public Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList ScheduleMilestones
		{
			get { return GetProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(ScheduleMilestonesProperty); }
			set { SetProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(ScheduleMilestonesProperty, value); }
		}

		/// <summary>
		/// Filled from the second result set; DataPortal_Fetch looks schedules up here by id to
		/// attach their milestones and overrides, and both validation rules loop over it.
		/// </summary>
		public Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList FixedFeeScheldules
		{
			get { return GetProperty<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList>(FixedFeeScheldulesProperty); }
			set { SetProperty<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList>(FixedFeeScheldulesProperty, value); }
		}

		/// <summary>
		/// Filled from the third result set of DataPortal_Fetch.
		/// </summary>
		public Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList Milestones
		{
			get { return GetProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(MilestonesProperty); }
			set { SetProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(MilestonesProperty, value); }
		}

		/// <summary>
		/// Filled from the fifth result set; the split-bill rule decides the split mode from its
		/// first item and checks totals across all of its items.
		/// </summary>
		public Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList SplitBillOverrides
		{
			get { return GetProperty<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList>(SplitBillOverridesProperty); }
			set { SetProperty<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList>(SplitBillOverridesProperty, value); }
		}

		/// <summary>
		/// Keyed by string and created empty on each new instance, including instances built by the
		/// data portal.
		/// </summary>
		public Csla.Core.MobileDictionary<String, Albezo.CommonServices.Shared.IDataField> OriginalValues = new Csla.Core.MobileDictionary<String, Albezo.CommonServices.Shared.IDataField>();
		#endregion
		#region Construction & finalization

		/// <summary>
		/// Runs the base rules first, then has BusinessRulesLoaderCommand return page content and
		/// metadata for a fixed list of nine string keys under the type name "FixedFeeEntity", and
		/// passes both to AddRules. In CSLA 4 this method runs once per type, so the command
		/// executes on first use of the type rather than for every object.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
			var fieldPath = new Csla.Core.MobileList<string>() { "99999", "99998", "91686", "75000", "91928", "90879", "62282", "93392", "93390" };
			var command = Albezo.CommonServices.BO.Rules.BusinessRulesLoaderCommand.Execute(fieldPath, "FixedFeeEntity");
			AddRules(command.PageContent, command.MetaData);
		}		
		
		/// <summary>
		/// Metadata-driven rules are added only when the command returned metadata, and the two
		/// custom rules only when it returned page content; with null page content neither the
		/// revenue-method check nor the split-bill check is registered for the type.
		/// </summary>
		private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{
			if (metaData != null)
			{
				metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
			}
			if (pc != null)
			{
				// Both rules are built without a primary property, so they are object-level rules,
				// evaluated by CheckRules and again by CheckObjectRules in OnChildChanged.
				BusinessRules.AddRule(new ValidateRevMethodForFixedFeeANDFixedFeeSchduleListRule(string.Empty, string.Empty, -1));
                BusinessRules.AddRule(new ValidateSplitBillingOverrideRule(null, string.Empty, -1));
			}
		}

		/// <summary>
		/// Turning off CSLA's IEditableObject support means BeginEdit, CancelEdit and EndEdit calls
		/// from data binding do not take or restore undo snapshots of this object.
		/// </summary>
		public FixedFeeEntity()
		{
			DisableIEditableObject = true;
		}

		/// <summary>
		/// Sends a CriteriaNewFixedFee holding the three ids through the data portal to
		/// DataPortal_Create; the fee id comes from the caller and nothing here generates one.
		/// </summary>
		public static FixedFeeEntity NewFixedFee(System.Guid customerId, System.Guid engagementId, System.Guid newEngagementFixedFeeId)
		{
			return Csla.DataPortal.Create<Albezo.BusinessServices.Engagement.FixedFeeEntity>(new CriteriaNewFixedFee(customerId, engagementId, newEngagementFixedFeeId));
		}

		/// <summary>
		/// Goes through the data portal to DataPortal_Fetch, which raises RecordNotFoundException
		/// when the stored procedure returns no row for the id.
		/// </summary>
		public static FixedFeeEntity GetFixedFee(System.Guid id)
		{
			return Csla.DataPortal.Fetch<Albezo.BusinessServices.Engagement.FixedFeeEntity>(new Csla.SingleCriteria<FixedFeeEntity, System.Guid>(id));
		}

		/// <summary>
		/// Used while a parent reads its own result set: FetchChild goes to Child_Fetch, which
		/// reads columns of the reader's current row, so the caller must already have advanced the
		/// reader with Read().
		/// </summary>
		internal static Albezo.BusinessServices.Engagement.FixedFeeEntity GetItem(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return Csla.DataPortal.FetchChild<FixedFeeEntity>(reader);
		}

		/// <summary>
		/// Gives all four child lists fresh empty instances through LoadProperty, so no rules run
		/// and the object is not dirtied; DataPortal_Fetch later replaces three of them with
		/// database contents.
		/// </summary>
		protected void InitializeLists()
		{
			LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(ScheduleMilestonesProperty, FixedFeeMilestoneEntityList.NewList());
			LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList>(FixedFeeScheldulesProperty, FixedFeeScheduleEntityList.NewList());
			LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(MilestonesProperty, FixedFeeMilestoneEntityList.NewList());
			LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList>(SplitBillOverridesProperty, FixedFeeSplitBillOverrideEntityList.NewList());
		}


		#region Data Access

		/// <summary>
		/// Same steps as DataPortal_Create, used when a parent creates this object as a child;
		/// RunLocal keeps it on the calling side without a round trip to an application server, and
		/// the final CheckRules gives the new object its initial broken-rule state.
		/// </summary>
		[Csla.RunLocalAttribute()]
		protected void Child_Create(CriteriaNewFixedFee criteria)
		{
			base.InitializeIdentityFields();
			InitializeLists();
			LoadProperty<System.Guid>(customerIdProperty, criteria.CustomerId);
			LoadProperty<System.Guid>(engagementIDProperty, criteria.EngagementId);
			LoadProperty<System.Guid>(fixedFeeIDProperty, criteria.EngagementFixedFeeId);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Called by the CSLA .NET data portal when creating a new BusinessBase object.
		/// </summary>
		[Csla.RunLocalAttribute()]
		protected void DataPortal_Create(CriteriaNewFixedFee criteria)
		{
			// Body identical to Child_Create; a change to one of them needs the same change in the
			// other.
			base.InitializeIdentityFields();
			InitializeLists();
			LoadProperty<System.Guid>(customerIdProperty, criteria.CustomerId);
			LoadProperty<System.Guid>(engagementIDProperty, criteria.EngagementId);
			LoadProperty<System.Guid>(fixedFeeIDProperty, criteria.EngagementFixedFeeId);
			BusinessRules.CheckRules();
		}
		/// <summary>
		///  Called by the CSLA .NET data portal when fetching a BusinessBase object
		/// </summary>
		/// <param name="criteria">Id of the fixed fee to be fetched</param>
		protected void DataPortal_Fetch(Csla.SingleCriteria<FixedFeeEntity, System.Guid> criteria)
		{
			// Lists start empty so ScheduleMilestones, which no result set below fills, is
			// non-null once the fetch ends.
			base.InitializeIdentityFields();
			InitializeLists();

			// The stored procedure returns six result sets in this order: the fee row, its
			// schedules, its milestones, schedule milestones, its split-bill overrides and
			// schedule split-bill overrides; each NextResult below moves to the next one, so the
			// reads must follow that order exactly.
			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
			using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daFixedFeeEdit_GetPK"))
			{
				db.AddInParameter(dbCommand, "@FixedFeeId", DbType.Guid, criteria.Value);
				// LoggedInUser and Language must both be in the CSLA global context: a missing
				// entry fails on ToString, and new Guid throws FormatException when the user value
				// is not a GUID string.
				db.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));            
                db.AddInParameter(dbCommand, "@Language", DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                using (Albezo.CommonServices.BO.Data.CPSafeDataReader dr = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					// Only the first row of the first result set is read; when there is none,
					// RecordNotFoundException stops the fetch before any child list is loaded.
					if (dr.Read())
					{
						Fetch(dr);
					}
					else
					{
						throw new Albezo.CommonServices.BO.RecordNotFoundException();
					}

					dr.NextResult(); //Schedules
					LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeScheduleEntityList>(FixedFeeScheldulesProperty, FixedFeeScheduleEntityList.GetList(dr));

					dr.NextResult(); //EngagementFixedFeeMilestone
					LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeMilestoneEntityList>(MilestonesProperty, FixedFeeMilestoneEntityList.GetList(dr));

					dr.NextResult(); //Schedule Milestones
                    // Schedule-milestone rows arrive grouped by FixedFeeId. At each change of id
                    // the schedule is looked up once in FixedFeeScheldules and its list's change
                    // events are turned off while its rows are added, then turned back on when the
                    // group ends. For rows with ids A, A, B: A is found and gets two milestones
                    // quietly, A's events come back on, B is found and gets one, and B's events
                    // come back on after the loop.
                    FixedFeeScheduleEntity fixedFeeScheduleEntity = null;
                    System.Guid scheduleKey = System.Guid.Empty;
                    while (dr.Read())
                    {
                        // Comparing with the previous key detects a group boundary; rows for one
                        // schedule that are not adjacent still land in the right list, each run
                        // costing one more lookup.
                        if (!scheduleKey.Equals(dr.GetGuid("FixedFeeId")))
                        {
                            scheduleKey = dr.GetGuid("FixedFeeId");

                            if (fixedFeeScheduleEntity != null)
                            {
                                fixedFeeScheduleEntity.ScheduleMilestones.RaiseListChangedEvents = true;
                            }
                            fixedFeeScheduleEntity = this.FixedFeeScheldules.FindFixedFeeScheduleItem(scheduleKey);
                            // The lookup result is used without a null check, so every FixedFeeId
                            // in this result set must match a schedule loaded from the second
                            // result set.
                            fixedFeeScheduleEntity.ScheduleMilestones.RaiseListChangedEvents = false;
                        }
                        fixedFeeScheduleEntity.ScheduleMilestones.Add(MilestoneEntity.GetItem(dr));
                    }
                    // The last group never sees a key change, so its events are restored here;
                    // with no rows the entity is still null and nothing happens.
                    if (fixedFeeScheduleEntity != null)
                    {
                        fixedFeeScheduleEntity.ScheduleMilestones.RaiseListChangedEvents = true;
                    }

					dr.NextResult(); //Split bill overrides
					LoadProperty<Albezo.BusinessServices.Engagement.FixedFeeSplitBillOverrideEntityList>(SplitBillOverridesProperty, FixedFeeSplitBillOverrideEntityList.GetList(dr));
                    dr.NextResult(); //Schedule Split Bill Overrides					
					// Same grouping as the milestone loop, but keyed on EngagementFixedFeeId and
					// filling each schedule's ScheduleSplitBillOverrides.
					while (dr.Read())
					{
						if (!scheduleKey.Equals(dr.GetGuid("EngagementFixedFeeId")))
						{
                            scheduleKey = dr.GetGuid("EngagementFixedFeeId");

                            if (fixedFeeScheduleEntity != null)
                            {
                                fixedFeeScheduleEntity.ScheduleSplitBillOverrides.RaiseListChangedEvents = true;
                            }
                            fixedFeeScheduleEntity = this.FixedFeeScheldules.FindFixedFeeScheduleItem(scheduleKey);
                            fixedFeeScheduleEntity.ScheduleSplitBillOverrides.RaiseListChangedEvents = false;
						}
                        fixedFeeScheduleEntity.ScheduleSplitBillOverrides.Add(FixedFeeSplitBillOverrideEntity.GetItem(dr));
					}
                    if (fixedFeeScheduleEntity != null)
                    {
                        fixedFeeScheduleEntity.ScheduleSplitBillOverrides.RaiseListChangedEvents = true;
                    }
                }
			}
			// Rules run only after every result set is loaded, so the split-bill and
			// revenue-method checks see the schedules and overrides.
			BusinessRules.CheckRules();
		}

		/// <summary>
		///  Called by the CSLA .NET when fetching a BusinessBase or BusinessCollectionBase child object
		/// </summary>
		/// <param name="reader">DataReader to be used in hydrating object</param>
		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			// Unlike DataPortal_Fetch, only the scalar columns of the reader's current row are
			// read, so all four child lists stay the empty ones from InitializeLists.
			base.InitializeIdentityFields();
			InitializeLists();
			Fetch(reader);
			BusinessRules.CheckRules();
		}

		// Private Fetch worker method so that all Fetch methods can load properties with same code block
		private void Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
            // Shared by both fetch paths, so the reader must supply every column named below,
            // including those behind the display-only fields; CreatedBy and UpdatedBy each take an
            // id, a name and an alternate name column.
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(createdByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<Guid>>>(updatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));

			LoadProperty<System.Guid>(customerIdProperty, reader.GetGuid("CustomerId"));
			LoadProperty<System.Guid>(engagementIDProperty, reader.GetGuid("EngagementID"));
			LoadProperty<System.Guid>(fixedFeeIDProperty, reader.GetGuid("FixedFeeID"));
			LoadProperty<Csla.SmartDate>(billingDateProperty, reader.GetSmartDate("BillingDate"));
			LoadProperty<System.Nullable<decimal>>(billingAmountProperty, reader.GetNullableDecimal("BillingAmount"));
			LoadProperty<string>(deliverableProperty, reader.GetString("Deliverable"));
			LoadProperty<bool>(billedProperty, reader.GetBoolean("Billed"));
            LoadProperty<Csla.SmartDate>(createdOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty<Csla.SmartDate>(updatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>>(revenueMethodProperty, reader.GetNullableKeyField("RevenueMethod", "RevenueMethodDescription"));
            LoadProperty<System.Nullable<decimal>>(totalRevenueProperty, reader.GetNullableDecimal("TotalRevenue"));
            LoadProperty<System.Nullable<decimal>>(ppcProperty, reader.GetNullableDecimal("PPC"));
            LoadProperty<System.Nullable<decimal>>(revTentProperty, reader.GetNullableDecimal("RevTent"));
            LoadProperty<System.Nullable<decimal>>(revPrevProperty, reader.GetNullableDecimal("RevPrev"));
            LoadProperty<Csla.SmartDate>(revPrevDateProperty, reader.GetSmartDate("RevPrevDate"));
            LoadProperty<System.Nullable<decimal>>(revRecProperty, reader.GetNullableDecimal("RevRec"));
            LoadProperty<Csla.SmartDate>(revRecDateProperty, reader.GetSmartDate("RevRecDate"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty, reader.GetIdentityField("DrGL", "DrGLDescription"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty, reader.GetIdentityField("CrGL", "CrGLDescription"));
            LoadProperty<System.Nullable<decimal>>(revAdjProperty, reader.GetNullableDecimal("RevAdj"));
            LoadProperty<bool>(rRUpdateProperty, reader.GetBoolean("RRUpdate"));
            LoadProperty<string>(userDefinedFixedFeeIDProperty, reader.GetString("UserDefinedFixedFeeID"));
			LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeCategoryIDProperty, reader.GetIdentityField("WorkCodeCategoryID", "WorkCodeCategoryName"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeIDProperty, reader.GetIdentityField("WorkCodeID", "WorkCodeName"));
            LoadProperty<bool>(prepaidProperty, reader.GetBoolean("Prepaid"));
			LoadProperty<decimal>(splitBillPercentProperty, reader.GetDecimal("SplitBillPercent"));            
            LoadProperty<decimal>(invoicedAmountProperty, reader.GetDecimal("InvoicedAmount"));
            LoadProperty<bool>(capitalProperty, reader.GetBoolean("Capital"));
            LoadProperty<bool>(updatedProperty, reader.GetBoolean("Updated"));
            LoadProperty<bool>(processProperty, reader.GetBoolean("Process"));
            LoadProperty<decimal>(totalHoursProperty, reader.GetDecimal("TotalHours"));
            LoadProperty<bool>(deletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty<bool>(doNotInvoiceProperty, reader.GetBoolean("DoNotInvoice"));
			LoadProperty<bool>(invoiceWhenTaskCompletedProperty, reader.GetBoolean("InvoiceWhenTaskCompleted"));
            LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(parentFixedFeeIdProperty, reader.GetIdentityField("ParentFixedFeeId", "ParentDeliverable"));
            LoadProperty<Csla.SmartDate>(parentDateProperty, reader.GetSmartDate("ParentDate"));
            LoadProperty<decimal>(totalRequestHoursProperty, reader.GetDecimal("TotalRequestHours"));
            LoadProperty<bool>(updatedRequestProperty, reader.GetBoolean("UpdatedRequest"));
            LoadProperty<bool>(processRequestProperty, reader.GetBoolean("ProcessRequest"));
            LoadProperty<bool>(scheduleItemProperty, reader.GetBoolean("ScheduleItem"));
			LoadProperty<bool>(allowTaskLinkProperty, reader.GetBoolean("AllowTaskLink"));
            LoadProperty<System.Nullable<bool>>(rTReRunProperty, reader.GetNullableBoolean("RTReRun"));
			// The only place this flag becomes true, marking the object as loaded from the
			// database.
			LoadProperty<System.Boolean>(bFromDBProperty, true);

			LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(invoiceGLAIdProperty, reader.GetNullableIdentityField("InvoiceGLAId", "InvoiceGLA"));
			LoadProperty<System.Decimal>(ItemsAmountProperty, reader.GetDecimal("ItemsAmount"));
			// MinItemDate is read as a plain DateTime and converted to SmartDate, unlike the date
			// columns above, which use GetSmartDate.
			LoadProperty<Csla.SmartDate>(MinItemDateProperty, reader.GetDateTime("MinItemDate"));
			LoadProperty<System.Boolean>(HasScheduleItemsProperty, reader.GetBoolean("HasScheduleItems"));
			LoadProperty<System.Boolean>(HasRevMethItemsProperty, reader.GetBoolean("HasRevMethItems"));
			LoadProperty<System.Boolean>(ShowScheduleProperty, reader.GetBoolean("ShowSchedule"));
			LoadProperty<System.Boolean>(IsFixedFeeParentProperty, reader.GetBoolean("IsFixedFeeParent"));
			LoadProperty<System.Boolean>(IsBudgetUsedProperty, reader.GetBoolean("IsBudgetUsed"));
			LoadProperty<System.Boolean>(CheckTaskByFixedFeeIdProperty, reader.GetBoolean("CheckTaskByFixedFeeId"));
			LoadProperty<System.Boolean>(CheckBilledProperty, reader.GetBoolean("CheckBilled"));
		}

		/// <summary>
		/// Called by the CSLA .NET data portal when inserting a new BusinessBase or BusinessCollectionBase child object.
		/// </summary>
		protected void Child_Insert()
		{
			// CreatedBy is overwritten with the logged-in user before any parameter is built, so
			// @CreatedBy always carries the current user's id whatever the object held before.
			LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(createdByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
			// Opens its own connection and transaction rather than joining one from a caller, so
			// this fee and its child XML commit or roll back together but apart from siblings
			// saved by the same parent.
			using (SqlConnection connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				DbTransaction transaction = connection.BeginTransaction();
				try
				{
					// The fee's own id goes in as @FixedFeeID, so it must be set before saving, as
					// NewFixedFee and the create methods do from the criteria.
					using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daFixedFeeSchedule_Insert"))
					{
						dbCommand.Connection = transaction.Connection;
						dbCommand.Transaction = transaction;
						db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, this.ReadProperty<System.Guid>(customerIdProperty));
						db.AddInParameter(dbCommand, "@EngagementID", DbType.Guid, this.ReadProperty<System.Guid>(engagementIDProperty));
						db.AddInParameter(dbCommand, "@FixedFeeID", DbType.Guid, this.ReadProperty<System.Guid>(fixedFeeIDProperty));
						db.AddInParameter(dbCommand, "@BillingDate", DbType.DateTime, this.ReadProperty<Csla.SmartDate>(billingDateProperty).DBValue);
						db.AddInParameter(dbCommand, "@BillingAmount", DbType.Decimal, this.ReadProperty<System.Nullable<decimal>>(billingAmountProperty));
						db.AddInParameter(dbCommand, "@Deliverable", DbType.String, this.ReadProperty<string>(deliverableProperty));
						db.AddInParameter(dbCommand, "@Billed", DbType.Boolean, this.ReadProperty<bool>(billedProperty));
						db.AddInParameter(dbCommand, "@UserDefinedFixedFeeID", DbType.String, this.ReadProperty<string>(userDefinedFixedFeeIDProperty));
						// WorkLocationGroupId through WorkCodeID, ParentFixedFeeId and
						// InvoiceGLAId are read for DBValue without a null check, so these
						// IdentityField values must be non-null, or the call throws
						// NullReferenceException before any SQL runs.
						db.AddInParameter(dbCommand, "@WorkLocationGroupId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationGroupIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkLocationId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkCodeCategoryID", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeCategoryIDProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkCodeID", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeIDProperty).DBValue);
						// A null RevenueMethod field sends a null parameter here, whereas
						// Child_Update sends 0 in the same case; a non-null field sends its
						// DBValue.
						if (this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>>(revenueMethodProperty) == null)
						{
							db.AddInParameter(dbCommand, "@RevenueMethod", DbType.Int32, null);
						}
						else
						{
							db.AddInParameter(dbCommand, "@RevenueMethod", DbType.Int32, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<int>>>(revenueMethodProperty).DBValue);
						}
                        db.AddInParameter(dbCommand, "@PPC", DbType.Decimal, this.ReadProperty<System.Nullable<decimal>>(ppcProperty));
                        // DrGL and CrGL are null-checked, so a missing field becomes a null
                        // parameter rather than an exception.
                        if (this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty) == null)
						{
							db.AddInParameter(dbCommand, "@DrGL", DbType.Guid, null);
						}
						else
						{
							db.AddInParameter(dbCommand, "@DrGL", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty).DBValue);
						}
						if (this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty) == null)
						{
							db.AddInParameter(dbCommand, "@CrGL", DbType.Guid, null);
						}
						else
						{
							db.AddInParameter(dbCommand, "@CrGL", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty).DBValue);
						}
                        db.AddInParameter(dbCommand, "@Prepaid", DbType.Boolean, this.ReadProperty<bool>(prepaidProperty));
                        db.AddInParameter(dbCommand, "@Capital", DbType.Boolean, this.ReadProperty<bool>(capitalProperty));
                        db.AddInParameter(dbCommand, "@DoNotInvoice", DbType.Boolean, this.ReadProperty<bool>(doNotInvoiceProperty));
                        db.AddInParameter(dbCommand, "@InvoiceWhenTaskCompleted", DbType.Boolean, this.ReadProperty<bool>(invoiceWhenTaskCompletedProperty));
                        db.AddInParameter(dbCommand, "@AllowTaskLink", DbType.Boolean, this.ReadProperty<bool>(allowTaskLinkProperty));
                        db.AddInParameter(dbCommand, "@ScheduleItem", DbType.Boolean, this.ReadProperty<bool>(scheduleItemProperty));
						db.AddInParameter(dbCommand, "@ParentFixedFeeId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(parentFixedFeeIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(createdByProperty).DBValue);
						db.AddInParameter(dbCommand, "@InvoiceGLAId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(invoiceGLAIdProperty).DBValue);
						// FieldManager.UpdateChildren passes this <root/> document to each child's
						// data-portal method so the children can add their own nodes; the whole
						// document then goes to the procedure as one XML parameter, so the fee and
						// its child changes are written by a single call.
						XmlDocument xmlChildObjects = new XmlDocument();
						xmlChildObjects.LoadXml("<root/>");
						FieldManager.UpdateChildren(xmlChildObjects, null);

						using (XmlNodeReader reader = new XmlNodeReader(xmlChildObjects))
						{
							db.AddInParameter(dbCommand, "@XmlChildObjects", DbType.Xml, new SqlXml(reader));
						}

						dbCommand.ExecuteNonQuery();
					}
					// Commit follows the one procedure call, so the fee row and every child change
					// in the XML are saved together.
					transaction.Commit();
				}
				catch (Exception)
				{
					transaction.Rollback();
					throw;
				}
				connection.Close();
			}
		}
		/// <summary>
		/// Called by the CSLA .NET data portal when updating a BusinessBase or BusinessCollectionBase child object .
		/// </summary>
		protected void Child_Update()
		{
			// Stamps UpdatedBy with the logged-in user's id before building parameters; unlike
			// insert, CustomerId and CreatedBy are not sent, so this path cannot change them.
			LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(updatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				DbTransaction transaction = connection.BeginTransaction();
				try
				{
					// Same connection, transaction and child-XML pattern as Child_Insert; a field
					// added to one parameter list usually needs adding to the other as well.
					using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daFixedFeeSchedule_Update"))
					{
						dbCommand.Connection = transaction.Connection;
						dbCommand.Transaction = transaction;
						db.AddInParameter(dbCommand, "@EngagementID", DbType.Guid, this.ReadProperty<System.Guid>(engagementIDProperty));
						db.AddInParameter(dbCommand, "@FixedFeeID", DbType.Guid, this.ReadProperty<System.Guid>(fixedFeeIDProperty));
						db.AddInParameter(dbCommand, "@BillingDate", DbType.DateTime, this.ReadProperty<Csla.SmartDate>(billingDateProperty).DBValue);
						db.AddInParameter(dbCommand, "@BillingAmount", DbType.Decimal, this.ReadProperty<System.Nullable<decimal>>(billingAmountProperty));
						db.AddInParameter(dbCommand, "@Deliverable", DbType.String, this.ReadProperty<string>(deliverableProperty));
						db.AddInParameter(dbCommand, "@Billed", DbType.Boolean, this.ReadProperty<bool>(billedProperty));
						db.AddInParameter(dbCommand, "@UserDefinedFixedFeeID", DbType.String, this.ReadProperty<string>(userDefinedFixedFeeIDProperty));
						db.AddInParameter(dbCommand, "@WorkLocationGroupId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationGroupIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkLocationId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workLocationIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkCodeCategoryID", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeCategoryIDProperty).DBValue);
						db.AddInParameter(dbCommand, "@WorkCodeID", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(workCodeIDProperty).DBValue);
						if (this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<int>>>(revenueMethodProperty) == null)
						{
							db.AddInParameter(dbCommand, "@RevenueMethod", DbType.Int32, 0);
						}
						else
						{
							db.AddInParameter(dbCommand, "@RevenueMethod", DbType.Int32, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<int?>>(revenueMethodProperty).DBValue);
						}
                        db.AddInParameter(dbCommand, "@PPC", DbType.Decimal, this.ReadProperty<Nullable<decimal>>(ppcProperty));
						if (this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty) == null)
						{
							db.AddInParameter(dbCommand, "@DrGL", DbType.Guid, null);
						}
						else
						{
							db.AddInParameter(dbCommand, "@DrGL", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(drGLProperty).DBValue);
						}
						if (this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty) == null)
						{
							db.AddInParameter(dbCommand, "@CrGL", DbType.Guid, null);
						}
						else
						{
							db.AddInParameter(dbCommand, "@CrGL", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(crGLProperty).DBValue);
						}
						db.AddInParameter(dbCommand, "@Prepaid", DbType.Boolean, this.ReadProperty<bool>(prepaidProperty));
						db.AddInParameter(dbCommand, "@Capital", DbType.Boolean, this.ReadProperty<bool>(capitalProperty));
						db.AddInParameter(dbCommand, "@DoNotInvoice", DbType.Boolean, this.ReadProperty<bool>(doNotInvoiceProperty));
						db.AddInParameter(dbCommand, "@InvoiceWhenTaskCompleted", DbType.Boolean, this.ReadProperty<bool>(invoiceWhenTaskCompletedProperty));
						db.AddInParameter(dbCommand, "@AllowTaskLink", DbType.Boolean, this.ReadProperty<bool>(allowTaskLinkProperty));
						db.AddInParameter(dbCommand, "@ScheduleItem", DbType.Boolean, this.ReadProperty<bool>(scheduleItemProperty));
						db.AddInParameter(dbCommand, "@ParentFixedFeeId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid>>(parentFixedFeeIdProperty).DBValue);
						db.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(updatedByProperty).DBValue);
						db.AddInParameter(dbCommand, "@InvoiceGLAId", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(invoiceGLAIdProperty).DBValue);
						XmlDocument xmlChildObjects = new XmlDocument();
						xmlChildObjects.LoadXml("<root/>");
						// Child changes ride in the same XML parameter, so they are saved inside
						// this update's transaction and undone with it on failure.
						FieldManager.UpdateChildren(xmlChildObjects, null);

						using (XmlNodeReader reader = new XmlNodeReader(xmlChildObjects))
						{
							db.AddInParameter(dbCommand, "@XmlChildObjects", DbType.Xml, new SqlXml(reader));
						}

						dbCommand.ExecuteNonQuery();
					}
					transaction.Commit();
				}
				catch (Exception)
				{
					transaction.Rollback();
					throw;
				}
				connection.Close();
			}
		}
        /// <summary>
		/// Called by the CSLA .NET data portal when deleting a BusinessBase or BusinessCollectionBase object .
		/// </summary>
        protected void Child_DeleteSelf()
        {
            // CSLA calls this for a deleted child that already exists in the database; it passes
            // this object's own FixedFeeID to Child_Delete.
            Child_Delete(new SingleCriteria<FixedFeeEntity, System.Guid>(this.ReadProperty<System.Guid>(fixedFeeIDProperty)));
        }

        /// <summary>
		/// Called by the CSLA .NET data portal when deleting a BusinessBase or BusinessBaseCollection object .
		/// </summary>
		protected void Child_Delete(Csla.SingleCriteria<FixedFeeEntity, System.Guid> criteria)
		{
			// Stamps UpdatedBy with the logged-in user so the delete call carries the current
			// user's id as @updatedBy.
			LoadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(updatedByProperty, new Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
			using (SqlConnection connection = (SqlConnection)db.CreateConnection())
			{
				connection.Open();
				// Unlike insert and update, the delete runs with no explicit transaction and sends
				// no child XML; the procedure receives the fee id wrapped in an XML element
				// instead of a plain GUID parameter.
				using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "daFixedFee_Delete"))
				{
					dbCommand.Connection = connection;
                    // For criteria holding id X the parameter becomes the single element
                    // <FixedFeeScheduleEntity FixedFeeID='X' />, built by string formatting.
                    string strXmlChildObjects = string.Format("<FixedFeeScheduleEntity FixedFeeID='{0}' />", criteria.Value.ToString());
                    db.AddInParameter(dbCommand, "@fixedFeeIds", DbType.Xml, strXmlChildObjects);
					db.AddInParameter(dbCommand, "@updatedBy", DbType.Guid, this.ReadProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<System.Nullable<System.Guid>>>(updatedByProperty).DBValue);
					dbCommand.ExecuteNonQuery();
				}
				connection.Close();
			}
		}

        #endregion

        #region Dirty Event

        /// <summary>
        /// Overwritten method in order to check object rules if any items (data rows) are deleted
        /// This is very particular to the split bill gird on the UI where a deletion may result in a validation error.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnChildChanged(Csla.Core.ChildChangedEventArgs e)
        {
            // Only a child change whose property name is "Count" re-runs the object rules,
            // refreshing the split-bill and revenue-method checks when rows are added or removed;
            // other child edits go straight to the base handling, which still raises the change
            // upward.
            if (e.PropertyChangedArgs != null && e.PropertyChangedArgs.PropertyName == "Count")
            {
                this.BusinessRules.CheckObjectRules();
            }
            base.OnChildChanged(e);
        }

        #endregion

		#endregion

		#region Rules
		/// <summary>
		/// Object rule that rejects a fee whose RevenueMethod has an Id while any of its schedules
		/// also has a RevenueMethod Id, so a method may be chosen on the fee or on its schedules
		/// but not on both. The message text comes from page content key "92646" and is added at
		/// most once, because the loop breaks on the first match.
		/// </summary>
		private class ValidateRevMethodForFixedFeeANDFixedFeeSchduleListRule : Albezo.CommonServices.BO.Rules.CPBusinessRule
		{
			public ValidateRevMethodForFixedFeeANDFixedFeeSchduleListRule(string pageContentId, string fieldCaption, int apiErrorCode) : base(null, string.Empty, fieldCaption, apiErrorCode)
			{
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				FixedFeeEntity target = (FixedFeeEntity)context.Target;
				// A null field and a field with a null Id both count as no method, and the error
				// needs a method on the fee and on a schedule. With a fee method set and schedules
				// holding null, 2 and 3, the second schedule raises the error and the third is
				// never checked.
				if (target.RevenueMethod != null)
				{
					if ((target.RevenueMethod.Id) != null)
					{
						foreach (FixedFeeScheduleEntity fxSchedule in target.FixedFeeScheldules)
						{
							if (fxSchedule.RevenueMethod != null)
							{
								if ((fxSchedule.RevenueMethod.Id) != null)
								{
									string errorMessage = PageContentNameValueList.GetStrings(new string[] { "92646" }).GetPageContentValue("92646");
									context.AddErrorResult(errorMessage);
									break;
								}
							}
						}
					}
				}
			}
		}
        
        /// <summary>
        /// Rule to check if SplitBillOverrides is valid.
        /// </summary>
        private class ValidateSplitBillingOverrideRule : Albezo.CommonServices.BO.Rules.CPBusinessRule
        {
            public ValidateSplitBillingOverrideRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Runs only when ExternalClient is true and the fee is dirty and not deleted. A billed
            /// fee with changed overrides, or overrides on a DoNotInvoice fee, each give a single
            /// message; otherwise, when overrides exist, every other finding that applies is joined
            /// into one error. With no overrides and an unbilled fee nothing is reported.
            /// </summary>
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                FixedFeeEntity target = (FixedFeeEntity)context.Target;

                if (target.ExternalClient && target.IsDirty && !target.IsDeleted)
                {
                    string errorMessage = string.Empty;
                    // Billed wins over the other checks: with Billed true and any override
                    // changed, only message 56386 is set, even when the totals are also off.
                    if (target.Billed && target.SplitBillOverrides.IsDirty)
                    {
                        errorMessage = CPBusinessRule.GetMessage("56386");
                    }
                    else if (target.SplitBillOverrides.Count() > 0)
                    {
                        if (target.DoNotInvoice)
                        {
                            errorMessage = CPBusinessRule.GetMessage("56387");
                        }
                        else
                        {
                            // The four message texts are fetched together once per evaluation;
                            // 56388 starts the message and the others are appended after it, each
                            // followed by a space except the last.
                            PageContentNameValueList pageContentNameValue = PageContentNameValueList.GetStrings(new string[] { "56388", "56389", "56390", "56391" });

                            // Any schedule holding its own split-bill overrides sets 56388, so
                            // overrides at both the fee and a schedule level are reported.
                            foreach (FixedFeeScheduleEntity scheduleEntity in target.FixedFeeScheldules)
                            {
                                if (scheduleEntity.ScheduleSplitBillOverrides.Count() > 0)
                                {
                                    errorMessage = pageContentNameValue.GetPageContentValue("56388") + " ";
                                    break;
                                }
                            }

                            // First() has an item because this branch needs Count() > 0, and the
                            // first override's mode decides the mode for all of them: in amount
                            // mode any override with a positive Percentage is flagged, in
                            // percentage mode any with a positive Amount, and either adds 56389
                            // once.
                            bool isSplitAmount = target.SplitBillOverrides.First().SplitByAmount;

                            foreach (FixedFeeSplitBillOverrideEntity splitBillOverride in target.SplitBillOverrides)
                            {
                                if ((isSplitAmount ? splitBillOverride.Percentage : splitBillOverride.Amount) > 0)
                                {
                                    errorMessage += pageContentNameValue.GetPageContentValue("56389") + " ";
                                    break;
                                }
                            }

                            if (isSplitAmount)
                            {
                                // In amount mode the amounts must add up exactly to BillingAmount:
                                // 60 and 40 against 100 pass, while 60 and 30 add 56390; a null
                                // BillingAmount never equals the sum, so it always adds 56390.
                                if (target.SplitBillOverrides.Sum(t => Convert.ToDecimal(t.Amount)) != target.BillingAmount)
                                {
                                    errorMessage += pageContentNameValue.GetPageContentValue("56390") + " ";
                                }
                            }
                            else
                            {
                                // In percentage mode the percentages must total exactly 100: 50
                                // and 50 pass, while 50 and 40 add 56391.
                                if (target.SplitBillOverrides.Sum(t => Convert.ToDecimal(t.Percentage)) != 100)
                                {
                                    errorMessage += pageContentNameValue.GetPageContentValue("56391");
                                }
                            }
                        }
                    }

                    // All findings go into one error result, so each evaluation records at most
                    // one broken rule from this check.
                    if (errorMessage != string.Empty)
                    {
                        context.AddErrorResult(errorMessage);
                    }
                }
            }
        }
		#endregion

		#region Nested CriteriaNewFixedFee
		/// <summary>
		/// Carries the customer, engagement and new fee ids from NewFixedFee to DataPortal_Create
		/// or Child_Create; it is serializable and keeps its values in CSLA managed properties so
		/// it can cross the data portal, and its accessors are internal, so only this assembly
		/// reads or sets them.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaNewFixedFee : CPCriteriaBase<CriteriaNewFixedFee>
		{
            public static readonly PropertyInfo<System.Guid> EngagementFixedFeeIdProperty = RegisterProperty<System.Guid>(c => c.EngagementFixedFeeId);

            internal System.Guid EngagementFixedFeeId
            {
                get { return ReadProperty<System.Guid>(EngagementFixedFeeIdProperty); }
                set { LoadProperty<System.Guid>(EngagementFixedFeeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);

			internal System.Guid EngagementId
			{
				get { return ReadProperty<System.Guid>(EngagementIdProperty); }
				set { LoadProperty<System.Guid>(EngagementIdProperty, value); }
			}

            public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);

			internal System.Guid CustomerId
			{
				get { return ReadProperty<System.Guid>(CustomerIdProperty); }
				set { LoadProperty<System.Guid>(CustomerIdProperty, value); }
			}

			/// <summary>
			/// The parameterless constructor lets serialization rebuild the criteria on the far
			/// side of the data portal.
			/// </summary>
			internal CriteriaNewFixedFee():base()
            {
            }

            /// <summary>
            /// Assigns through the internal setters, which use LoadProperty, so no rules run while
            /// the criteria is filled.
            /// </summary>
            internal CriteriaNewFixedFee(System.Guid customerId, System.Guid engagementId, System.Guid newEngagementFixedFeeId)
            {
                this.CustomerId = customerId;
                this.EngagementId = engagementId;
                this.EngagementFixedFeeId = newEngagementFixedFeeId;
            }
		}
		#endregion
	}
}

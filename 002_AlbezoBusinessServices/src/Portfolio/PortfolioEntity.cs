using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Transactions;

using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared.NameValueLists;

using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Portfolio
{
	/// <summary>
	/// Domain entity object provides a data-bindable object for working with Portfolio business domain objects.
	/// </summary>
	[Serializable()]
	public class PortfolioEntity : CPBusinessBase<PortfolioEntity>, IPropertyTracking, IRecordLock, IMetadata
	{
		#region Business Methods

		#region Properties

		/// <summary>
		/// Get or set the property Portfolio Id.
		/// </summary>
		public Guid PortfolioId { get { return GetProperty(PortfolioIdProperty); } set { SetProperty(PortfolioIdProperty, value); } }
		/// <summary>
		/// Get or set the property Category.
		/// </summary>
		public IdentityField<Guid> PortfolioCategoryId { get { return GetProperty(PortfolioCategoryIdProperty); } set { SetProperty(PortfolioCategoryIdProperty, value); } }
		/// <summary>
		/// Get or set the property Name.
		/// </summary>
		public String Name { get { return GetProperty(NameProperty); } set { SetProperty(NameProperty, value); } }
		/// <summary>
		/// Get or set the property Description.
		/// </summary>
		public String Description { get { return GetProperty(DescriptionProperty); } set { SetProperty(DescriptionProperty, value); } }
		/// <summary>
		/// Get or set the property Created on.
		/// </summary>
		public SmartDate CreatedOn { get { return GetProperty(CreatedOnProperty); } set { SetProperty(CreatedOnProperty, value); } }
		/// <summary>
		/// Get or set the property Created By.
		/// </summary>
		public IdentityField<Guid> CreatedBy { get { return GetProperty(CreatedByProperty); } set { SetProperty(CreatedByProperty, value); } }
		/// <summary>
		/// Get or set the property Updated on.
		/// </summary>
		public SmartDate UpdatedOn { get { return GetProperty(UpdatedOnProperty); } set { SetProperty(UpdatedOnProperty, value); } }
		/// <summary>
		/// Get or set the property Updated By.
		/// </summary>
		public IdentityField<Guid> UpdatedBy { get { return GetProperty(UpdatedByProperty); } set { SetProperty(UpdatedByProperty, value); } }
		/// <summary>
		/// Get or set the property Deleted.
		/// </summary>
		public bool Deleted { get { return GetProperty(DeletedProperty); } set { SetProperty(DeletedProperty, value); } }
		/// <summary>
		/// Portfolio Structure associated with this Portfolio.
		/// </summary>
		public IdentityField<Guid> PfCode1 { get { return GetProperty(PfCode1Property); } set { SetProperty(PfCode1Property, value); } }
		/// <summary>
		/// Portfolio Structure associated with this Portfolio.
		/// </summary>
		public IdentityField<Guid> PfCode2 { get { return GetProperty(PfCode2Property); } set { SetProperty(PfCode2Property, value); } }
		/// <summary>
		/// Portfolio Structure associated with this Portfolio.
		/// </summary>
		public IdentityField<Guid> PfCode3 { get { return GetProperty(PfCode3Property); } set { SetProperty(PfCode3Property, value); } }
		/// <summary>
		/// Get or set the property Portfolio Text 1.
		/// </summary>
		public String PfText1 { get { return GetProperty(PfText1Property); } set { SetProperty(PfText1Property, value); } }
		/// <summary>
		/// Get or set the property Portfolio Text 2.
		/// </summary>
		public String PfText2 { get { return GetProperty(PfText2Property); } set { SetProperty(PfText2Property, value); } }
		/// <summary>
		/// Get or set the property Portfolio Text 3.
		/// </summary>
		public String PfText3 { get { return GetProperty(PfText3Property); } set { SetProperty(PfText3Property, value); } }
		/// <summary>
		/// Base Currency associated with this Portfolio.
		/// </summary>
		public IdentityField<String> BaseCurrency { get { return GetProperty(BaseCurrencyProperty); } set { SetProperty(BaseCurrencyProperty, value); } }
		/// <summary>
		/// Get or set the property Automatic update.
		/// </summary>
		public bool AutomaticUpdate { get { return GetProperty(AutomaticUpdateProperty); } set { SetProperty(AutomaticUpdateProperty, value); } }
		/// <summary>
		/// Get or set the property Selected Criteria.
		/// </summary>
		public String SelectedCriteria { get { return GetProperty(SelectedCriteriaProperty); } set { SetProperty(SelectedCriteriaProperty, value); } }
		/// <summary>
		/// Get or set the property Require Attention.
		/// </summary>
		public bool RequireAttention { get { return GetProperty(RequireAttentionProperty); } set { SetProperty(RequireAttentionProperty, value); } }
		/// <summary>
		/// The Office associated with this entity.
		/// </summary>
		public IdentityField<Guid> FPBillingOfficeId { get { return GetProperty(FPBillingOfficeIdProperty); } set { SetProperty(FPBillingOfficeIdProperty, value); } }
		/// <summary>
		/// Get or set the property Roll Up Portfolio.
		/// </summary>
		public bool RollUpPortfolio { get { return GetProperty(RollUpPortfolioProperty); } set { SetProperty(RollUpPortfolioProperty, value); } }
		/// <summary>
		/// Get or set the property Automatic Remove.
		/// </summary>
		public bool AutomaticRemove { get { return GetProperty(AutomaticRemoveProperty); } set { SetProperty(AutomaticRemoveProperty, value); } }
		/// <summary>
		/// Get or set the property Item Health Calculation.
		/// </summary>
		public String ItemHealthSP { get { return GetProperty(ItemHealthSPProperty); } set { SetProperty(ItemHealthSPProperty, value); } }
		/// <summary>
		/// Get or set the property Portfolio Health  Calculation.
		/// </summary>
		public String OverallHealthSP { get { return GetProperty(OverallHealthSPProperty); } set { SetProperty(OverallHealthSPProperty, value); } }
		/// <summary>
		/// Gets or sets the property for the IsCopy flag.
		/// </summary>
		public bool IsCopy { get { return GetProperty(IsCopyProperty); } set { SetProperty(IsCopyProperty, value); } }
		/// <summary>
		/// Gets or sets the property for the scenario ids value
		/// </summary>
		public String ScenarioIds { get { return GetProperty(ScenarioIdsProperty); } set { SetProperty(ScenarioIdsProperty, value); } }
		/// <summary>
		/// Gets or sets the property for the opportunity ids value
		/// </summary>
		public String OpportunityIds { get { return GetProperty(OpportunityIdsProperty); } set { SetProperty(OpportunityIdsProperty, value); } }
		/// <summary>
		/// Gets the lock information for the record.
		/// </summary>
		public RecordLockEntity RecordLock
		{
			get
			{
				return GetProperty(RecordLockProperty);
			}
		}
		#endregion


        /// <summary>
        /// Calls a method in RecordLockEntity to Lock the current record.
        /// </summary>
        public void AquireLock()
        {
            // The lock is taken under the entity code "POR" and the result kept on this object so
            // RecordLock shows its state.
            this.LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("POR", PortfolioId, Name));
        }

        /// <summary> 
        /// Calls a method in RecordLockEntity to Lock the given record.
        /// </summary>
        public static void AquireLock(Guid portfolioId, string portfolioName)
        {
            RecordLockEntity.LockRecord("POR", portfolioId, portfolioName);
        }

        /// <summary>
        /// Calls a method in RecordLockEntity to Read Lock Information for the current record.
        /// </summary>
        public void ReadLock()
        {
            // Refreshes RecordLock with the lock currently stored for this portfolio.
            this.LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("POR", PortfolioId));
        }

        /// <summary>
        /// Calls a method in RecordLockEntity to release the Lock of the Current record.
        /// </summary>
        public void ReleaseLock()
        {
            // Releases the lock, then reads it back so RecordLock matches the stored state.
            RecordLockEntity.UnLockRecord("POR", PortfolioId, "", false);
            ReadLock();
        }

        /// <summary>
        /// Calls a method in RecordLockEntity to release the Lock of the record.
        /// </summary>
        public static void ReleaseLock(Guid portfolioId)
        {
            RecordLockEntity.UnLockRecord("POR", portfolioId, "", false);
        }

		/// <summary>
		/// Checks the Business Rules of the object.
		/// </summary>
		internal void CheckRulesFromOutside()
		{
			BusinessRules.CheckRules();
		}

		internal void CheckRulesFromOutside(IPropertyInfo property)
		{
			BusinessRules.CheckRules(property);
		}



		#region Collections and Lists

		/// <summary>
		/// Gets the Team Folders for Resource.
		/// </summary>
		public TeamFolderEntityList TeamFolders
		{
			get
			{
				// Team folders are loaded on first access only, then kept for the life of the
				// object.
				if (!FieldManager.FieldExists(TeamFoldersProperty))
				{
					LoadProperty(TeamFoldersProperty, TeamFolderEntityList.GetTeamFoldersByEntity("POR", this.ReadProperty(PortfolioIdProperty)));
					OnPropertyChanged(TeamFoldersProperty);
				}
				return GetProperty(TeamFoldersProperty);
			}
		}

		#endregion

		#region BOV2 MetaData Property
		/// <summary>
		/// This property returns all metadata associated with the current object.
		/// </summary>
		public MetaDataEntityList MetaData
		{
			// Metadata is read through the cache on every access instead of being held on the
			// object.
			get { return new MetadataCache().Get("PortfolioEntity"); }
		}

		#endregion


		#region Nested Lists

		/// <summary>
		/// Child list containing collection of <see cref="PortfolioMetricEntity"/> business objects.
		/// </summary>
		public PortfolioMetricEntityList Metrics
		{
		  get { return GetProperty(MetricsProperty); }
		}

		/// <summary>
		/// Gets the Nested MetricTemplate List.
		/// </summary>
		public MetricTemplateNameValueList MetricTemplates
		{
			get
			{
				// Templates are loaded once; a new portfolio asks for the general list, a saved
				// one for the list for its id.
				if (!FieldManager.FieldExists(MetricTemplatesProperty))
				{
					if (this.IsNew)
					{
						LoadProperty(MetricTemplatesProperty, MetricTemplateNameValueList.GetList());
					}
					else
					{
						LoadProperty(MetricTemplatesProperty, MetricTemplateNameValueList.GetList(this.ReadProperty(PortfolioIdProperty)));
					}
					OnPropertyChanged(MetricTemplatesProperty);
				}
				return GetProperty(MetricTemplatesProperty);
			}
		}
		/// <summary>
		/// Child list containing collection of <see cref="PortfolioAccessEntity"/> business objects.
		/// </summary>
		public PortfolioAccessEntityList Access
		{
			get { return GetProperty(AccessProperty); }
		}

		/// <summary>
		/// Child list containing collection of <see cref="PortfolioItemEntity"/> business objects.
		/// </summary>
		public PortfolioItemEntityList Items
		{
			get { return GetProperty(ItemsProperty); }
		}

		#endregion

		#region Business Rules
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();

			// These are page content keys loaded with the rules; keys must be listed here for
			// their text to be available to the rule captions.
			var entities = new MobileList<string>
			{
				"71105",
				"91241", // Portfolio management entities
				"93725", // Required field must have a value.
				"93726", // Required field must have a value.
				"94201", // Portfolio
				"94234", // Portfolio name.
				"94235", // Portfolio text 1.
				"94236", // Portfolio text 2.
				"94237", // Portfolio text 3.
				"94238", // Portfolio category.
				"94239", // Required for defining automatic portfolio updates.
				"94240", // Include deleted projects
				"94249", // Require attention
				"94250", // Automatic remove
				"94251", // Enables changes to the portfolio contents.
				"94252", // Generic tools
				"94253", // Teamworks
				"94254", // Bureau
				"94372", // Rollup Portfolio
				"94808", // Metrics
				"94809", // Portfolio Managers
				"94810", // Sponsors
				"95204", // Comparison metrics
				"95205", // Portfolio Status
				"95206", // Portfolio metrics
				"95572", // Billing
				"95681", // Billing Office
				"95684", // Classification
				"95685", // Structure
				"95686", // Currency
				"95687", // Currency
				"95688", // Value calc
				"95689", // Item Health
				"95690", // Overall Health
				"96215", // If you want past time to derive the revenue value, select the automatic update checkbox and select a criteria from the drop-down list.
				"96556", // The selected metric has already been applied to your portfolio.
				"96557", // Unable to find the selected records
				"98822", // Chart Views
				"98823", // Margin Scale
				"98824", // Revenue Profit Contribution % (By Item)
				"98825", // Available Types
				"98826", // Chart Code
				"98827", // Chart Title
				"98828", // Category Axis Length
				"98833", // Maximum Value
				"98834", // Margin Profit Contribution % (By Item)
				"98835", // Selected Types
				"98836", // Value Axis Length
				"98982", // Budget
				"99209", // Revenue Metrics Report View
				"99210", // Revenue Metrics By Item View
				"99215", // Are you sure you want to delete the record?
				"94173", // Portfolio name
				"94259", // Used to specify if the audit screen should include all users or only those users with access to the portfolio.
				"93733", // You must have {0} {1} to access this record.
				"64275", // Currency Code
				"98900", // Additional Validation (38779)
				"96588", // Item Health Calculation
				"96589", // Overall Health Calculation
            "95691" // Roll Up Portfolio
			};

			// The rules loader returns page content and metadata for the listed keys and the
			// "PortfolioEntity" entity name.
			var rl = BusinessRulesLoaderCommand.Execute(entities, "PortfolioEntity");
			AddRules(rl.PageContent, rl.MetaData);
		}

		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			//
			//	Test for non-inline metadata as well as to avoid in-depth recursion
			//
			if (metaData != null)
			{
				// Metadata rules are only added when metadata was returned.
				metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
			}
			// Captions for the three text fields come from title definitions so validation
			// messages use the configured names.
			var titleDefinitions = Albezo.CommonServices.MetaDataV2.TitleDefinitionEntityList.GetDataByEntity("Portfolio", null);
			// Rules below are only added when page content was loaded; without it only metadata
			// rules apply.
			if (pc != null)
			{
				BusinessRules.AddRule(new GuidRequiredRule(PortfolioIdProperty, PortfolioIdProperty.Name, "60055", -9));
				BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("94173"), 255));
				BusinessRules.AddRule(new StringMaxLengthRule(PfText1Property, titleDefinitions.FirstOrDefault(item => item.Field.Equals("PortfolioText1", StringComparison.OrdinalIgnoreCase)).Caption, 255));
				BusinessRules.AddRule(new StringMaxLengthRule(PfText2Property, titleDefinitions.FirstOrDefault(item => item.Field.Equals("PortfolioText2", StringComparison.OrdinalIgnoreCase)).Caption, 255));
				BusinessRules.AddRule(new StringMaxLengthRule(PfText3Property, titleDefinitions.FirstOrDefault(item => item.Field.Equals("PortfolioText3", StringComparison.OrdinalIgnoreCase)).Caption, 255));
				// Currency codes are limited to three characters.
				BusinessRules.AddRule(new StringMaxLengthRule(BaseCurrencyProperty, pc.GetPageContentValue("64275"), 3));
				BusinessRules.AddRule(new StringMaxLengthRule(ItemHealthSPProperty, pc.GetPageContentValue("96588"), 255));
        BusinessRules.AddRule(new StringMaxLengthRule(OverallHealthSPProperty, pc.GetPageContentValue("96589"), 255));
        // The metric and item rules take their list property as input, so they run again when that
        // list is checked.
        BusinessRules.AddRule(new MinimumPortfolioMetricCountRule(MetricsProperty));
        BusinessRules.AddRule(new HundredPercentPortfolioMetricsWeightingRule(MetricsProperty));
        BusinessRules.AddRule(new HundredPercentPortfolioItemWeightingRule(ItemsProperty));
				BusinessRules.AddRule(new ReadonlyPropertyRule(BaseCurrencyProperty, pc.GetPageContentValue("64275")));
				BusinessRules.AddRule(new ReadonlyPropertyRule(RollUpPortfolioProperty, pc.GetPageContentValue("95691")));
				BusinessRules.AddRule(new ReadonlyPropertyRule(PortfolioIdProperty, PortfolioIdProperty.Name));
			}
		}

    private class ReadonlyPropertyRule : CPBusinessRule
    {
      public ReadonlyPropertyRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2 = "", int apiErrorCode = -1)
        : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
      {
        InputProperties = new List<IPropertyInfo> { primaryProperty };
      }

      /// <summary>
      /// Blocks changes to a field once the portfolio exists: the current value is compared as text
      /// with the value captured by SetupPropertyTracking.
      /// </summary>
      protected override void Execute(IRuleContext context)
      {
        var target = ((PortfolioEntity)context.Target);
        // New objects, copies and objects busy with async work are skipped, so the field can be
        // set freely before the first save or when copying.
        if (!target.IsBusy && !target.IsNew && !target.IsCopy && !target.OriginalValues[PrimaryProperty.Name].Value.ToString().Equals(ReadProperty(target, PrimaryProperty).ToString()))
        {
          var pc = PageContentNameValueList.GetStrings(new[] { "62582" });
          context.AddErrorResult(PrimaryProperty, pc.GetPageContentValue("62582", new[] { FieldCaption, PrimaryProperty.Name }));
        }
      }
    }

    private class MinimumPortfolioMetricCountRule : CPBusinessRule
    {
      public MinimumPortfolioMetricCountRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption = "", string fieldCaption2 = "", int apiErrorCode = -1)
        : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
      {
        InputProperties = new List<IPropertyInfo> { primaryProperty };
      }

      protected override void Execute(IRuleContext context)
      {
        var target = ((PortfolioEntity)context.Target);
        // A portfolio must have at least one metric; a null list counts as none.
        if (target.Metrics == null || target.Metrics.Count < 1)
        {
          var pc = PageContentNameValueList.GetStrings(new[] { "62584" });
          context.AddErrorResult(PrimaryProperty, pc.GetItemByKey("62584").Value);
        }
      }
    }

    private class HundredPercentPortfolioMetricsWeightingRule : CPBusinessRule
    {
      public HundredPercentPortfolioMetricsWeightingRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption = "", string fieldCaption2 = "", int apiErrorCode = -1)
        : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
      {
        InputProperties = new List<IPropertyInfo> { primaryProperty };
      }

      protected override void Execute(IRuleContext context)
      {
        var target = ((PortfolioEntity)context.Target);
        // Weightings of metrics not marked deleted must add up to exactly 100, for example 50 + 30
        // + 20.
        if (target.Metrics.Sum(item => item.IsDeleted ? 0 : item.PmWeighting) != 100)
        {
          var pc = PageContentNameValueList.GetStrings(new[] { "62587" });
          context.AddErrorResult(PrimaryProperty, pc.GetItemByKey("62587").Value);
        }
      }
    }

    private class HundredPercentPortfolioItemWeightingRule : CPBusinessRule
    {
      public HundredPercentPortfolioItemWeightingRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption = "", string fieldCaption2 = "", int apiErrorCode = -1)
        : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
      {
        InputProperties = new List<IPropertyInfo> { primaryProperty };
      }

      protected override void Execute(IRuleContext context)
      {
        var target = ((PortfolioEntity)context.Target);
        // A portfolio with no live items passes; the 100 total is only required once at least one
        // item exists.
        if (target.Items.Count(item => !item.IsDeleted) == 0) return;
        // Deleted items count as zero, so removing an item makes the rest need to add up to 100
        // again.
        if (target.Items.Sum(item => item.IsDeleted ? 0 : item.Weighting) != 100)
        {
          var pc = PageContentNameValueList.GetStrings(new[] { "62588" });
          context.AddErrorResult(PrimaryProperty, pc.GetItemByKey("62588").Value);
        }
      }
    }

		#endregion

		#region IPropertyTracking Members

		public MobileDictionary<string, IDataField> OriginalValues { get; set; }


		/// <summary>
		/// Captures the values the read-only rule compares against; it must run after the values
		/// are loaded, as done at the end of create and fetch, or the rule sees stale originals.
		/// </summary>
		public void SetupPropertyTracking()
		{
			OriginalValues = new MobileDictionary<string, IDataField>();
			// Every field given a ReadonlyPropertyRule must have an entry here, or the rule's
			// lookup by property name fails.
			OriginalValues.Add("PortfolioId", new DataField<Guid>(ReadProperty(PortfolioIdProperty)));
			OriginalValues.Add("PortfolioCategoryId", new DataField<IdentityField<Guid>>(ReadProperty(PortfolioCategoryIdProperty)));
			OriginalValues.Add("BaseCurrency", new DataField<IdentityField<string>>(ReadProperty(BaseCurrencyProperty)));
			OriginalValues.Add("FPBillingOfficeId", new DataField<IdentityField<Guid>>(ReadProperty(FPBillingOfficeIdProperty)));
			OriginalValues.Add("RollUpPortfolio", new DataField<bool>(ReadProperty(RollUpPortfolioProperty)));
		}
		#endregion

    #region property changed

    /// <summary>
    /// Changing the category marks every metric and item dirty so all of them are saved again with
    /// the portfolio.
    /// </summary>
    private void PortfolioEntity_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
      // Changes made while the object is busy, and events with an empty property name, are
      // ignored.
      if (IsBusy || e.PropertyName.Length == 0) return;
      var entity = (PortfolioEntity)sender;
      switch (e.PropertyName)
      {
        case "PortfolioCategoryId":
          entity.Metrics.MakeAllChildrenDirty();
          entity.Items.MakeAllChildrenDirty();
          break;
      }
    }
	#endregion

		#endregion

		#region Factory Methods

		/// <summary>
		/// Initialize a new instance of the <see cref="PortfolioEntity"/> object.
		/// </summary>
		/// <remarks> Do not use to create a Singleton object. Override this method to
		///  set default values for properties and other code needed to
		/// complete initializing the object.</remarks>
		public static PortfolioEntity NewPortfolio()
		{
			// pass default value for child data portal create method (if defined)
			return DataPortal.Create<PortfolioEntity>(new SingleCriteria<PortfolioEntity, System.Guid>(Guid.NewGuid()));
		}
		/// <summary>
		/// Initialize a new instance of the <see cref="Portfolio.PortfolioEntity"/> object.
		/// </summary>
		/// <remarks> Do not use to create a Singleton object. Override this method to
		///  set default values for properties and other code needed to
		/// complete initializing the object.</remarks>
		public static PortfolioEntity NewPortfolio(System.Guid newId)
		{
			// pass default value for child data portal create method (if defined)
			return DataPortal.Create<PortfolioEntity>(new SingleCriteria<PortfolioEntity, System.Guid>(newId));
		}


		/// <summary>
		/// Get the domain entity object by the its Id.
		/// </summary>
		/// <returns>A Portfolio.PortfolioEntity object.</returns>
		public static PortfolioEntity GetPortfolio(System.Guid id)
		{
			// A portfolio id with no matching row raises RecordNotFoundException from the fetch.
			return DataPortal.Fetch<PortfolioEntity>(new SingleCriteria<PortfolioEntity, System.Guid>(id));
		}

		/// <summary>
		/// Factory method. Deletes a Portfolio.PortfolioEntity object, based on given Id.
		/// </summary>
		/// <param name="id">The Primary key of the Portfolio.PortfolioEntity to delete.</param>
		public static void DeletePortfolio(System.Guid id)
		{
			DataPortal.Delete<PortfolioEntity>(new SingleCriteria<PortfolioEntity, System.Guid>(id));
		}
		#endregion

		#region Constructor

		/// <summary>
		/// Initialize a new instance of the <see cref="PortfolioEntity"/> domain entity class.
		/// </summary>
		public PortfolioEntity()
		{
			// Edit-level snapshots from IEditableObject are turned off for this object.
			this.DisableIEditableObject = true;
			// The handler is hooked up in the constructor so it covers objects built by create and
			// by fetch.
			this.PropertyChanged += PortfolioEntity_PropertyChanged;
		}

		#endregion

		#region Data Access

		#region Field retrieval and initialization.

		#region Business Properties and Methods

		//declare members
		public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(p => p.PortfolioId);
		public static readonly PropertyInfo<IdentityField<Guid>> PortfolioCategoryIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.PortfolioCategoryId);
		public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(p => p.Name);
		public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
		public static readonly PropertyInfo<IdentityField<Guid>> UpdatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.UpdatedBy);
		public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
		public static readonly PropertyInfo<IdentityField<Guid>> PfCode1Property = RegisterProperty<IdentityField<Guid>>(p => p.PfCode1);
		public static readonly PropertyInfo<IdentityField<Guid>> PfCode2Property = RegisterProperty<IdentityField<Guid>>(p => p.PfCode2);
		public static readonly PropertyInfo<IdentityField<Guid>> PfCode3Property = RegisterProperty<IdentityField<Guid>>(p => p.PfCode3);
		public static readonly PropertyInfo<string> PfText1Property = RegisterProperty<string>(p => p.PfText1);
		public static readonly PropertyInfo<string> PfText2Property = RegisterProperty<string>(p => p.PfText2);
		public static readonly PropertyInfo<string> PfText3Property = RegisterProperty<string>(p => p.PfText3);
		public static readonly PropertyInfo<IdentityField<String>> BaseCurrencyProperty = RegisterProperty<IdentityField<String>>(p => p.BaseCurrency);
		public static readonly PropertyInfo<bool> AutomaticUpdateProperty = RegisterProperty<bool>(p => p.AutomaticUpdate);
		public static readonly PropertyInfo<String> SelectedCriteriaProperty = RegisterProperty<String>(p => p.SelectedCriteria);
		public static readonly PropertyInfo<bool> RequireAttentionProperty = RegisterProperty<bool>(p => p.RequireAttention);
		public static readonly PropertyInfo<IdentityField<Guid>> FPBillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.FPBillingOfficeId);
		public static readonly PropertyInfo<bool> RollUpPortfolioProperty = RegisterProperty<bool>(p => p.RollUpPortfolio);
		public static readonly PropertyInfo<bool> AutomaticRemoveProperty = RegisterProperty<bool>(p => p.AutomaticRemove);
		public static readonly PropertyInfo<String> ItemHealthSPProperty = RegisterProperty<String>(p => p.ItemHealthSP);
		public static readonly PropertyInfo<String> OverallHealthSPProperty = RegisterProperty<String>(p => p.OverallHealthSP);
		public static readonly PropertyInfo<bool> IsCopyProperty = RegisterProperty<bool>(p => p.IsCopy);
		public static readonly PropertyInfo<String> ScenarioIdsProperty = RegisterProperty<String>(c => c.ScenarioIds);
		public static readonly PropertyInfo<String> OpportunityIdsProperty = RegisterProperty<String>(c => c.OpportunityIds);
		public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty =
			RegisterProperty<RecordLockEntity>(p => p.RecordLock);

		#endregion
		#region Collection Properties and Methods
		// Collection Nested Objects

		public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);

		/// <summary>
		/// Metrics for the portfolio. Maintains parent/child relationship.
		/// </summary>
		public static readonly PropertyInfo<PortfolioMetricEntityList> MetricsProperty = RegisterProperty<PortfolioMetricEntityList>(c => c.Metrics);

		/// <summary>
		/// Nested list of MetricTemplates
		/// </summary>
		public static readonly PropertyInfo<MetricTemplateNameValueList> MetricTemplatesProperty = RegisterProperty<MetricTemplateNameValueList>(c => c.MetricTemplates);

		/// <summary>
		/// Access for the portfolio. Maintains parent/child relationship.
		/// </summary>
		public static readonly PropertyInfo<PortfolioAccessEntityList> AccessProperty = RegisterProperty<PortfolioAccessEntityList>(c => c.Access);
		public static readonly PropertyInfo<PortfolioItemEntityList> ItemsProperty = RegisterProperty<PortfolioItemEntityList>(c => c.Items);
		#endregion
		#endregion
		#region Child creation

		/// <summary>
		/// Instantiates those collection lists that are part of this object.
		/// </summary>
		protected void InitializeLists()
		{

			//instantiate lists
			LoadProperty(MetricsProperty, PortfolioMetricEntityList.NewList());
			LoadProperty(AccessProperty, PortfolioAccessEntityList.NewList());
			LoadProperty(ItemsProperty, PortfolioItemEntityList.NewList());

		}


		/// <summary>
		/// Creation runs on the client side; it needs no database access.
		/// </summary>
		[RunLocal]
		protected void DataPortal_Create(SingleCriteria<PortfolioEntity, Guid> criteria)
		{
			// Identity fields and lists are set up before the id and tracking so the rules checked
			// below see initialized values.
			InitializeIdentityFields();
			//Set up the list instances.
			InitializeLists();

			LoadProperty(PortfolioIdProperty, criteria.Value);
			//Set up the field value for change tracking.
			SetupPropertyTracking();

			//Set up data-driven rules.
			BusinessRules.CheckRules();
		}


		private void DataPortal_Fetch(SingleCriteria<PortfolioEntity, Guid> criteria)
		{
			InitializeIdentityFields();
			//Set up the list instances.
			InitializeLists();

			SqlDatabase db = CPUtilities.CreateDatabase();
			{
				using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daPortfolio_GetPK"))
				{
					// Add primary key parameter(s)
					db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, criteria.Value);
					// The procedure receives the logged-in user and language from the global
					// context; both must be present or the fetch throws before running.
					db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
					db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

					// Get the data and assign to MainEntity
					using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
					{
						// The first result set must hold exactly the portfolio row; with no row
						// the fetch fails instead of returning an empty entity.
						if (dr.Read())
							this.Fetch(dr);
						else
							throw new RecordNotFoundException();

						// Get next resultset
						dr.NextResult();
						// Fetch child collection objects ------------------------------

						//Metrics
						LoadProperty(MetricsProperty, PortfolioMetricEntityList.GetList(dr));


						// Get next resultset
						dr.NextResult();
						//Fetch Child Objects
						LoadProperty(AccessProperty, PortfolioAccessEntityList.GetList(dr));


						// Get next resultset
						dr.NextResult();
						//Fetch Child Objects
						LoadProperty(ItemsProperty, PortfolioItemEntityList.GetList(dr));

                        // Get next resultset
                        dr.NextResult();
                        // The fifth result set holds item metrics grouped by PortfolioItemId; a
                        // new item is looked up only when the id changes, so rows for one item
                        // must arrive together or the same item is looked up again for each group.
                        PortfolioItemEntity item = null;
                        Guid portfolioItemId = Guid.Empty;
                        while (dr.Read())
                        {
                          // The first row always differs from Guid.Empty, so item is set before
                          // the first Add below.
                          if (!portfolioItemId.Equals(dr.GetGuid("PortfolioItemId")))
                          {
                            portfolioItemId = dr.GetGuid("PortfolioItemId");
                            // The previous item's metric list gets its change events back before
                            // moving on, so each list only mutes events while its own rows are
                            // being added.
                            if (item != null)
                              item.Metrics.RaiseListChangedEvents = true;
                            // The item must already exist in Items from the previous result set;
                            // the metric rows are attached to the loaded children, not to new
                            // ones.
                            item = Items.FindPortfolioItem(portfolioItemId);
                            item.Metrics.RaiseListChangedEvents = false;
                          }
                          item.Metrics.Add(PortfolioItemMetricEntity.GetItem(dr));
                        }

                        //Scenarios
                        dr.NextResult();
                        // Scenario ids are stored as a pipe-joined string, for example "a|b|c" for
                        // three rows, and an empty string when there are none; UpdateTable splits
                        // the same format on save.
                        var scIds = new List<string>();

                        while (dr.Read())
                        {
                          scIds.Add(dr.GetGuid(0).ToString());
                        }
                        // Opportunity ids below use the same pipe-joined format.
                        LoadProperty<string>(PortfolioEntity.ScenarioIdsProperty, string.Join("|", scIds.ToArray()));

                        //Opportunities
                        dr.NextResult();
                        var oppIds = new List<string>();

                        while (dr.Read())
                        {
                          oppIds.Add(dr.GetGuid(0).ToString());
                        }
                        LoadProperty<string>(PortfolioEntity.OpportunityIdsProperty, string.Join("|", oppIds.ToArray()));

                        // Restores change events on the last item handled, since the loop only
                        // re-enables the previous item when the id changes.
                        if (item != null)
                          item.Metrics.RaiseListChangedEvents = true;
					}
				}
			}

			//Set up the field value for change tracking.
			SetupPropertyTracking();

		}

		/// <summary>
		/// Loads a Portfolio.PortfolioEntity object from the safe data reader.
		/// </summary>
		/// <param name="reader">The SafeDataReader object</param>
		private void Fetch(CPSafeDataReader reader)
		{
			LoadProperty(PortfolioIdProperty, reader.GetGuid("PortfolioId"));
			LoadProperty(PortfolioCategoryIdProperty, reader.GetIdentityField("PortfolioCategoryId", "PortfolioCategoryName"));
			LoadProperty(NameProperty, reader.GetString("Name"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
			LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName","CreatedByAlternateName"));
			LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty(UpdatedByProperty, reader.GetIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
			LoadProperty(PfCode1Property, reader.GetIdentityField("PfCode1", "PfCode1Name"));
			LoadProperty(PfCode2Property, reader.GetIdentityField("PfCode2", "PfCode2Name"));
			LoadProperty(PfCode3Property, reader.GetIdentityField("PfCode3", "PfCode3Name"));
			LoadProperty(PfText1Property, reader.GetString("PfText1"));
			LoadProperty(PfText2Property, reader.GetString("PfText2"));
			LoadProperty(PfText3Property, reader.GetString("PfText3"));
			LoadProperty(BaseCurrencyProperty, new IdentityField<String>(reader.GetString("BaseCurrency"), reader.GetString("BaseCurrencyName")));
			LoadProperty(AutomaticUpdateProperty, reader.GetBoolean("AutomaticUpdate"));
			LoadProperty(SelectedCriteriaProperty, reader.GetString("SelectedCriteria"));
			LoadProperty(RequireAttentionProperty, reader.GetBoolean("RequireAttention"));
			LoadProperty(FPBillingOfficeIdProperty, reader.GetIdentityField("FPBillingOfficeId", "FPBillingOfficeName"));
			LoadProperty(RollUpPortfolioProperty, reader.GetBoolean("RollUpPortfolio"));
			LoadProperty(AutomaticRemoveProperty, reader.GetBoolean("AutomaticRemove"));
			LoadProperty(ItemHealthSPProperty, reader.GetString("ItemHealthSP"));
			LoadProperty(OverallHealthSPProperty, reader.GetString("OverallHealthSP"));

		}

    /// <summary>
    /// Replaces a link table's rows for this portfolio inside the caller's transaction: it deletes
    /// the existing rows, then inserts one row per pipe-separated id in values.
    /// </summary>
    private void UpdateTable(SqlDatabase db, DbTransaction tx, String sqlDelete, string sqlInsert, string values)
    {
      // With a blank delete statement the existing rows are kept and only inserts run.
      if (!String.IsNullOrWhiteSpace(sqlDelete))
      {
        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlDelete))
        {
          cmd.Connection = tx.Connection;
          cmd.Transaction = tx;
          db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, ReadProperty(PortfolioIdProperty));
          cmd.ExecuteNonQuery();
        }
      }
      // A null, empty or whitespace values string skips the insert, so saving with no ids leaves
      // the table empty for this portfolio after the delete.
      if (!String.IsNullOrWhiteSpace(values))
      {
        // Each id gets its own parameter, so "a|b" gives "@Id0,@Id1" in the IN list and the ids
        // themselves never become part of the SQL text.
        var ids = values.Split('|');
        var paramNames = new string[ids.Length];
        for (int i = 0; i < ids.Length; i++)
          paramNames[i] = "@Id" + i;
        // sqlInsert must contain a {0} placeholder where the parameter list goes.
        using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, string.Format(sqlInsert, string.Join(",", paramNames))))
        {
          cmd.Connection = tx.Connection;
          cmd.Transaction = tx;
          db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, ReadProperty(PortfolioIdProperty));
          for (int i = 0; i < ids.Length; i++)
            db.AddInParameter(cmd, paramNames[i], DbType.String, ids[i]);
          cmd.ExecuteNonQuery();
        }
      }
    }
		protected override void DataPortal_Insert()
		{
			// Creator and updater are both set from the logged-in user in the global context; a
			// missing or malformed value throws before any database work.
			LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			SqlDatabase db = CPUtilities.CreateDatabase();

			var sb = new StringBuilder();
			sb.Append("INSERT INTO  [Portfolio] (");
			sb.Append("             PortfolioId ");
			sb.Append("            ,PortfolioCategoryId ");
			sb.Append("            ,Name ");
			sb.Append("            ,Description ");
			sb.Append("            ,CreatedOn ");
			sb.Append("            ,CreatedBy ");
			sb.Append("            ,UpdatedOn ");
			sb.Append("            ,UpdatedBy ");
			sb.Append("            ,PortfolioType ");
			sb.Append("            ,PfCode1 ");
			sb.Append("            ,PfCode2 ");
			sb.Append("            ,PfCode3 ");
			sb.Append("            ,PfText1 ");
			sb.Append("            ,PfText2 ");
			sb.Append("            ,PfText3 ");
			sb.Append("            ,BaseCurrency ");
			sb.Append("            ,AutomaticUpdate ");
			sb.Append("            ,SelectedCriteria ");
			sb.Append("            ,RequireAttention ");
			sb.Append("            ,FPBillingOfficeId ");
			sb.Append("            ,RollUpPortfolio ");
			sb.Append("            ,AutomaticRemove ");
			sb.Append("            ,ItemHealthSP ");
			sb.Append("            ,OverallHealthSP ");
			sb.Append(") VALUES (");
			sb.Append("             @PortfolioId ");
			sb.Append("            ,@PortfolioCategoryId ");
			sb.Append("            ,@Name ");
			sb.Append("            ,@Description ");
			// Created and updated times come from the database server clock, not from the object's
			// CreatedOn and UpdatedOn.
			sb.Append("            ,GetDate() ");
			sb.Append("            ,@CreatedBy ");
			sb.Append("            ,GetDate() ");
			sb.Append("            ,@UpdatedBy ");
			sb.Append("            ,@PortfolioType ");
			sb.Append("            ,@PfCode1 ");
			sb.Append("            ,@PfCode2 ");
			sb.Append("            ,@PfCode3 ");
			sb.Append("            ,@PfText1 ");
			sb.Append("            ,@PfText2 ");
			sb.Append("            ,@PfText3 ");
			sb.Append("            ,@BaseCurrency ");
			sb.Append("            ,@AutomaticUpdate ");
			sb.Append("            ,@SelectedCriteria ");
			sb.Append("            ,@RequireAttention ");
			sb.Append("            ,@FPBillingOfficeId ");
			sb.Append("            ,@RollUpPortfolio ");
			sb.Append("            ,@AutomaticRemove ");
			sb.Append("            ,@ItemHealthSP ");
			sb.Append("            ,@OverallHealthSP ");
			sb.Append(")");

			using (SqlConnection conn = (db.CreateConnection() as SqlConnection))
			{
				conn.Open();
				DbTransaction tx = conn.BeginTransaction();

				try
				{
					using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
					{
						cmd.Connection = conn;
						cmd.Transaction = tx;

						//Add our primary key parameter
                        db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, ReadProperty(PortfolioIdProperty));

						//Add our insert parameters
						db.AddInParameter(cmd, "@PortfolioCategoryId", DbType.Guid, ReadProperty(PortfolioCategoryIdProperty).DBValue);
						db.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
						db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
						db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // PortfolioType is not a property of its own; it is derived from
                    // RollUpPortfolio, "POR" when true and "PRO" when false.
                    db.AddInParameter(cmd, "@PortfolioType", DbType.AnsiString, ReadProperty(RollUpPortfolioProperty) ? "POR" : "PRO");
						db.AddInParameter(cmd, "@PfCode1", DbType.Guid, ReadProperty(PfCode1Property).DBValue);
						db.AddInParameter(cmd, "@PfCode2", DbType.Guid, ReadProperty(PfCode2Property).DBValue);
						db.AddInParameter(cmd, "@PfCode3", DbType.Guid, ReadProperty(PfCode3Property).DBValue);
						db.AddInParameter(cmd, "@PfText1", DbType.String, ReadProperty(PfText1Property));
						db.AddInParameter(cmd, "@PfText2", DbType.String, ReadProperty(PfText2Property));
						db.AddInParameter(cmd, "@PfText3", DbType.String, ReadProperty(PfText3Property));
						db.AddInParameter(cmd, "@BaseCurrency", DbType.AnsiString, ReadProperty(BaseCurrencyProperty).DBValue);
						db.AddInParameter(cmd, "@AutomaticUpdate", DbType.Boolean, ReadProperty(AutomaticUpdateProperty));
						db.AddInParameter(cmd, "@SelectedCriteria", DbType.String, ReadProperty(SelectedCriteriaProperty));
						db.AddInParameter(cmd, "@RequireAttention", DbType.Boolean, ReadProperty(RequireAttentionProperty));
						db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
						db.AddInParameter(cmd, "@RollUpPortfolio", DbType.Boolean, ReadProperty(RollUpPortfolioProperty));
						db.AddInParameter(cmd, "@AutomaticRemove", DbType.Boolean, ReadProperty(AutomaticRemoveProperty));
						db.AddInParameter(cmd, "@ItemHealthSP", DbType.String, ReadProperty(ItemHealthSPProperty));
						db.AddInParameter(cmd, "@OverallHealthSP", DbType.String, ReadProperty(OverallHealthSPProperty));


						cmd.ExecuteNonQuery();
					}
          // The link tables are rewritten on the same transaction as the portfolio row, so a
          // failure here rolls back the portfolio insert too.
          UpdateTable(db, tx, "DELETE PortfolioScenario WHERE PortfolioId = @PortfolioId", "INSERT PortfolioScenario SELECT @PortfolioId, s.ScenarioId FROM Scenario s WITH (NOLOCK) WHERE ScenarioId IN ({0})", ReadProperty(ScenarioIdsProperty));
          UpdateTable(db, tx, "DELETE PortfolioOpportunity WHERE PortfolioId = @PortfolioId", "INSERT PortfolioOpportunity SELECT @PortfolioId, o.OpportunityId FROM Opportunity o WITH (NOLOCK) WHERE OpportunityId IN ({0})", ReadProperty(OpportunityIdsProperty));

					//Update the child properties.
					FieldManager.UpdateChildren(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					// Any failure rolls back the whole save and rethrows the original exception to
					// the caller.
					tx.Rollback();
					throw;
				}
				conn.Close();
			}

		}

		protected override void DataPortal_Update()
		{
			// The updater is always replaced by the logged-in user, whatever value the object
			// carried.
			LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			SqlDatabase db = CPUtilities.CreateDatabase();

			var sb = new StringBuilder();
			sb.Append("UPDATE  [Portfolio] ");
			sb.Append("SET     PortfolioCategoryId = @PortfolioCategoryId ");
			sb.Append("       ,Name = @Name ");
			sb.Append("       ,Description = @Description ");
			sb.Append("       ,UpdatedOn = GetDate() ");
			sb.Append("       ,UpdatedBy = @UpdatedBy ");
			sb.Append("       ,PortfolioType = @PortfolioType ");
			sb.Append("       ,PfCode1 = @PfCode1 ");
			sb.Append("       ,PfCode2 = @PfCode2 ");
			sb.Append("       ,PfCode3 = @PfCode3 ");
			sb.Append("       ,PfText1 = @PfText1 ");
			sb.Append("       ,PfText2 = @PfText2 ");
			sb.Append("       ,PfText3 = @PfText3 ");
			sb.Append("       ,BaseCurrency = @BaseCurrency ");
			sb.Append("       ,AutomaticUpdate = @AutomaticUpdate ");
			sb.Append("       ,SelectedCriteria = @SelectedCriteria ");
			sb.Append("       ,RequireAttention = @RequireAttention ");
			sb.Append("       ,FPBillingOfficeId = @FPBillingOfficeId ");
			sb.Append("       ,RollUpPortfolio = @RollUpPortfolio ");
			sb.Append("       ,AutomaticRemove = @AutomaticRemove ");
			sb.Append("       ,ItemHealthSP = @ItemHealthSP ");
			sb.Append("       ,OverallHealthSP = @OverallHealthSP ");
			sb.Append("WHERE   PortfolioId = @PortfolioId ");

			using (SqlConnection conn = (db.CreateConnection() as SqlConnection))
			{
				conn.Open();
				DbTransaction tx = conn.BeginTransaction();

				try
				{
					using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
					{
						cmd.Connection = conn;
						cmd.Transaction = tx;

						//Add our primary key parameter
                        db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, ReadProperty(PortfolioIdProperty));

						//Add our update parameters
						db.AddInParameter(cmd, "@PortfolioCategoryId", DbType.Guid, ReadProperty(PortfolioCategoryIdProperty).DBValue);
						db.AddInParameter(cmd, "@Name", DbType.String, ReadProperty(NameProperty));
						db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // PortfolioType is kept in step with RollUpPortfolio on every update, as on
                    // insert.
                    db.AddInParameter(cmd, "@PortfolioType", DbType.AnsiString, ReadProperty(RollUpPortfolioProperty) ? "POR" : "PRO");
						db.AddInParameter(cmd, "@PfCode1", DbType.Guid, ReadProperty(PfCode1Property).DBValue);
						db.AddInParameter(cmd, "@PfCode2", DbType.Guid, ReadProperty(PfCode2Property).DBValue);
						db.AddInParameter(cmd, "@PfCode3", DbType.Guid, ReadProperty(PfCode3Property).DBValue);
						db.AddInParameter(cmd, "@PfText1", DbType.String, ReadProperty(PfText1Property));
						db.AddInParameter(cmd, "@PfText2", DbType.String, ReadProperty(PfText2Property));
						db.AddInParameter(cmd, "@PfText3", DbType.String, ReadProperty(PfText3Property));
						db.AddInParameter(cmd, "@BaseCurrency", DbType.AnsiString, ReadProperty(BaseCurrencyProperty).DBValue);
						db.AddInParameter(cmd, "@AutomaticUpdate", DbType.Boolean, ReadProperty(AutomaticUpdateProperty));
						db.AddInParameter(cmd, "@SelectedCriteria", DbType.String, ReadProperty(SelectedCriteriaProperty));
						db.AddInParameter(cmd, "@RequireAttention", DbType.Boolean, ReadProperty(RequireAttentionProperty));
						db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
						db.AddInParameter(cmd, "@RollUpPortfolio", DbType.Boolean, ReadProperty(RollUpPortfolioProperty));
						db.AddInParameter(cmd, "@AutomaticRemove", DbType.Boolean, ReadProperty(AutomaticRemoveProperty));
						db.AddInParameter(cmd, "@ItemHealthSP", DbType.AnsiString, ReadProperty(ItemHealthSPProperty));
						db.AddInParameter(cmd, "@OverallHealthSP", DbType.AnsiString, ReadProperty(OverallHealthSPProperty));


						cmd.ExecuteNonQuery();
					}
          UpdateTable(db, tx, "DELETE PortfolioScenario WHERE PortfolioId = @PortfolioId", "INSERT PortfolioScenario SELECT @PortfolioId, s.ScenarioId FROM Scenario s WITH (NOLOCK) WHERE ScenarioId IN ({0})", ReadProperty(ScenarioIdsProperty));
          UpdateTable(db, tx, "DELETE PortfolioOpportunity WHERE PortfolioId = @PortfolioId", "INSERT PortfolioOpportunity SELECT @PortfolioId, o.OpportunityId FROM Opportunity o WITH (NOLOCK) WHERE OpportunityId IN ({0})", ReadProperty(OpportunityIdsProperty));

					//Update the child properties.
					FieldManager.UpdateChildren(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				conn.Close();
			}

		}


		protected override void DataPortal_DeleteSelf()
		{
			// Deleting an object that is itself marked deleted goes through the same procedure as
			// deleting by id.
			DataPortal_Delete(new SingleCriteria<PortfolioEntity, Guid>(ReadProperty(PortfolioIdProperty)));
		}

		private void DataPortal_Delete(SingleCriteria<PortfolioEntity, Guid> criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();

			using (var cn = (SqlConnection)db.CreateConnection())
			{
				cn.Open();

				using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daPortfolio_Delete"))
				{
					cmd.Connection = cn;

					db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, criteria.Value);
					// The deleting user passed is the logged-in user from the global context,
					// whether called through the static factory or on a loaded object.
					db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
					// The procedure reports through @Deleted whether the row was removed.
					db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);

					cmd.ExecuteNonQuery();

					bool result = Convert.ToBoolean(db.GetParameterValue(cmd, "@Deleted"));
				}

				cn.Close();
			}
		}
		#endregion

		#endregion
	}
}

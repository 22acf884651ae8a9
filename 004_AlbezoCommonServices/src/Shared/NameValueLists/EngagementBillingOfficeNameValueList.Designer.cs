using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using System;
using System.Data;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	#region EngagementBillingOfficeNameValueList - Business Object Layer
	
	/// <summary>
	/// A name/value list of engagement billing offices
	/// </summary>
	[Serializable()]
	public class EngagementBillingOfficeNameValueList : CPNameValueListBase<Guid, EngagementBillingOfficeNameValueList.Result>
	{
		/// <summary>
		/// Creates a namevaluelist of billing offices
		/// </summary>
		public static EngagementBillingOfficeNameValueList GetList()
		{
			return Csla.DataPortal.Fetch<EngagementBillingOfficeNameValueList>();
		}

		/// <summary>
		/// Creates a namevaluelist holding the given billing office
		/// </summary>
		public static EngagementBillingOfficeNameValueList GetBillingOffice(Guid BillingOfficeId)
		{
			return Csla.DataPortal.Fetch<EngagementBillingOfficeNameValueList>(new CriteriaGetBillingOffice(BillingOfficeId));
		}

		#region Data Access

		/// <summary>
		/// Parameterless fetch; loads nothing.
		/// </summary>
		protected void DataPortal_Fetch()
		{
			// This method exists only because it is necessary to explicitly implement all
			// of data access parameterized DataPortal_Fetch versions, even if they
			// do not do anything.
		}

        /// <summary>
		/// Fetches the billing office associated for defaults.
		/// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingOffice criteria)
        {
			RaiseListChangedEvents = false;
			IsReadOnly = false;

			var db = CPUtilities.CreateDatabase();

			var cmdText = new StringBuilder();
			cmdText.Append("SELECT BOD.*, BO.*, R.Name AS RName, R.AlternateName AS RAlterName ");
			cmdText.Append("FROM BillingOfficeInvoiceDefaults BOD WITH (NOLOCK) INNER JOIN ");
			cmdText.Append("BillingOffice BO ON BOD.BillingOfficeID = BO.BillingOfficeId LEFT OUTER JOIN ");
			cmdText.Append("Resources R ON BOD.SecondLevelApprover = R.ResourceId ");
			cmdText.Append("WHERE BO.BillingOfficeId = @BillingOfficeId  " );

			using (var cmd = CPUtilities.GetSqlStringCommand(db, cmdText.ToString()))
			{
                db.AddInParameter(cmd, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);

			    using (var dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dataReader.Read())
                    {
					    Add(new NameValuePair(dataReader.GetGuid("BillingOfficeId"), new Result(
						    dataReader.GetGuid("BillingOfficeId"), 
						    dataReader.GetString("BaseCurrency"), 
						    dataReader.GetString("DefaultInvoiceLanguage"),
						    dataReader.GetGuid("DefaultPaymentTerms"), 
						    dataReader.GetBoolean("PreventRateChanges"),
						    dataReader.GetBoolean("PreventTaxChanges"), 
						    dataReader.GetBoolean("AllowEngagementOverride"),
						    dataReader.GetBoolean("UseTwoLevelApproval"), 
						    dataReader.GetGuid("SecondLevelApprover"), 
						    dataReader.GetString("RName"), 
						    dataReader.GetString("RAlterName"), 
						    dataReader.GetBoolean("UseTwoLevelOnContractOverage"), 
						    dataReader.GetBoolean("UseTwoLevelOnWOffs"),
						    dataReader.GetBoolean("EngagementBillable"), 
						    dataReader.GetBoolean("ForceFixedFeeSelection"),
						    dataReader.GetBoolean("UseInvoiceApproval"), 
						    dataReader.GetGuid("DefaultInvoiceFormat"), 
						    dataReader.GetBoolean("RecognizeRevenue"), 
						    dataReader.GetBoolean("FedAudit"),
						    dataReader.GetGuid("DefaultRemitTo"), 
						    dataReader.GetBoolean("CostRateToUse"),
						    dataReader.GetBoolean("PreventProjectChangeOnExpenses"), 
						    dataReader.GetBoolean("PreventProjectChangesOnTime"),
						    dataReader.GetBoolean("PreventTimeDecertification"), 
						    dataReader.GetString("Description"),
						    dataReader.GetBoolean("Deleted"),
						    dataReader.GetGuid("CostCenter"),
						    dataReader.GetDateTime("AuditEnabledDate"),
						    dataReader.GetBoolean("InvoiceFormatSelection"),
						    dataReader.GetBoolean("Active"),
						    dataReader.GetBoolean("PreventWriteUps"),
						    dataReader.GetBoolean("RestrictTaskAssignments"),
						    dataReader.GetBoolean("AllowOverrideTaskRestriction"),
							dataReader.GetBoolean("AdditionalItem"))));
                    }
                }
			}

			IsReadOnly = true;
			RaiseListChangedEvents = true;
        }

		#endregion

		/// <summary>
		/// Retrieves Billing Office Invoice Defaults.
		/// </summary>
		[Serializable]
		protected internal class CriteriaGetBillingOffice : CPCriteriaBase<CriteriaGetBillingOffice>
		{
            internal CriteriaGetBillingOffice()
            {
            }

			public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            internal CriteriaGetBillingOffice(Guid billingOfficeId)
            {
                BillingOfficeId = billingOfficeId;
            }
		}

		[Serializable]
		public class Result : CPReadOnlyBase<Result>
		{
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }
            
            public static readonly PropertyInfo<string> BaseCurrencyProperty = RegisterProperty<string>(c => c.BaseCurrency);
            public string BaseCurrency
            {
                get { return ReadProperty(BaseCurrencyProperty); }
                set { LoadProperty(BaseCurrencyProperty, value); }
            }
            
            public static readonly PropertyInfo<string> DefaultInvoiceLanguageProperty = RegisterProperty<string>(c => c.DefaultInvoiceLanguage);
            public string DefaultInvoiceLanguage
            {
                get { return ReadProperty(DefaultInvoiceLanguageProperty); }
                set { LoadProperty(DefaultInvoiceLanguageProperty, value); }
            }
            
            public static readonly PropertyInfo<Guid> DefaultPaymentTermsProperty = RegisterProperty<Guid>(c => c.DefaultPaymentTerms);
            public Guid DefaultPaymentTerms
            {
                get { return ReadProperty(DefaultPaymentTermsProperty); }
                set { LoadProperty(DefaultPaymentTermsProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> PreventRateChangesProperty = RegisterProperty<bool>(c => c.PreventRateChanges);
            public bool PreventRateChanges
            {
                get { return ReadProperty(PreventRateChangesProperty); }
                set { LoadProperty(PreventRateChangesProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> PreventTaxChangesProperty = RegisterProperty<bool>(c => c.PreventTaxChanges);
            public bool PreventTaxChanges
            {
                get { return ReadProperty(PreventTaxChangesProperty); }
                set { LoadProperty(PreventTaxChangesProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> AllowEngagementOverrideProperty = RegisterProperty<bool>(c => c.AllowEngagementOverride);
            public bool AllowEngagementOverride
            {
                get { return ReadProperty(AllowEngagementOverrideProperty); }
                set { LoadProperty(AllowEngagementOverrideProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> UseTwoLevelApprovalProperty = RegisterProperty<bool>(c => c.UseTwoLevelApproval);
            public bool UseTwoLevelApproval
            {
                get { return ReadProperty(UseTwoLevelApprovalProperty); }
                set { LoadProperty(UseTwoLevelApprovalProperty, value); }
            }
            
            public static readonly PropertyInfo<Guid> SecondLevelApproverProperty = RegisterProperty<Guid>(c => c.SecondLevelApprover);
            public Guid SecondLevelApprover
            {
                get { return ReadProperty(SecondLevelApproverProperty); }
                set { LoadProperty(SecondLevelApproverProperty, value); }
            }
            
            public static readonly PropertyInfo<string> ResourceNameProperty = RegisterProperty<string>(c => c.ResourceName);
            public string ResourceName
            {
                get { return ReadProperty(ResourceNameProperty); }
                set { LoadProperty(ResourceNameProperty, value); }
            }
            
            public static readonly PropertyInfo<string> ResourceAltNameProperty = RegisterProperty<string>(c => c.ResourceAltName);
            public string ResourceAltName
            {
                get { return ReadProperty(ResourceAltNameProperty); }
                set { LoadProperty(ResourceAltNameProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> UseTwoLevelOnContractOverageProperty = RegisterProperty<bool>(c => c.UseTwoLevelOnContractOverage);
            public bool UseTwoLevelOnContractOverage
            {
                get { return ReadProperty(UseTwoLevelOnContractOverageProperty); }
                set { LoadProperty(UseTwoLevelOnContractOverageProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> UseTwoLevelOnWOffsProperty = RegisterProperty<bool>(c => c.UseTwoLevelOnWOffs);
            public bool UseTwoLevelOnWOffs
            {
                get { return ReadProperty(UseTwoLevelOnWOffsProperty); }
                set { LoadProperty(UseTwoLevelOnWOffsProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> EngagementBillableProperty = RegisterProperty<bool>(c => c.EngagementBillable);
            public bool EngagementBillable
            {
                get { return ReadProperty(EngagementBillableProperty); }
                set { LoadProperty(EngagementBillableProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> ForceFixedFeeSelectionProperty = RegisterProperty<bool>(c => c.ForceFixedFeeSelection);
            public bool ForceFixedFeeSelection
            {
                get { return ReadProperty(ForceFixedFeeSelectionProperty); }
                set { LoadProperty(ForceFixedFeeSelectionProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> UseInvoiceApprovalProperty = RegisterProperty<bool>(c => c.UseInvoiceApproval);
            public bool UseInvoiceApproval
            {
                get { return ReadProperty(UseInvoiceApprovalProperty); }
                set { LoadProperty(UseInvoiceApprovalProperty, value); }
            }
            
            public static readonly PropertyInfo<Guid> DefaultInvoiceFormatProperty = RegisterProperty<Guid>(c => c.DefaultInvoiceFormat);
            public Guid DefaultInvoiceFormat
            {
                get { return ReadProperty(DefaultInvoiceFormatProperty); }
                set { LoadProperty(DefaultInvoiceFormatProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> RecognizeRevenueProperty = RegisterProperty<bool>(c => c.RecognizeRevenue);
            public bool RecognizeRevenue
            {
                get { return ReadProperty(RecognizeRevenueProperty); }
                set { LoadProperty(RecognizeRevenueProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> FedAuditProperty = RegisterProperty<bool>(c => c.FedAudit);
            public bool FedAudit
            {
                get { return ReadProperty(FedAuditProperty); }
                set { LoadProperty(FedAuditProperty, value); }
            }
            
            public static readonly PropertyInfo<Guid> DefaultRemitToProperty = RegisterProperty<Guid>(c => c.DefaultRemitTo);
            public Guid DefaultRemitTo
            {
                get { return ReadProperty(DefaultRemitToProperty); }
                set { LoadProperty(DefaultRemitToProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> CostRateToUseProperty = RegisterProperty<bool>(c => c.CostRateToUse);
            public bool CostRateToUse
            {
                get { return ReadProperty(CostRateToUseProperty); }
                set { LoadProperty(CostRateToUseProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> PreventProjectChangeOnExpensesProperty = RegisterProperty<bool>(c => c.PreventProjectChangeOnExpenses);
            public bool PreventProjectChangeOnExpenses
            {
                get { return ReadProperty(PreventProjectChangeOnExpensesProperty); }
                set { LoadProperty(PreventProjectChangeOnExpensesProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> PreventProjectChangesOnTimeProperty = RegisterProperty<bool>(c => c.PreventProjectChangesOnTime);
            public bool PreventProjectChangesOnTime
            {
                get { return ReadProperty(PreventProjectChangesOnTimeProperty); }
                set { LoadProperty(PreventProjectChangesOnTimeProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> PreventTimeDecertificationProperty = RegisterProperty<bool>(c => c.PreventTimeDecertification);
            public bool PreventTimeDecertification
            {
                get { return ReadProperty(PreventTimeDecertificationProperty); }
                set { LoadProperty(PreventTimeDecertificationProperty, value); }
            }
            
            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get { return ReadProperty(DescriptionProperty); }
                set { LoadProperty(DescriptionProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(c => c.Deleted);
            public bool Deleted
            {
                get { return ReadProperty(DeletedProperty); }
                set { LoadProperty(DeletedProperty, value); }
            }
            
            public static readonly PropertyInfo<Guid> CostCenterProperty = RegisterProperty<Guid>(c => c.CostCenter);
            public Guid CostCenter
            {
                get { return ReadProperty(CostCenterProperty); }
                set { LoadProperty(CostCenterProperty, value); }
            }
            
            public static readonly PropertyInfo<DateTime> AuditEnabledDateProperty = RegisterProperty<DateTime>(c => c.AuditEnabledDate);
            public DateTime AuditEnabledDate
            {
                get { return ReadProperty(AuditEnabledDateProperty); }
                set { LoadProperty(AuditEnabledDateProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> InvoiceFormatSelectionProperty = RegisterProperty<bool>(c => c.InvoiceFormatSelection);
            public bool InvoiceFormatSelection
            {
                get { return ReadProperty(InvoiceFormatSelectionProperty); }
                set { LoadProperty(InvoiceFormatSelectionProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> ActiveProperty = RegisterProperty<bool>(c => c.Active);
            public bool Active
            {
                get { return ReadProperty(ActiveProperty); }
                set { LoadProperty(ActiveProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> PreventWriteUpsProperty = RegisterProperty<bool>(c => c.PreventWriteUps);
            public bool PreventWriteUps
            {
                get { return ReadProperty(PreventWriteUpsProperty); }
                set { LoadProperty(PreventWriteUpsProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> RestrictTaskAssignmentsProperty = RegisterProperty<bool>(c => c.RestrictTaskAssignments);
            public bool RestrictTaskAssignments
            {
                get { return ReadProperty(RestrictTaskAssignmentsProperty); }
                set { LoadProperty(RestrictTaskAssignmentsProperty, value); }
            }
            
            public static readonly PropertyInfo<bool> AllowOverrideTaskRestrictionProperty = RegisterProperty<bool>(c => c.AllowOverrideTaskRestriction);
            public bool AllowOverrideTaskRestriction
            {
                get { return ReadProperty(AllowOverrideTaskRestrictionProperty); }
                set { LoadProperty(AllowOverrideTaskRestrictionProperty, value); }
            }

			public static readonly PropertyInfo<bool> AdditionalItemProperty = RegisterProperty<bool>(c => c.AdditionalItem);
			public bool AdditionalItem
			{
				get { return ReadProperty(AdditionalItemProperty); }
				set { LoadProperty(AdditionalItemProperty, value); }
			}

            public Result() { }
            
            public Result(Guid BillingOfficeId, string BaseCurrency, string DefaultInvoiceLanguage, Guid DefaultPaymentTerms, bool PreventRateChanges, bool PreventTaxChanges, bool AllowEngagementOverride, bool UseTwoLevelApproval, Guid SecondLevelApprover, string ResourceName, string ResourceAltName, bool UseTwoLevelOnContractOverage, bool UseTwoLevelOnWOffs, bool EngagementBillable, bool ForceFixedFeeSelection, bool UseInvoiceApproval, Guid DefaultInvoiceFormat, bool RecognizeRevenue, bool FedAudit, Guid DefaultRemitTo, bool CostRateToUse, bool PreventProjectChangeOnExpenses, bool PreventProjectChangesOnTime, bool PreventTimeDecertification, string Description, bool Deleted, Guid CostCenter, DateTime AuditEnabledDate, bool InvoiceFormatSelection, bool Active, bool PreventWriteUps, bool RestrictTaskAssignments, bool AllowOverrideTaskRestriction, bool AdditionalItem)
            {
				this.BillingOfficeId = BillingOfficeId;
				this.BaseCurrency = BaseCurrency;
				this.DefaultInvoiceLanguage = DefaultInvoiceLanguage;
				this.DefaultPaymentTerms = DefaultPaymentTerms;
				this.PreventRateChanges = PreventRateChanges;
				this.PreventTaxChanges = PreventTaxChanges;
				this.AllowEngagementOverride = AllowEngagementOverride;
				this.UseTwoLevelApproval = UseTwoLevelApproval;
				this.SecondLevelApprover = SecondLevelApprover;
				this.ResourceName = ResourceName;
				this.ResourceAltName = ResourceAltName;
				this.UseTwoLevelOnContractOverage = UseTwoLevelOnContractOverage;
				this.UseTwoLevelOnWOffs = UseTwoLevelOnWOffs;
				this.EngagementBillable = EngagementBillable;
				this.ForceFixedFeeSelection = ForceFixedFeeSelection;
				this.UseInvoiceApproval = UseInvoiceApproval;
				this.DefaultInvoiceFormat = DefaultInvoiceFormat;
				this.RecognizeRevenue = RecognizeRevenue;
				this.FedAudit = FedAudit;
				this.DefaultRemitTo = DefaultRemitTo;
				this.CostRateToUse = CostRateToUse;
				this.PreventProjectChangeOnExpenses = PreventProjectChangeOnExpenses;
				this.PreventProjectChangesOnTime = PreventProjectChangesOnTime;
				this.PreventTimeDecertification = PreventTimeDecertification;
				this.Description = Description;
            	this.Deleted = Deleted;
				this.CostCenter = CostCenter;
				this.AuditEnabledDate = AuditEnabledDate;
				this.InvoiceFormatSelection = InvoiceFormatSelection;
				this.Active = Active;
				this.PreventWriteUps = PreventWriteUps;
				this.RestrictTaskAssignments = RestrictTaskAssignments;
				this.AllowOverrideTaskRestriction = AllowOverrideTaskRestriction;
				this.AdditionalItem = AdditionalItem;
				
            }
		}
	}
	#endregion	// EngagementBillingOfficeNameValueList - Business Object Layer
}

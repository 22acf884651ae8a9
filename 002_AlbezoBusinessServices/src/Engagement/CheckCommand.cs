/*
 * Runs many separate engagement, fixed-fee, product, invoice, address, rate and approval queries
 * through one CSLA command type whose managed properties hold both the inputs and whatever
 * execution stores. Each static factory first calls CanExecuteCommand, then builds a fresh
 * instance with an object initializer. The initializer sets CommandType to a string equal to the
 * factory's own name, plus only the inputs that query takes. The factory then calls
 * DataPortal_Execute on that instance and returns the same object, so callers read their answer
 * from its properties. No state is shared between calls, and properties a factory leaves unset
 * keep their initial values during execution.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;

namespace Albezo.BusinessServices.Engagement
{
    [Serializable]
    public partial class CheckCommand : CPCommandBase<CheckCommand>
    {
        private const string NULLID = "00000000-0000-0000-0000-000000000000";
        /// <summary>
        /// Every factory below consults this before building an object. As written it returns true
        /// for every caller, so none of their SecurityException branches can fire. A restriction
        /// added here would apply to all factories at once.
        /// </summary>
        public static bool CanExecuteCommand()
        {


            return true;
        }

        #region Properties
       /// <summary>
      /// Maps to command type prop variable.
      /// </summary>
        public string CommandType
        {
            get
            {
                // ReadProperty returns the managed field directly, without the authorization check
                // that GetProperty would make. Each factory writes its own method name here, for
                // example HasTask stores "HasTask".
                return ReadProperty(CommandTypeProperty);
            }
            set
            {
                // LoadProperty stores the value without running business rules or authorization
                // and without marking the object dirty. Every setter in this class works the same
                // way, so the factories' object initializers fill inputs silently.
                LoadProperty(CommandTypeProperty, value);
            }
        }

        /// <summary>
        /// Written by HasTask and by GetEngagementFixedFeeTotals, which both copy their fixed fee
        /// Guid into this one field.
        /// </summary>
        public Guid FixedFeeId
        {
            get
            {
                return ReadProperty(FixedFeeIdProperty);
            }
            set
            {
                LoadProperty(FixedFeeIdProperty, value);
            }
        }
      
        /// <summary>
        /// Written by RecognizeRevenue, PreventRateChanges, GetExchangeRate and
        /// GetExchangeRateBasedOnDate.
        /// </summary>
        public Guid BillingOfficeId
        {
            get
            {
                return ReadProperty(BillingOfficeIdProperty);
            }
            set
            {
                LoadProperty(BillingOfficeIdProperty, value);
            }
        }

        /// <summary>
        /// Only GetBurdenRate sets it, together with ResourceId and EffectiveDate.
        /// </summary>
        public Guid CostCenterId
        {
            get
            {
                return ReadProperty(CostCenterIdProperty);
            }
            set
            {
                LoadProperty(CostCenterIdProperty, value);
            }
        }

        /// <summary>
        /// Set by UpdateRequestTime, HasFeature, GetBurdenRate and IsEngagementAvailable.
        /// CheckDelegate does not use it: its resource id arrives as a string and goes into Aid.
        /// </summary>
        public Guid ResourceId
        {
            get
            {
                return ReadProperty(ResourceIdProperty);
            }
            set
            {
                LoadProperty(ResourceIdProperty, value);
            }
        }

        /// <summary>
        /// No factory in this class assigns it, so it keeps its initial value unless a caller sets
        /// it through the public setter.
        /// </summary>
        public Guid ResourceId1
        {
            get
            {
                return ReadProperty(ResourceId1Property);
            }
            set
            {
                LoadProperty(ResourceId1Property, value);
            }
        }

        public Guid BillingRoleId
        {
            get
            {
                return ReadProperty(BillingRoleIdProperty);
            }
            set
            {
                LoadProperty(BillingRoleIdProperty, value);
            }
        }

        /// <summary>
        /// String input used by IsBudgetUsedProduct and CheckDelegate. It is separate from
        /// CommandType, which names the query, and from the Int32 iType that HasBudget uses.
        /// </summary>
        public string Type
        {
            get
            {
                return ReadProperty(TypeProperty);
            }
            set
            {
                LoadProperty(TypeProperty, value);
            }
        }

        /// <summary>
        /// CheckDelegate stores its resourceid argument here as text rather than in the Guid
        /// ResourceId, so nothing in this class parses it.
        /// </summary>
        public string Aid
        {
            get
            {
                return ReadProperty(AidProperty);
            }
            set
            {
                LoadProperty(AidProperty, value);
            }
        }

        /// <summary>
        /// Holds the approver from CheckDelegate as a string, unlike TimeApproverId and
        /// ExpenseApproverId further down, which are Guids.
        /// </summary>
        public string ApproverId
        {
            get
            {
                return ReadProperty(ApproverIdProperty);
            }
            set
            {
                LoadProperty(ApproverIdProperty, value);
            }
        }

        /// <summary>
        /// The only input of DR_RevRec_GLA_Seg_1 and CR_RevRec_GLA_Seg_1. Those two factories
        /// differ only in the CommandType they write.
        /// </summary>
        public string RevenueType
        {
            get
            {
                return ReadProperty(RevenueTypeProperty);
            }
            set
            {
                LoadProperty(RevenueTypeProperty, value);
            }
        }
      
        /// <summary>
        /// Filled from the originalApproverId argument of CheckDelegate and kept as a string like
        /// ApproverId.
        /// </summary>
        public string OriginalApproverid
        {
            get
            {
                return ReadProperty(OriginalApproveridProperty);
            }
            set
            {
                LoadProperty(OriginalApproveridProperty, value);
            }
        }

        /// <summary>
        /// More than half of the factories set this, and many of them set nothing else besides
        /// CommandType. Two results for the same engagement can therefore differ only in their
        /// CommandType text.
        /// </summary>
        public Guid EngagementId
        {
            get
            {
                return ReadProperty(EngagementIdProperty);
            }
            set
            {
                LoadProperty(EngagementIdProperty, value);
            }
        }

        /// <summary>
        /// Only HasActiveProject writes it, copying its argument without a range check.
        /// </summary>
        public Int32 iStatus
        {
            get
            {
                return ReadProperty(iStatusProperty);
            }
            set
            {
                LoadProperty(iStatusProperty, value);
            }
        }

        /// <summary>
        /// Only HasBudget writes it.
        /// </summary>
        public Int32 iType
        {
            get
            {
                return ReadProperty(iTypeProperty);
            }
            set
            {
                LoadProperty(iTypeProperty, value);
            }
        }

        /// <summary>
        /// Written only by HasFeature, together with ResourceId.
        /// </summary>
        public string FeatureCode
        {
            get
            {
                return ReadProperty(FeatureCodeProperty);
            }
            set
            {
                LoadProperty(FeatureCodeProperty, value);
            }
        }

        /// <summary>
        /// An Int32 passed through unchanged by GetAddress. This class never checks its range.
        /// </summary>
        public Int32 useAddress
        {
            get
            {
                return ReadProperty(useAddressProperty);
            }
            set
            {
                LoadProperty(useAddressProperty, value);
            }
        }

        /// <summary>
        /// Nullable to match GetAddress's Guid? parameters, so a null customer reaches execution as
        /// null rather than as an empty Guid.
        /// </summary>
        public Guid? CustomerId
        {
            get
            {
                return ReadProperty(CustomerIdProperty);
            }
            set
            {
                LoadProperty(CustomerIdProperty, value);
            }
        }

        /// <summary>
        /// Written only by GetInvoiceFormatType.
        /// </summary>
        public Guid InvoiceFormatId {
            get
            {
                return ReadProperty(InvoiceFormatIdProperty);
            }
            set
            {
                LoadProperty(InvoiceFormatIdProperty, value);
            }
        }
               
        /// <summary>
        /// Nullable like CustomerId. Only GetAddress sets it.
        /// </summary>
        public Guid? ContactId
        {
            get
            {
                return ReadProperty(ContactIdProperty);
            }
            set
            {
                LoadProperty(ContactIdProperty, value);
            }
        }

        /// <summary>
        /// Shared date input. GetBurdenRate fills it from a DateTime through SmartDate's implicit
        /// conversion, and GetExchangeRateBasedOnDate fills it from ExchDate. GetExchangeRate
        /// leaves it untouched, and that is the only difference between the inputs of the two
        /// exchange-rate factories.
        /// </summary>
        public SmartDate EffectiveDate
        {
            get
            {
                return ReadProperty(EffectiveDateProperty);
            }
            set
            {
                LoadProperty(EffectiveDateProperty, value);
            }
        }

        /// <summary>
        /// No factory in this class writes it, including HasBudget, which passes the engagement and
        /// iType instead.
        /// </summary>
        public Guid BudgetId
        {
            get
            {
                return ReadProperty(BudgetIdProperty);
            }
            set
            {
                LoadProperty(BudgetIdProperty, value);
            }
        }

        public bool CheckViewEdit
        {
            get
            {
                return ReadProperty(CheckViewEditProperty);
            }
            set
            {
                LoadProperty(CheckViewEditProperty, value);
            }
        }

        public string StatusId
        {
            get
            {
                return ReadProperty(StatusIdProperty);
            }
            set
            {
                LoadProperty(StatusIdProperty, value);
            }
        }
       
        public bool bTraceAddress
        {
            get
            {
                return ReadProperty(bTraceAddressProperty);
            }
            set
            {
                LoadProperty(bTraceAddressProperty, value);
            }
        }
 
        public string Level
        {
            get
            {
                return ReadProperty(LevelProperty);
            }
            set
            {
                LoadProperty(LevelProperty, value);
            }
        }

        public string ProductCurrency
        {
            get
            {
                return ReadProperty(ProductCurrencyProperty);
            }
            set
            {
                LoadProperty(ProductCurrencyProperty, value);
            }
        }
        public string EngagementCurrency
        {
            get
            {
                return ReadProperty(EngagementCurrencyProperty);
            }
            set
            {
                LoadProperty(EngagementCurrencyProperty, value);
            }
        }

        public Guid ProductId
        {
            get
            {
                return ReadProperty(ProductIdProperty);
            }
            set
            {
                LoadProperty(ProductIdProperty, value);
            }
        }

        public Guid PriorityId
        {
            get
            {
                return ReadProperty(PriorityIdProperty);
            }
            set
            {
                LoadProperty(PriorityIdProperty, value);
            }
        }

        public string RequestType
        {
            get
            {
                return ReadProperty(RequestTypeProperty);
            }
            set
            {
                LoadProperty(RequestTypeProperty, value);
            }
        }

        public Guid EngagementSLAId
        {
            get
            {
                return ReadProperty(EngagementSLAIdProperty);
            }
            set
            {
                LoadProperty(EngagementSLAIdProperty, value);
            }
        }

        public Guid FunctionId
        {
            get
            {
                return ReadProperty(FunctionIdProperty);
            }
            set
            {
                LoadProperty(FunctionIdProperty, value);
            }
        }

        public SmartDate StartDate
        {
            get
            {
                return ReadProperty(StartDateProperty);
            }
            set
            {
                LoadProperty(StartDateProperty, value);
            }
        }
      
        public SmartDate FinishDate
        {
            get
            {
                return ReadProperty(FinishDateProperty);
            }
            set
            {
                LoadProperty(FinishDateProperty, value);
            }
        }

        public Guid BillingRateId
        {
            get
            {
                return ReadProperty(BillingRateIdProperty);
            }
            set
            {
                LoadProperty(BillingRateIdProperty, value);
            }
        }

        public string UserDefinedID
        {
            get
            {
                return ReadProperty(UserDefinedIDProperty);
            }
            set
            {
                LoadProperty(UserDefinedIDProperty, value);
            }
        }

        public string Deliverable
        {
            get
            {
                return ReadProperty(DeliverableProperty);
            }
            set
            {
                LoadProperty(DeliverableProperty, value);
            }
        }

        public decimal BillingAmount
        {
            get
            {
                return ReadProperty(BillingAmountProperty);
            }
            set
            {
                LoadProperty(BillingAmountProperty, value);
            }
        }

        public SmartDate BillingDate
        {
            get
            {
                return ReadProperty(BillingDateProperty);
            }
            set
            {
                LoadProperty(BillingDateProperty, value);
            }
        }

        /// <summary>
        /// Written only by ValidateBillingRole and stored as the raw string. Nothing here parses or
        /// checks it.
        /// </summary>
        public string QuickProjectXML
        {
            get
            {
                return ReadProperty(QuickProjectXMLProperty);
            }
            set
            {
                LoadProperty(QuickProjectXMLProperty, value);
            }
        }

        public SmartDate ProductDate
        {
            get
            {
                return ReadProperty(ProductDateProperty);
            }
            set
            {
                LoadProperty(ProductDateProperty, value);
            }
        }

        public string Name
        {
            get
            {
                return ReadProperty(NameProperty);
            }
            set
            {
                LoadProperty(NameProperty, value);
            }
        }

        /// <summary>
        /// Not set by any factory here, and separate from FixedFeeId, which HasTask and
        /// GetEngagementFixedFeeTotals fill.
        /// </summary>
        public Guid EngFixedFeeId
        {
            get
            {
                return ReadProperty(EngFixedFeeIdProperty);
            }
            set
            {
                LoadProperty(EngFixedFeeIdProperty, value);
            }
        }

        public Guid EngProductId
        {
            get
            {
                return ReadProperty(EngProductIdProperty);
            }
            set
            {
                LoadProperty(EngProductIdProperty, value);
            }
        }

        /// <summary>
        /// No factory writes this or the Return* properties that follow. Whatever the returned
        /// instance holds in them comes from DataPortal_Execute or from the object's initial state.
        /// </summary>
        public bool Found
        {
            get
            {
                return ReadProperty(FoundProperty);
            }
            set
            {
                LoadProperty(FoundProperty, value);
            }
        }

        public Guid? ReturnId
        {
            get
            {
                return ReadProperty(ReturnIdProperty);
            }
            set
            {
                LoadProperty(ReturnIdProperty, value);
            }
        }

        public Int16 ReturnInt16
        {
            get
            {
                return ReadProperty(ReturnInt16Property);
            }
            set
            {
                LoadProperty(ReturnInt16Property, value);
            }
        }

        public Int32 ReturnInt32
        {
            get
            {
                return ReadProperty(ReturnInt32Property);
            }
            set
            {
                LoadProperty(ReturnInt32Property, value);
            }
        }

        public string ReturnString
        {
            get
            {
                return ReadProperty(ReturnStringProperty);
            }
            set
            {
                LoadProperty(ReturnStringProperty, value);
            }
        }

        /// <summary>
        /// Like the other flags below, it is never assigned by a factory in this class.
        /// </summary>
        public bool BOLockDesubmit
        {
            get
            {
                return ReadProperty(BOLockDesubmitProperty);
            }
            set
            {
                LoadProperty(BOLockDesubmitProperty, value);
            }
        }
      
        public bool BOLockTransfer
        {
            get
            {
                return ReadProperty(BOLockTransferProperty);
            }
            set
            {
                LoadProperty(BOLockTransferProperty, value);
            }
        }

        public decimal ReturnDecimal
        {
            get
            {
                return ReadProperty(ReturnDecimalProperty);
            }
            set
            {
                LoadProperty(ReturnDecimalProperty, value);
            }
        }

        /// <summary>
        /// Not written by GetAddress, which fills only CustomerId, ContactId, useAddress and
        /// bTraceAddress.
        /// </summary>
        public string Address
        {
            get
            {
                return ReadProperty(AddressProperty);
            }
            set
            {
                LoadProperty(AddressProperty, value);
            }
        }
        public Guid WorklocationGroupId
        {
            get
            {
                return ReadProperty(WorklocationGroupIdProperty);
            }
            set
            {
                LoadProperty(WorklocationGroupIdProperty, value);
            }
        }
        public Guid WorkLocationId
        {
            get
            {
                return ReadProperty(WorkLocationIdProperty);
            }
            set
            {
                LoadProperty(WorkLocationIdProperty, value);
            }
        }
        public Guid WorkCodeCategoryId
        {
            get
            {
                return ReadProperty(WorkCodeCategoryIdProperty);
            }
            set
            {
                LoadProperty(WorkCodeCategoryIdProperty, value);
            }
        }
        public Guid WorkCodeId
        {
            get
            {
                return ReadProperty(WorkCodeIdProperty);
            }
            set
            {
                LoadProperty(WorkCodeIdProperty, value);
            }
        }

        public bool TaskRestriction
        {
            get
            {
                return ReadProperty(TaskRestrictionProperty);
            }
            set
            {
                LoadProperty(TaskRestrictionProperty, value);
            }
        }

        public bool EnablePrjTskRestriction
        {
            get
            {
                return ReadProperty(EnablePrjTskRestrictionProperty);
            }
            set
            {
                LoadProperty(EnablePrjTskRestrictionProperty, value);
            }
        }

        /// <summary>
        /// Uses the compact one-line accessor form with the same ReadProperty/LoadProperty pair as
        /// the longer properties.
        /// </summary>
        public string CountryCode
        {
            get { return ReadProperty(CountryCodeProperty); }
            set { LoadProperty(CountryCodeProperty, value); }
        }

        public string BillingType
        {
            get
            {
                return ReadProperty(BillingTypeProperty);
            }
            set
            {
                LoadProperty(BillingTypeProperty, value);
            }
        }
        public string Currency
        {
            get
            {
                return ReadProperty(CurrencyProperty);
            }
            set
            {
                LoadProperty(CurrencyProperty, value);
            }
        }
        public decimal Discount
        {
            get
            {
                return ReadProperty(DiscountProperty);
            }
            set
            {
                LoadProperty(DiscountProperty, value);
            }
        }
        /// <summary>
        /// Not assigned by any factory here, including GetEngagementFixedFeeTotals, which only sets
        /// FixedFeeId.
        /// </summary>
        public FixedFeeEntityTotalsObject FixedFeeEntityTotals
        {
            get
            {
                return ReadProperty(FixedFeeEntityTotalsProperty);
            }
            set
            {
                LoadProperty(FixedFeeEntityTotalsProperty, value);
            }
        }
        #region "Expense/Time Approval"
        /// <summary>
        /// These approval properties follow the same managed-property pattern and are not set by
        /// any factory here. The approver ids here are Guids, while CheckDelegate passes its
        /// approver ids as strings.
        /// </summary>
        public bool EnableProjectTimeApproval
        {
            get { return ReadProperty(EnableProjectTimeApprovalProperty); }
            set { LoadProperty(EnableProjectTimeApprovalProperty, value); }
        }
        public Guid TimeApproverId
        {
            get { return ReadProperty(TimeApproverIdProperty); }
            set { LoadProperty(TimeApproverIdProperty, value); }
        }
        public string TimeApproverName
        {
            get { return ReadProperty(TimeApproverNameProperty); }
            set { LoadProperty(TimeApproverNameProperty, value); }
        }
        public Guid ExpenseApproverId
        {
            get { return ReadProperty(ExpenseApproverIdProperty); }
            set { LoadProperty(ExpenseApproverIdProperty, value); }
        }
        public string ExpenseApproverName
        {
            get { return ReadProperty(ExpenseApproverNameProperty); }
            set { LoadProperty(ExpenseApproverNameProperty, value); }
        }
        public bool ExpAppIsHidden
        {
            get { return ReadProperty(ExpAppIsHiddenProperty); }
            set { LoadProperty(ExpAppIsHiddenProperty, value); }
        }
        #endregion
        #endregion

        #region Methods
        /// <summary>
        /// Every factory has this shape: it checks CanExecuteCommand, builds a new instance with
        /// CommandType and inputs, runs DataPortal_Execute and returns the instance. Here the
        /// inputs are the product id and the type string. The caller gets the whole command object
        /// back, not a plain value.
        /// </summary>
        public static CheckCommand IsBudgetUsedProduct(Guid productId, string type)
        {
            // Checked before any object is built, so a refusal throws SecurityException without
            // creating or executing anything.
            if (!CheckCommand.CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            // The object initializer runs the property setters, so every input goes in through
            // LoadProperty before execution starts.
            CheckCommand result = new CheckCommand() { CommandType = "IsBudgetUsedProduct", ProductId = productId, Type = type };

            // Called directly on the instance rather than through DataPortal.Execute. It runs
            // synchronously on the caller's thread, and any exception it throws leaves this
            // factory uncaught.
            result.DataPortal_Execute();

            // The returned object is the same one that carried the inputs, so callers read results
            // from its properties.
            return result;
        }
        /// <summary>
        /// Takes only a fixed fee id. GetEngagementFixedFeeTotals writes the same field, so objects
        /// built by the two factories differ only in CommandType.
        /// </summary>
        public static CheckCommand HasTask(Guid fixedFeeId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasTask", FixedFeeId = fixedFeeId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Engagement-only input. Many factories below build objects that match this one apart from
        /// the CommandType string.
        /// </summary>
        public static CheckCommand HasOpenTask(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasOpenTask", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Takes no input. Only CommandType is set, so every other property keeps its initial value
        /// when execution runs.
        /// </summary>
        public static CheckCommand GetANOption()
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetANOption" };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Like GetANOption, Engagement_PL and GetHoursPerDay, it passes no input beyond the
        /// CommandType string.
        /// </summary>
        public static CheckCommand AssignGL()
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "AssignGL" };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// In the initializer, the left-hand BillingOfficeId names the new object's property and
        /// the right-hand one names the parameter. The value is therefore copied across despite the
        /// identical names.
        /// </summary>
        public static CheckCommand RecognizeRevenue(Guid BillingOfficeId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "RecognizeRevenue", BillingOfficeId = BillingOfficeId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Passes both the engagement and the iStatus value. The status is copied as given, with no
        /// range check.
        /// </summary>
        public static CheckCommand HasActiveProject(Guid engagementId, Int32 iStatus)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasActiveProject", EngagementId = engagementId, iStatus = iStatus };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// The Int32 argument goes into iType, not Type, which keeps it apart from the string Type
        /// used by IsBudgetUsedProduct and CheckDelegate.
        /// </summary>
        public static CheckCommand HasBudget(Guid engagementId, Int32 iType)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasBudget",  EngagementId = engagementId, iType = iType };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Engagement-only input. Its object differs from HasNonCommittedInvoice's only by
        /// CommandType.
        /// </summary>
        public static CheckCommand HasNonCommittedCreditNote(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasNonCommittedCreditNote", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Same engagement-only shape as HasOpenTask. A Guid.Empty argument is passed through
        /// unchanged.
        /// </summary>
        public static CheckCommand  HasP2AInvoice(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasP2AInvoice", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// The only factory keyed by InvoiceFormatId. The Guid is copied without any check for
        /// emptiness.
        /// </summary>
        public static CheckCommand GetInvoiceFormatType(Guid invoiceFormatId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetInvoiceFormatType", InvoiceFormatId = invoiceFormatId };

            result.DataPortal_Execute();

            return result;
        }
    
        public static CheckCommand  HasNonCommittedInvoice(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasNonCommittedInvoice", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Engagement-only input. No billing amount or date is set here.
        /// </summary>
        public static CheckCommand HasBillableItem(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasBillableItem", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// HasRecognizedFixedFees, HasFixedFees, HasBilledFixedFees and HasRevFixedFees all take
        /// just an engagement id. The CommandType literal is the only thing separating their
        /// objects.
        /// </summary>
        public static CheckCommand  HasRecognizedFixedFees(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasRecognizedFixedFees", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// HasRecognizedProducts, HasInvoicedProducts and HasRevProducts share the same
        /// engagement-only input and are told apart only by CommandType.
        /// </summary>
        public static CheckCommand HasRecognizedProducts(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasRecognizedProducts", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        public static CheckCommand HasInvoicedProducts(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasInvoicedProducts", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Same two inputs as IsEngagementAvailable, engagement and resource, differing only in the
        /// CommandType string.
        /// </summary>
        public static CheckCommand UpdateRequestTime(Guid engagementId, Guid resourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "UpdateRequestTime", EngagementId = engagementId, ResourceId = resourceId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// All four arguments are strings, and none is parsed or validated here. resourceid goes
        /// into Aid, approverId into ApproverId and originalApproverId into OriginalApproverid. The
        /// parameter named Type hides System.Type inside this method, and Type = Type copies it to
        /// the property.
        /// </summary>
        public static CheckCommand CheckDelegate(string Type, string resourceid, string approverId, string originalApproverId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "CheckDelegate", Type = Type, Aid = resourceid, ApproverId = approverId, OriginalApproverid = originalApproverId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Engagement-only input, built exactly like HasOpenTask apart from CommandType.
        /// </summary>
        public static CheckCommand CheckQuickPlankEngagementMandatory(Guid EngagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "CheckQuickPlankEngagementMandatory", EngagementId = EngagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Carries the engagement id plus the QuickProjectXML text. The XML is stored unparsed, so
        /// malformed text is not detected in this method.
        /// </summary>
        public static CheckCommand ValidateBillingRole(Guid EngagementId, string QuickProjectXML)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "ValidateBillingRole", EngagementId = EngagementId, QuickProjectXML = QuickProjectXML };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Engagement-only input, one of the four fixed-fee factories that differ only in
        /// CommandType.
        /// </summary>
        public static CheckCommand HasFixedFees(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasFixedFees", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Copies both nullable ids as given, so a null customer or contact reaches execution
        /// unchanged. useAddress and bTraceAddress are copied without checks.
        /// </summary>
        public static CheckCommand GetAddress(Guid? CustomerId, Guid? ContactId, int useAddress, bool bTraceAddress)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetAddress", CustomerId = CustomerId, ContactId = ContactId, useAddress = useAddress, bTraceAddress = bTraceAddress };

            result.DataPortal_Execute();

            return result;

        }
        /// <summary>
        /// Unlike GetAddress, it supplies no useAddress value or nullable ids; only EngagementId is
        /// set.
        /// </summary>
        public static CheckCommand GetUseAddressByEngagementId(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");
            
            CheckCommand result = new CheckCommand { CommandType = "GetUseAddressByEngagementId", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Engagement-only input.
        /// </summary>
        public static CheckCommand HasBilledFixedFees(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasBilledFixedFees", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Engagement-only input, matching HasBilledFixedFees except for CommandType.
        /// </summary>
        public static CheckCommand HasRevFixedFees(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasRevFixedFees", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Takes no input; only CommandType is written before execution.
        /// </summary>
        public static CheckCommand Engagement_PL()
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "Engagement_PL" };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Writes only RevenueType. CR_RevRec_GLA_Seg_1 below builds the same object with a
        /// different CommandType.
        /// </summary>
        public static CheckCommand DR_RevRec_GLA_Seg_1(string revenueType)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "DR_RevRec_GLA_Seg_1", RevenueType = revenueType };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Mirrors DR_RevRec_GLA_Seg_1 field for field; swapping the two literals would swap which
        /// query the object names.
        /// </summary>
        public static CheckCommand CR_RevRec_GLA_Seg_1(string revenueType)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "CR_RevRec_GLA_Seg_1", RevenueType = revenueType };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Engagement-only input, one of the three product factories that differ only in
        /// CommandType.
        /// </summary>
        public static CheckCommand HasRevProducts(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasRevProducts", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// Pairs a resource Guid with a feature code string. Neither is checked here, so a null
        /// featureCode is stored as null.
        /// </summary>
        public static CheckCommand HasFeature(Guid resourceId,string featureCode)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "HasFeature", ResourceId = resourceId, FeatureCode = featureCode };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Same single input as RecognizeRevenue, just the billing office id.
        /// </summary>
        public static CheckCommand PreventRateChanges(Guid BillingOfficeId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "PreventRateChanges", BillingOfficeId = BillingOfficeId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Engagement-only input. The Deliverable and BillingAmount properties are not set by this
        /// factory.
        /// </summary>
        public static CheckCommand GetDeliverableAmount(Guid engagementId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetDeliverableAmount", EngagementId = engagementId };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// The fixedFee argument goes into FixedFeeId, the same field HasTask uses.
        /// </summary>
        public static CheckCommand GetEngagementFixedFeeTotals(Guid fixedFee)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetEngagementFixedFeeTotals", FixedFeeId = fixedFee };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// The DateTime argument becomes a SmartDate through the implicit conversion CSLA's
        /// SmartDate defines, and it is stored in EffectiveDate, the field
        /// GetExchangeRateBasedOnDate also uses.
        /// </summary>
        public static CheckCommand GetBurdenRate(Guid ResourceId, Guid CostCenterId, DateTime EffectiveDate)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetBurdenRate", ResourceId = ResourceId, CostCenterId = CostCenterId, EffectiveDate = EffectiveDate };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Sets the billing office and both currency codes, which are copied without checks.
        /// EffectiveDate stays unset, the one input that separates this from
        /// GetExchangeRateBasedOnDate.
        /// </summary>
        public static CheckCommand GetExchangeRate(Guid BillingOfficeId, string ProductCurrency, string EngagementCurrency)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand
            {
                CommandType = "GetExchangeRate",
                BillingOfficeId = BillingOfficeId,
                ProductCurrency = ProductCurrency,
                EngagementCurrency = EngagementCurrency
            };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Same inputs as GetExchangeRate plus ExchDate, which is stored in EffectiveDate.
        /// </summary>
        public static CheckCommand GetExchangeRateBasedOnDate(Guid BillingOfficeId, string ProductCurrency, string EngagementCurrency, SmartDate ExchDate)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand
            {
                CommandType = "GetExchangeRateBasedOnDate",
                BillingOfficeId = BillingOfficeId,
                ProductCurrency = ProductCurrency,
                EngagementCurrency = EngagementCurrency,
                EffectiveDate = ExchDate
            };

            result.DataPortal_Execute();

            return result;
        }
        /// <summary>
        /// Takes no input; only CommandType is set.
        /// </summary>
        public static CheckCommand GetHoursPerDay()
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "GetHoursPerDay" };

            result.DataPortal_Execute();

            return result;
        }

        /// <summary>
        /// System.Guid here is the same type as Guid elsewhere. The inputs match
        /// UpdateRequestTime's, and only CommandType differs.
        /// </summary>
        public static CheckCommand IsEngagementAvailable(System.Guid engagementId, System.Guid resourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            CheckCommand result = new CheckCommand { CommandType = "IsEngagementAvailable", EngagementId = engagementId, ResourceId = resourceId };

            result.DataPortal_Execute();

            return result;
        }

       
        #endregion
    }
}

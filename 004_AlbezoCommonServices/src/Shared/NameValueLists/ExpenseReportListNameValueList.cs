/*
 * Loads read-only lists of expense rows as string-keyed name/value pairs through the CSLA data
 * portal. Each public static factory builds an ExpenseDTOFilter or takes one, wraps it with a
 * repository in a criteria object, and calls DataPortal.Fetch. DataPortal.Fetch dispatches on the
 * criteria's runtime type to the matching DataPortal_Fetch overload. Each overload queries the
 * repository once, copies every returned row into a CreateExpenseReportListResult through one of
 * its four constructors, and adds it under a key built from the row's ids. The criteria base class
 * supplies an ExpenseRepository whenever the caller passes no repository.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.ComponentModel;
    using Albezo.CommonServices.BO;
    using Csla;

    /// <summary>
    /// Keys are strings so that a key can join two ids, as the by-resource fetch does. Each value
    /// is a CreateExpenseReportListResult whose filled properties depend on which fetch produced
    /// it.
    /// </summary>
    [Serializable()]
    public class ExpenseReportListNameValueList : CPNameValueListBase<string, ExpenseReportListNameValueList.CreateExpenseReportListResult>
    {
        /// <summary>
        /// Narrows the query to the given resource, with Editable set to true and ApprovalStatus
        /// set to ExpenseReportStatus.Entered, then delegates to the filter overload.
        /// </summary>
        public static ExpenseReportListNameValueList GetListByResourceId(Guid resourceId, IExpenseRepository repository = null)
        {
            return GetListByResourceId(new ExpenseDTOFilter(){ResourceId = resourceId, Editable = true, ExpenseReportId = Guid.Empty, ApprovalStatus = ExpenseReportStatus.Entered}, repository);
        }

        /// <summary>
        /// Passes the filter through unchanged. A null repository is replaced with an
        /// ExpenseRepository inside the CriteraExpenseList constructor, not here.
        /// </summary>
        public static ExpenseReportListNameValueList GetListByResourceId(ExpenseDTOFilter filter, IExpenseRepository repository = null)
        {
            // CSLA picks DataPortal_Fetch(CriteriaGetExpenseListByResource) because that parameter
            // type matches this criteria. This criteria constructor takes the repository first and
            // the filter second, unlike the engagement one.
            return Csla.DataPortal.Fetch<ExpenseReportListNameValueList>(new CriteriaGetExpenseListByResource(repository, filter));
        }

        /// <summary>
        /// Only ResourceId and EngagementId are set on the new filter; every other filter member
        /// keeps its default value.
        /// </summary>
        public static ExpenseReportListNameValueList GetListByEngagementId(Guid resourceId, Guid engagementId, IExpenseRepository repository = null)
        {
            return GetListByEngagementId(new ExpenseDTOFilter(){ResourceId = resourceId, EngagementId = engagementId}, repository);
        }

        /// <summary>
        /// The filter object goes straight into the criteria, so changes the caller makes to it
        /// after this call returns do not affect the fetch, which has already run.
        /// </summary>
        public static ExpenseReportListNameValueList GetListByEngagementId(ExpenseDTOFilter filter, IExpenseRepository repository = null)
        {
            return Csla.DataPortal.Fetch<ExpenseReportListNameValueList>(new CriteriaGetExpenseListByEngagement(filter, repository));
        }

        /// <summary>
        /// Only ApproverId goes into the filter. The approver type travels separately in the
        /// criteria, where it later decides whether the threshold text is filled in.
        /// </summary>
        public static ExpenseReportListNameValueList GetExpenseReportByApprover(Guid approverId, ApproverTypes approverType, IExpenseRepository repository = null)
        {
            return GetExpenseReportByApprover(approverType, new ExpenseDTOFilter(){ApproverId = approverId}, repository);
        }

        /// <summary>
        /// Runs the DataPortal_Fetch(CriteriaGetExpenseListByApprover) overload, which keys rows by
        /// expense report id rather than by expense id.
        /// </summary>
        public static ExpenseReportListNameValueList GetExpenseReportByApprover(ApproverTypes approverType, ExpenseDTOFilter filter, IExpenseRepository repository = null)
        {
            return Csla.DataPortal.Fetch<ExpenseReportListNameValueList>(new CriteriaGetExpenseListByApprover(approverType, filter, repository));
        }

        /// <summary>
        /// Copies the four ids into the filter and passes maxRecords on separately. How unset ids
        /// and the record cap are applied is left entirely to the repository's GetByOptionalParams.
        /// </summary>
        public static ExpenseReportListNameValueList GetExpenseListByOptionalParams(int maxRecords, Guid customerId, Guid engagementId,
            Guid projectId, Guid resourceId, IExpenseRepository repository = null)
        {
            return GetExpenseListByOptionalParams(maxRecords, new ExpenseDTOFilter(){CustomerId = customerId, EngagementId = engagementId, ProjectId = projectId, ResourceId = resourceId}, repository);
        }

        /// <summary>
        /// maxRecords is not checked here, so zero or negative values reach the repository exactly
        /// as given.
        /// </summary>
        public static ExpenseReportListNameValueList GetExpenseListByOptionalParams(int maxRecords, ExpenseDTOFilter filter, IExpenseRepository repository = null)
        {
            return Csla.DataPortal.Fetch<ExpenseReportListNameValueList>(new CriteriaGetExpenseListByOptionalParams(maxRecords, repository, filter));
        }

        /// <summary>
        /// Builds the per-resource list, and it is the only fetch that fills Rejected, Reason and
        /// AttachStatus. It uses the 17-argument result constructor.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseListByResource criteria)
        {
            // Turns off ListChanged notifications so the bulk load below does not raise one event
            // per added row.
            this.RaiseListChangedEvents = false;
            // The list must be writable while loading, because CSLA name/value lists reject Add
            // while IsReadOnly is true.
            this.IsReadOnly = false;

            // If the repository throws, the restore steps below are skipped, but the exception
            // leaves through DataPortal.Fetch and the caller receives no list. An empty result
            // still yields an empty, read-only list.
            var resultSet = criteria.Repository.GetByResourceId(criteria.Filter);
            foreach (var _item in resultSet)
            {
                // The key is the expense id and the CCFeedId joined by "|". So two rows with the
                // same ExpenseId but different CCFeedId values get distinct keys, such as
                // "<ExpenseId>|<CCFeedIdA>" and "<ExpenseId>|<CCFeedIdB>".
                this.Add(new NameValuePair(_item.ExpenseId.ToString() + "|" + _item.CCFeedId.ToString(),
                    new CreateExpenseReportListResult(
                        _item.ExpenseId,
                        _item.ProjectName,
                        _item.ProjectFullName,
                        _item.ExpenseDate,
                        _item.ExpenseCategory,
                        _item.ExpenseType,
                        _item.Total,
                        _item.ConvertedTotal,
                        _item.CurrencyCode,
                        _item.Billable,
                        _item.Rejected,
                        _item.Reason,
                        _item.ExpenseDescription,
                        _item.ReimbursableExpense,
                        _item.CustomerName,
                        _item.EngagementName,
                        _item.AttachStatus
                        )
                    ));
            }

            // Locks the list again before notifications resume, so consumers that react to the
            // re-enabled events already see a read-only list.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds the per-engagement list with the 14-argument constructor. Rejected, Reason and
        /// AttachStatus therefore stay at their defaults of false, null and 0.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseListByEngagement criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var resultSet = criteria.Repository.GetByEngagementId(criteria.Filter);
            foreach (var _item in resultSet)
            {
                // The key is the ExpenseId alone. If the repository returns the same expense
                // twice, both pairs are added with the same key, since nothing here checks for
                // repeats.
                this.Add(new NameValuePair(_item.ExpenseId.ToString(),
                    new CreateExpenseReportListResult(
                        _item.ExpenseId,
                        _item.ProjectName,
                        _item.ProjectFullName,
                        _item.ExpenseDate,
                        _item.ExpenseCategory,
                        _item.ExpenseType,
                        _item.Total,
                        _item.ConvertedTotal,
                        _item.CurrencyCode,
                        _item.Billable,
                        _item.ExpenseDescription,
                        _item.ReimbursableExpense,
                        _item.CustomerName,
                        _item.EngagementName
                        )
                    ));
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds a list of expense reports, not single expenses, for an approver. Each value
        /// carries the report id, number, submitter, submit date, approver type and status.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseListByApprover criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            // Both the approver type and the filter go to the repository, so the same ApproverId
            // can produce different rows for different approver types.
            var resultSet = criteria.Repository.GetByApproverId(criteria.ApproverType, criteria.Filter);
            foreach (var _item in resultSet)
            {
                // The result is held in a local so the threshold text can be attached before the
                // pair is added. The row's Name becomes ResourceName, and its ApprovalStatus
                // becomes ExpenseReportStatusId.
                CreateExpenseReportListResult _clientResultSet = new CreateExpenseReportListResult(
                        _item.ExpenseReportId,
                        _item.ExpenseReportNumber,
                        _item.Name,
                        _item.ResourceId,
                        _item.ResourceSubmitDate,
                        criteria.ApproverType,
                        _item.ApprovalStatus
                    );
                // The threshold is shown only when both conditions hold. Other approver types, or
                // rows without threshold use, leave CurrentThresholdLimt null.
                if (criteria.ApproverType == ApproverTypes.FinalApprover && _item.UseThresholdExpense == true)
                {
                    // Joins the currency and the amount with one space. For example, BaseCurrency
                    // "EUR" and an amount of 250 give "EUR 250". The amount's format follows its
                    // ToString with the current culture.
                    _clientResultSet.CurrentThresholdLimt = _item.BaseCurrency + " " + _item.ThresholdExpenseAmount.ToString();
                }
                // Keyed by ExpenseReportId, so one pair stands for each report row returned.
                this.Add(new NameValuePair(_item.ExpenseReportId.ToString(),
                    _clientResultSet
                    ));
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds the capped, optionally filtered list with the 19-argument constructor, which
        /// carries ids, pricing parts and workflow flags instead of display names.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseListByOptionalParams criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            // MaxRecords and the filter are forwarded together. Any limiting of the row count
            // happens in the repository, not in this loop.
            var resultSet = criteria.Repository.GetByOptionalParams(criteria.MaxRecords, criteria.Filter);
            foreach (var _item in resultSet)
            {
                // Keyed by ExpenseId. The row's Description lands in ExpenseDescription through
                // the constructor.
                this.Add(new NameValuePair(_item.ExpenseId.ToString(),
                    new CreateExpenseReportListResult(
                        _item.ExpenseId,
                        _item.CustomerId,
                        _item.EngagementId,
                        _item.ProjectId,
                        _item.ResourceId,
                        _item.CategoryId,
                        _item.ExpenseTypeId,
                        _item.ExpenseDate,
                        _item.Description,
                        _item.Billable,
                        _item.Quantity,
                        _item.UnitPrice,
                        _item.TaxAmount,
                        _item.CurrencyCode,
                        _item.ExchangeRate,
                        _item.Editable,
                        _item.SubmittedForApproval,
                        _item.ExpenseReportId,
                        _item.ReimbursableExpense
                        )
                    ));
            }

            // Same relock-then-notify order as the other fetches.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// One value type serves all four list shapes. Each constructor fills a different subset of
        /// properties, and everything it skips stays at the type's default. Nearly every accessor
        /// uses ReadProperty and LoadProperty, which bypass CSLA authorization and business rules,
        /// so a setter simply stores the value.
        /// </summary>
        [Serializable]
        public class CreateExpenseReportListResult : CPReadOnlyBase<CreateExpenseReportListResult>
        {
            /// <summary>
            /// Set only by the approver constructor, so it reads as the enum's default value in
            /// lists from the other three fetches.
            /// </summary>
            public static readonly PropertyInfo<ApproverTypes> ApproverTypeProperty = RegisterProperty<ApproverTypes>(c => c.ApproverType);

            public ApproverTypes ApproverType
            {
                get { return base.ReadProperty(ApproverTypeProperty); }
                set { base.LoadProperty(ApproverTypeProperty, value); }
            }

            /// <summary>
            /// Filled by the resource, engagement and optional-parameter paths. Approver lists
            /// leave it at its default and use ExpenseReportId instead.
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseIdProperty = RegisterProperty<Guid>(c => c.ExpenseId);

            public Guid ExpenseId
            {
                get { return base.ReadProperty(ExpenseIdProperty); }
                set { base.LoadProperty(ExpenseIdProperty, value); }
            }

            /// <summary>
            /// CustomerId, EngagementId, ProjectId, CategoryId and ExpenseTypeId are filled only by
            /// the optional-parameter constructor. The other paths carry names instead of these
            /// ids.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

            public Guid CustomerId
            {
                get { return base.ReadProperty(CustomerIdProperty); }
                set { base.LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);

            public Guid EngagementId
            {
                get { return base.ReadProperty(EngagementIdProperty); }
                set { base.LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);

            public Guid ProjectId
            {
                get { return base.ReadProperty(ProjectIdProperty); }
                set { base.LoadProperty(ProjectIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CategoryIdProperty = RegisterProperty<Guid>(c => c.CategoryId);

            public Guid CategoryId
            {
                get { return base.ReadProperty(CategoryIdProperty); }
                set { base.LoadProperty(CategoryIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ExpenseTypeIdProperty = RegisterProperty<Guid>(c => c.ExpenseTypeId);

            public Guid ExpenseTypeId
            {
                get { return base.ReadProperty(ExpenseTypeIdProperty); }
                set { base.LoadProperty(ExpenseTypeIdProperty, value); }
            }

            /// <summary>
            /// ProjectName and ProjectFullName come only from the resource and engagement paths.
            /// </summary>
            public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);

            public string ProjectName
            {
                get { return base.ReadProperty(ProjectNameProperty); }
                set { base.LoadProperty(ProjectNameProperty, value); }
            }
            
            public static readonly PropertyInfo<string> ProjectFullNameProperty = RegisterProperty<string>(c => c.ProjectFullName);

            public string ProjectFullName
            {
                get { return base.ReadProperty(ProjectFullNameProperty); }
                set { base.LoadProperty(ProjectFullNameProperty, value); }
            }

            /// <summary>
            /// A plain DateTime, unlike ResourceSubmitDate below, which is a SmartDate.
            /// </summary>
            public static readonly PropertyInfo<DateTime> ExpenseDateProperty = RegisterProperty<DateTime>(c => c.ExpenseDate);

            public DateTime ExpenseDate
            {
                get { return base.ReadProperty(ExpenseDateProperty); }
                set { base.LoadProperty(ExpenseDateProperty, value); }
            }

            /// <summary>
            /// Filled from the row's ExpenseCategory field in both the resource and engagement
            /// fetches.
            /// </summary>
            public static readonly PropertyInfo<string> ExpenseCategoryNameProperty = RegisterProperty<string>(c => c.ExpenseCategoryName);

            public string ExpenseCategoryName
            {
                get { return base.ReadProperty(ExpenseCategoryNameProperty); }
                set { base.LoadProperty(ExpenseCategoryNameProperty, value); }
            }

            public static readonly PropertyInfo<string> ExpenseTypeProperty = RegisterProperty<string>(c => c.ExpenseType);

            public string ExpenseType
            {
                get { return base.ReadProperty(ExpenseTypeProperty); }
                set { base.LoadProperty(ExpenseTypeProperty, value); }
            }

            /// <summary>
            /// Total and ConvertedTotal are copied as the repository delivers them. Nothing in this
            /// type computes them from Quantity, UnitPrice, TaxAmount or ExchangeRate.
            /// </summary>
            public static readonly PropertyInfo<decimal> TotalProperty = RegisterProperty<decimal>(c => c.Total);

            public decimal Total
            {
                get { return base.ReadProperty(TotalProperty); }
                set { base.LoadProperty(TotalProperty, value); }
            }

            /// <summary>
            /// Quantity, UnitPrice and TaxAmount are set only by the optional-parameter
            /// constructor.
            /// </summary>
            public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);

            public decimal Quantity
            {
                get { return base.ReadProperty(QuantityProperty); }
                set { base.LoadProperty(QuantityProperty, value); }
            }

            public static readonly PropertyInfo<decimal> UnitPriceProperty = RegisterProperty<decimal>(c => c.UnitPrice);

            public decimal UnitPrice
            {
                get { return base.ReadProperty(UnitPriceProperty); }
                set { base.LoadProperty(UnitPriceProperty, value); }
            }

            public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(c => c.TaxAmount);

            public decimal TaxAmount
            {
                get { return base.ReadProperty(TaxAmountProperty); }
                set { base.LoadProperty(TaxAmountProperty, value); }
            }

            /// <summary>
            /// ExchangeRate is set only by the optional-parameter path, where no converted total is
            /// provided.
            /// </summary>
            public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);

            public decimal ExchangeRate
            {
                get { return base.ReadProperty(ExchangeRateProperty); }
                set { base.LoadProperty(ExchangeRateProperty, value); }
            }

            public static readonly PropertyInfo<decimal> ConvertedTotalProperty = RegisterProperty<decimal>(c => c.ConvertedTotal);

            public decimal ConvertedTotal
            {
                get { return base.ReadProperty(ConvertedTotalProperty); }
                set { base.LoadProperty(ConvertedTotalProperty, value); }
            }

            /// <summary>
            /// The only property the resource, engagement and optional-parameter constructors all
            /// set besides ExpenseId, ExpenseDate, ExpenseDescription, Billable and
            /// ReimburableExpense. The approver constructor does not set it.
            /// </summary>
            public static readonly PropertyInfo<string> CurrencyCodeProperty = RegisterProperty<string>(c => c.CurrencyCode);

            public string CurrencyCode
            {
                get { return base.ReadProperty(CurrencyCodeProperty); }
                set { base.LoadProperty(CurrencyCodeProperty, value); }
            }

            public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(c => c.Billable);

            public bool Billable
            {
                get { return base.ReadProperty(BillableProperty); }
                set { base.LoadProperty(BillableProperty, value); }
            }

            /// <summary>
            /// SubmittedForApproval and Editable are filled only by the optional-parameter
            /// constructor.
            /// </summary>
            public static readonly PropertyInfo<bool> SubmittedForApprovalProperty = RegisterProperty<bool>(c => c.SubmittedForApproval);

            public bool SubmittedForApproval
            {
                get { return base.ReadProperty(SubmittedForApprovalProperty); }
                set { base.LoadProperty(SubmittedForApprovalProperty, value); }
            }

            public static readonly PropertyInfo<bool> EditableProperty = RegisterProperty<bool>(c => c.Editable);

            public bool Editable
            {
                get { return base.ReadProperty(EditableProperty); }
                set { base.LoadProperty(EditableProperty, value); }
            }

            /// <summary>
            /// Set by the approver and optional-parameter constructors. In approver lists it also
            /// forms the pair's key.
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseReportIdProperty = RegisterProperty<Guid>(c => c.ExpenseReportId);

            public Guid ExpenseReportId
            {
                get { return base.ReadProperty(ExpenseReportIdProperty); }
                set { base.LoadProperty(ExpenseReportIdProperty, value); }
            }

            /// <summary>
            /// ExpenseReportNumber, ResourceName and ResourceSubmitDate are filled only by the
            /// approver constructor.
            /// </summary>
            public static readonly PropertyInfo<int> ExpenseReportNumberProperty = RegisterProperty<int>(c => c.ExpenseReportNumber);

            public int ExpenseReportNumber
            {
                get { return base.ReadProperty(ExpenseReportNumberProperty); }
                set { base.LoadProperty(ExpenseReportNumberProperty, value); }
            }

            public static readonly PropertyInfo<string> ResourceNameProperty = RegisterProperty<string>(c => c.ResourceName);

            public string ResourceName
            {
                get { return base.ReadProperty(ResourceNameProperty); }
                set { base.LoadProperty(ResourceNameProperty, value); }
            }

            /// <summary>
            /// No constructor or fetch in this type assigns ResourceAlternateName, so it is filled
            /// only if a caller sets it.
            /// </summary>
            public static readonly PropertyInfo<string> ResourceAlternateNameProperty = RegisterProperty<string>(c => c.ResourceAlternateName);

            public string ResourceAlternateName
            {
                get { return base.ReadProperty(ResourceAlternateNameProperty); }
                set { base.LoadProperty(ResourceAlternateNameProperty, value); }
            }

            /// <summary>
            /// Set by both the approver and the optional-parameter constructors.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            public Guid ResourceId
            {
                get { return base.ReadProperty(ResourceIdProperty); }
                set { base.LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// The approver constructor receives a DateTime and assigns it to this SmartDate
            /// property.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> ResourceSubmitDateProperty = RegisterProperty<SmartDate>(c => c.ResourceSubmitDate);

            public SmartDate ResourceSubmitDate
            {
                get { return base.ReadProperty(ResourceSubmitDateProperty); }
                set { base.LoadProperty(ResourceSubmitDateProperty, value); }
            }

            /// <summary>
            /// Holds preformatted "currency amount" text, not a number. It stays null unless the
            /// final-approver threshold condition in the approver fetch held.
            /// </summary>
            public static readonly PropertyInfo<string> CurrentThresholdLimtProperty = RegisterProperty<string>(c => c.CurrentThresholdLimt);

            public string CurrentThresholdLimt
            {
                get { return base.ReadProperty(CurrentThresholdLimtProperty); }
                set { base.LoadProperty(CurrentThresholdLimtProperty, value); }
            }

            /// <summary>
            /// Rejected and Reason are filled only by the 17-argument constructor used in the
            /// by-resource fetch.
            /// </summary>
            public static readonly PropertyInfo<bool> RejectedProperty = RegisterProperty<bool>(p => p.Rejected);

            public bool Rejected
            {
                get
                {
                    return base.ReadProperty(RejectedProperty);
                }
                set
                {
                    base.LoadProperty(RejectedProperty, value);
                }
            }

            public static readonly PropertyInfo<string> ReasonProperty = RegisterProperty<string>(p => p.Reason);
            public string Reason
            {
                get
                {
                    return base.ReadProperty(ReasonProperty);
                }
                set
                {
                    base.LoadProperty(ReasonProperty, value);
                }
            }

            /// <summary>
            /// Filled by every constructor except the approver one.
            /// </summary>
            public static readonly PropertyInfo<string> ExpenseDescriptionProperty = RegisterProperty<string>(p => p.ExpenseDescription);
            public string ExpenseDescription
            {
                get
                {
                    return base.ReadProperty(ExpenseDescriptionProperty);
                }
                set
                {
                    base.LoadProperty(ExpenseDescriptionProperty, value);
                }
            }

            /// <summary>
            /// The property name is ReimburableExpense, while constructor parameters and source
            /// rows use the spelling reimbursable. Code that reads this value has to use the
            /// property's spelling.
            /// </summary>
            public static readonly PropertyInfo<bool> ReimburableExpenseProperty = RegisterProperty<bool>(p => p.ReimburableExpense);
            public bool ReimburableExpense
            {
                get
                {
                    return base.ReadProperty(ReimburableExpenseProperty);
                }
                set
                {
                    base.LoadProperty(ReimburableExpenseProperty, value);
                }
            }

            public static readonly PropertyInfo<String> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);

            /// <summary>
            /// Unlike most accessors here, this getter uses GetProperty, which applies the CSLA
            /// read-authorization check before returning the value.
            /// </summary>
            public string CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                set { base.LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<String> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);

            /// <summary>
            /// Filled, with CustomerName, only by the resource and engagement constructors.
            /// </summary>
            public string EngagementName
            {
                get { return base.ReadProperty(EngagementNameProperty); }
                set { base.LoadProperty(EngagementNameProperty, value); }
            }

            #region AttachStatus
            /// <summary>
            /// Stays 0 except in lists built by the by-resource fetch.
            /// </summary>
            public static readonly PropertyInfo<int> AttachStatusProperty = RegisterProperty<int>(p => p.AttachStatus);
            public int AttachStatus
            {
                get
                {
                    return base.ReadProperty(AttachStatusProperty);
                }
                set
                {
                    base.LoadProperty(AttachStatusProperty, value);
                }
            }
            #endregion

            /// <summary>
            /// A string rather than an enum. The approver fetch fills it from the row's
            /// ApprovalStatus.
            /// </summary>
            public static readonly PropertyInfo<String> ExpenseReportStatusIdProperty = RegisterProperty<String>(c => c.ExpenseReportStatusId);

            public String ExpenseReportStatusId
            {
                // Also read through GetProperty, so the CSLA authorization check applies here as
                // it does for CustomerName.
                get { return GetProperty(ExpenseReportStatusIdProperty); }
                set { base.LoadProperty(ExpenseReportStatusIdProperty, value); }
            }

            /// <summary>
            /// The parameterless constructor lets CSLA and serializers create instances without
            /// arguments. Every property then starts at its default.
            /// </summary>
            public CreateExpenseReportListResult() { }

            /// <summary>
            /// Used by the engagement fetch. Leaves Rejected, Reason, AttachStatus and all id and
            /// pricing fields at their defaults.
            /// </summary>
            public CreateExpenseReportListResult(Guid expenseId, string projectName, string projectFullName, DateTime expenseDate, 
                string expenseCategoryName, string expenseType, decimal total, decimal convertedTotal, string currencyCode, 
                bool billable, string expensedescription, bool reimbursableexpense, string customername, string engagementname)
            {
                this.ExpenseId = expenseId;
                this.ProjectName = projectName;
                this.ProjectFullName = projectFullName;
                this.ExpenseDate = expenseDate;
                this.ExpenseCategoryName = expenseCategoryName;
                this.ExpenseType = expenseType;
                this.Total = total;
                this.ConvertedTotal = convertedTotal;
                this.CurrencyCode = currencyCode;
                this.Billable = billable;
                this.ExpenseDescription = expensedescription;
                this.ReimburableExpense = reimbursableexpense;
                this.CustomerName = customername;
                this.EngagementName = engagementname;
            }

            /// <summary>
            /// Used by the resource fetch. The last parameter shares its name with the AttachStatus
            /// property, which is why the assignment needs the this. qualifier.
            /// </summary>
            public CreateExpenseReportListResult(Guid expenseId, string projectName, string projectFullName, DateTime expenseDate,
                string expenseCategoryName, string expenseType, decimal total, decimal convertedTotal, string currencyCode,
                bool billable, bool rejected, string reason, string expensedescription, bool reimbursableexpense, 
                string customername, string engagementname, int AttachStatus)
            {
                this.ExpenseId = expenseId;
                this.ProjectName = projectName;
                this.ProjectFullName = projectFullName;
                this.ExpenseDate = expenseDate;
                this.ExpenseCategoryName = expenseCategoryName;
                this.ExpenseType = expenseType;
                this.Total = total;
                this.ConvertedTotal = convertedTotal;
                this.CurrencyCode = currencyCode;
                this.Billable = billable;
                this.Rejected = rejected;
                this.Reason = reason;
                this.ExpenseDescription = expensedescription;
                this.ReimburableExpense = reimbursableexpense;
                this.CustomerName = customername;
                this.EngagementName = engagementname;
                this.AttachStatus = AttachStatus;
            }

            /// <summary>
            /// Used by the approver fetch. ApproverType is stored on each row, so a consumer can
            /// tell which approver role the list was fetched for.
            /// </summary>
            public CreateExpenseReportListResult(Guid expenseReportId, int expenseReportNumber, string resourceName, Guid resourceId, 
                DateTime resourceSubmitDate, ApproverTypes approverType, string expenseReportStatusId)
            {
                this.ExpenseReportId = expenseReportId;
                this.ExpenseReportNumber = expenseReportNumber;
                this.ResourceName = resourceName;
                this.ResourceId = resourceId;
                this.ResourceSubmitDate = resourceSubmitDate;
                this.ApproverType = approverType;
                this.ExpenseReportStatusId = expenseReportStatusId;
            }

            /// <summary>
            /// Used by the optional-parameter fetch. The parameter is expenseReportID but it sets
            /// ExpenseReportId, and the description parameter sets ExpenseDescription.
            /// </summary>
            public CreateExpenseReportListResult(Guid expenseId, Guid customerId, Guid engagementId, Guid projectId, Guid resourceId, 
                Guid categoryId, Guid expenseTypeId, DateTime expenseDate, string expensedescription, bool billable, decimal quantity, 
                decimal unitPrice, decimal taxAmount, string currencyCode, decimal exchangeRate, bool editable, 
                bool submittedForApproval, Guid expenseReportID, bool reimbursableexpense)
            {
                this.ExpenseId = expenseId;
                this.CustomerId = customerId;
                this.EngagementId = engagementId;
                this.ProjectId = projectId;
                this.ResourceId = resourceId;
                this.CategoryId = categoryId;
                this.ExpenseTypeId = expenseTypeId;
                this.ExpenseDate = expenseDate;
                this.ExpenseDescription = expensedescription;
                this.Billable = billable;
                this.Quantity = quantity;
                this.UnitPrice = unitPrice;
                this.TaxAmount = taxAmount;
                this.CurrencyCode = currencyCode;
                this.ExchangeRate = exchangeRate;
                this.Editable = editable;
                this.SubmittedForApproval = submittedForApproval;
                this.ExpenseReportId = expenseReportID;
                this.ReimburableExpense = reimbursableexpense;
            }
        }

        #region Criteria
        /// <summary>
        /// Base for all four criteria. It carries the repository to query and the filter to pass to
        /// it, and it is marked Serializable so the data portal can move it between client and
        /// server.
        /// </summary>
        [Serializable]
        protected internal class CriteraExpenseList
        {
            internal IExpenseRepository Repository { get; set; }

            internal ExpenseDTOFilter Filter { get; set; }

            internal CriteraExpenseList(ExpenseDTOFilter filter, IExpenseRepository repository)
            {
                // Any null repository becomes a new ExpenseRepository here, so every fetch sees a
                // non-null Repository. Callers, tests for example, can still inject their own.
                this.Repository = repository ?? new ExpenseRepository();
                // The filter is stored as given, without a null check. Whether a null filter is
                // valid is left to the repository method that receives it.
                this.Filter = filter;
            }
        }

        /// <summary>
        /// Adds no members. Its type alone makes DataPortal.Fetch choose the by-resource
        /// DataPortal_Fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseListByResource : CriteraExpenseList
        {
            /// <summary>
            /// Takes the repository before the filter, the reverse of its base constructor, and
            /// reorders them when calling base.
            /// </summary>
            internal CriteriaGetExpenseListByResource(IExpenseRepository repository, ExpenseDTOFilter filter)
                : base(filter, repository) { }
        }

        /// <summary>
        /// Adds no members. Its type alone selects the by-engagement fetch overload.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseListByEngagement : CriteraExpenseList
        {
            internal CriteriaGetExpenseListByEngagement(ExpenseDTOFilter filter, IExpenseRepository repository)
                : base(filter, repository) { }
        }

        /// <summary>
        /// Adds the approver type. The fetch uses it both in the repository query and to decide
        /// whether to build threshold text.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseListByApprover : CriteraExpenseList
        {
            internal ApproverTypes ApproverType { get; set; }

            internal CriteriaGetExpenseListByApprover(ApproverTypes approverType, ExpenseDTOFilter filter, IExpenseRepository repository)
                : base(filter, repository)
            {
                this.ApproverType = approverType;
            }
        }

        [Serializable]
        protected internal class CriteriaGetExpenseListByOptionalParams : CriteraExpenseList
        {
            /// <summary>
            /// The record cap is carried unchanged to GetByOptionalParams.
            /// </summary>
            internal int MaxRecords { get; set; }

            internal CriteriaGetExpenseListByOptionalParams(int maxRecords, IExpenseRepository repository, ExpenseDTOFilter filter)
                :base(filter, repository)
            {
                this.MaxRecords = maxRecords;
            }
        }

        #endregion
    }
}

/*
 * Holds one fixed fee schedule row as a read-only CSLA object, used as the value of each entry in
 * EngagementsFixedFeeNameValueList. Five data-filling constructors each match one of the list's
 * fetch queries. A property a constructor does not set keeps its registered default, so which
 * fields carry data depends on the factory that built the list. Each property is stored through a
 * registered PropertyInfo, read with GetProperty and written with LoadProperty. All setters are
 * private except DoNotInvoice and AllowTaskLink.
 */
using System;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    public partial class EngagementsFixedFeeNameValueList
    {
        /// <summary>
        /// The CSLA read-only base gives outside code no save or edit path. Values arrive through
        /// the constructors, or through the two public setters.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            /// <summary>
            /// Every fetch also uses this value as the entry's key, so the key and FixedFeeId
            /// always match.
            /// </summary>
            public static readonly PropertyInfo<Guid> FixedFeeIdProperty =
                RegisterProperty<Guid>(c => c.FixedFeeId);

            public Guid FixedFeeId
            {
                // GetProperty goes through CSLA's read-authorization check. The private setter's
                // LoadProperty writes without one.
                get { return GetProperty<Guid>(FixedFeeIdProperty); }
                private set { LoadProperty<Guid>(FixedFeeIdProperty, value); }
            }

            /// <summary>
            /// Set by the 9-, 41- and 50-argument constructors. The value is always read from the
            /// schedule row itself, not from a joined customer.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty =
                RegisterProperty<Guid>(c => c.CustomerId);

            public Guid CustomerId
            {
                get { return GetProperty<Guid>(CustomerIdProperty); }
                private set { LoadProperty<Guid>(CustomerIdProperty, value); }
            }

            /// <summary>
            /// The 15-argument constructor used by GetByParentFixedFeeId leaves this unset.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty =
                RegisterProperty<Guid>(c => c.EngagementId);

            public Guid EngagementId
            {
                get { return GetProperty<Guid>(EngagementIdProperty); }
                private set { LoadProperty<Guid>(EngagementIdProperty, value); }
            }

            /// <summary>
            /// Every fetch reads billingdate with GetSmartDate, and the fetches that order by date
            /// sort on this column.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> BillingDateProperty =
                RegisterProperty<SmartDate>(p => p.BillingDate);

            public SmartDate BillingDate
            {
                get { return GetProperty<SmartDate>(BillingDateProperty); }
                private set { LoadProperty<SmartDate>(BillingDateProperty, value); }
            }

            /// <summary>
            /// Comes back as 0 rather than null when the query wraps billingamount in ISNULL, as
            /// GetFixedFeeList, GetFixedFeeByEngagementId and GetFixedFeeItemByEngagementId do.
            /// GetFixedFeeById and GetByParentFixedFeeId read the column unwrapped.
            /// </summary>
            public static readonly PropertyInfo<decimal?> BillingAmountProperty =
                RegisterProperty<decimal?>(p => p.BillingAmount);

            public decimal? BillingAmount
            {
                get { return GetProperty<decimal?>(BillingAmountProperty); }
                private set { LoadProperty<decimal?>(BillingAmountProperty, value); }
            }

            public static readonly PropertyInfo<string> DeliverableProperty =
                RegisterProperty<string>(p => p.Deliverable);

            public string Deliverable
            {
                get { return GetProperty<string>(DeliverableProperty); }
                private set { LoadProperty<string>(DeliverableProperty, value); }
            }

            /// <summary>
            /// Billed equal to 1 is one of the conditions that make HasUsed true in the queries
            /// that compute it.
            /// </summary>
            public static readonly PropertyInfo<bool> BilledProperty =
                RegisterProperty<bool>(c => c.Billed);

            public bool Billed
            {
                get { return GetProperty<bool>(BilledProperty); }
                private set { LoadProperty<bool>(BilledProperty, value); }
            }

            /// <summary>
            /// Filled only by the 41- and 50-argument constructors. Both feeding queries turn NULL
            /// into 0 before Convert.ToInt16, so this has a value whenever it is set.
            /// </summary>
            public static readonly PropertyInfo<Int16?> RevenueMethodProperty =
                RegisterProperty<Int16?>(p => p.RevenueMethod);

            public Int16? RevenueMethod
            {
                get { return GetProperty<Int16?>(RevenueMethodProperty); }
                private set { LoadProperty<Int16?>(RevenueMethodProperty, value); }
            }

            /// <summary>
            /// PPC, RevTent and RevAdj come only from the 41- and 50-argument constructors.
            /// GetFixedFeeByEngagementId turns NULL into 0, while GetFixedFeeById passes the column
            /// through.
            /// </summary>
            public static readonly PropertyInfo<decimal?> PPCProperty =
                RegisterProperty<decimal?>(p => p.PPC);

            public decimal? PPC
            {
                get { return GetProperty<decimal?>(PPCProperty); }
                private set { LoadProperty<decimal?>(PPCProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> RevTentProperty =
                RegisterProperty<decimal?>(p => p.RevTent);

            public decimal? RevTent
            {
                get { return GetProperty<decimal?>(RevTentProperty); }
                private set { LoadProperty<decimal?>(RevTentProperty, value); }
            }

            /// <summary>
            /// Set by the 28-, 41- and 50-argument constructors. The engagement and item queries
            /// return 0 for NULL, yet the item query's usage test still sees the raw NULL.
            /// </summary>
            public static readonly PropertyInfo<decimal?> RevRecProperty =
                RegisterProperty<decimal?>(p => p.RevRec);

            public decimal? RevRec
            {
                get { return GetProperty<decimal?>(RevRecProperty); }
                private set { LoadProperty<decimal?>(RevRecProperty, value); }
            }

            /// <summary>
            /// DrGL and CrGL hold ids. Their text lives in DrGLDescription and CrGLDescription,
            /// filled from separate glacodes joins and empty when no code matches.
            /// </summary>
            public static readonly PropertyInfo<Guid> DrGLProperty =
                RegisterProperty<Guid>(c => c.DrGL);

            public Guid DrGL
            {
                get { return GetProperty<Guid>(DrGLProperty); }
                private set { LoadProperty<Guid>(DrGLProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CrGLProperty =
                RegisterProperty<Guid>(c => c.CrGL);

            public Guid CrGL
            {
                get { return GetProperty<Guid>(CrGLProperty); }
                private set { LoadProperty<Guid>(CrGLProperty, value); }
            }

            public static readonly PropertyInfo<decimal?> RevAdjProperty =
                RegisterProperty<decimal?>(p => p.RevAdj);

            public decimal? RevAdj
            {
                get { return GetProperty<decimal?>(RevAdjProperty); }
                private set { LoadProperty<decimal?>(RevAdjProperty, value); }
            }

            /// <summary>
            /// Filled only by the 41- and 50-argument constructors.
            /// </summary>
            public static readonly PropertyInfo<bool> RRUpdateProperty =
                RegisterProperty<bool>(c => c.RRUpdate);

            public bool RRUpdate
            {
                get { return GetProperty<bool>(RRUpdateProperty); }
                private set { LoadProperty<bool>(RRUpdateProperty, value); }
            }

            /// <summary>
            /// Set by every data-filling constructor except the 9-argument one used by
            /// GetFixedFeeList.
            /// </summary>
            public static readonly PropertyInfo<string> UserDefinedfixedFeeIDProperty =
                RegisterProperty<string>(c => c.UserDefinedfixedFeeID);

            public string UserDefinedfixedFeeID
            {
                get { return GetProperty<string>(UserDefinedfixedFeeIDProperty); }
                private set { LoadProperty<string>(UserDefinedfixedFeeIDProperty, value); }
            }

            /// <summary>
            /// Set by every data-filling constructor except the 9-argument one.
            /// </summary>
            public static readonly PropertyInfo<bool> PrepaidProperty =
                RegisterProperty<bool>(c => c.Prepaid);

            public bool Prepaid
            {
                get { return GetProperty<bool>(PrepaidProperty); }
                private set { LoadProperty<bool>(PrepaidProperty, value); }
            }

            /// <summary>
            /// Set by the 28-, 41- and 50-argument constructors. The self-joins and
            /// GetByParentFixedFeeId match this value against another row's fixedfeeid.
            /// </summary>
            public static readonly PropertyInfo<Guid> ParentFixedFeeIdProperty =
                RegisterProperty<Guid>(c => c.ParentFixedFeeId);

            public Guid ParentFixedFeeId
            {
                get { return GetProperty<Guid>(ParentFixedFeeIdProperty); }
                private set { LoadProperty<Guid>(ParentFixedFeeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> DrGLDescriptionProperty =
                RegisterProperty<string>(c => c.DrGLDescription);

            public string DrGLDescription
            {
                get { return GetProperty<string>(DrGLDescriptionProperty); }
                private set { LoadProperty<string>(DrGLDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<string> CrGLDescriptionProperty =
                RegisterProperty<string>(c => c.CrGLDescription);

            public string CrGLDescription
            {
                get { return GetProperty<string>(CrGLDescriptionProperty); }
                private set { LoadProperty<string>(CrGLDescriptionProperty, value); }
            }

            /// <summary>
            /// Comes from the revenuemethod join, and is an empty string when no method row
            /// matches.
            /// </summary>
            public static readonly PropertyInfo<string> RevenueMethodDescriptionProperty =
                RegisterProperty<string>(c => c.RevenueMethodDescription);

            public string RevenueMethodDescription
            {
                get { return GetProperty<string>(RevenueMethodDescriptionProperty); }
                private set { LoadProperty<string>(RevenueMethodDescriptionProperty, value); }
            }

            /// <summary>
            /// The four work ids are set by every data-filling constructor except the 9-argument
            /// one. Their names come from the 28-, 41- and 50-argument constructors only.
            /// </summary>
            public static readonly PropertyInfo<Guid> WorkLocationGroupIDProperty =
                RegisterProperty<Guid>(c => c.WorkLocationGroupID);

            public Guid WorkLocationGroupID
            {
                get { return GetProperty<Guid>(WorkLocationGroupIDProperty); }
                private set { LoadProperty<Guid>(WorkLocationGroupIDProperty, value); }
            }

            /// <summary>
            /// The queries read the work names from outer joins without ISNULL, so the SQL column
            /// is NULL when the id matches no row.
            /// </summary>
            public static readonly PropertyInfo<string> WorkLocationGroupProperty =
                RegisterProperty<string>(c => c.WorkLocationGroup);

            public string WorkLocationGroup
            {
                get { return GetProperty<string>(WorkLocationGroupProperty); }
                private set { LoadProperty<string>(WorkLocationGroupProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkLocationIDProperty =
                RegisterProperty<Guid>(c => c.WorkLocationID);

            public Guid WorkLocationID
            {
                get { return GetProperty<Guid>(WorkLocationIDProperty); }
                private set { LoadProperty<Guid>(WorkLocationIDProperty, value); }
            }

            public static readonly PropertyInfo<string> WorkLocationProperty =
                RegisterProperty<string>(c => c.WorkLocation);

            public string WorkLocation
            {
                get { return GetProperty<string>(WorkLocationProperty); }
                private set { LoadProperty<string>(WorkLocationProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkCodeCategoryIdProperty =
                RegisterProperty<Guid>(c => c.WorkCodeCategoryId);

            public Guid WorkCodeCategoryId
            {
                get { return GetProperty<Guid>(WorkCodeCategoryIdProperty); }
                private set { LoadProperty<Guid>(WorkCodeCategoryIdProperty, value); }
            }

            public static readonly PropertyInfo<string> WorkCodeCategoryProperty =
                RegisterProperty<string>(c => c.WorkCodeCategory);

            public string WorkCodeCategory
            {
                get { return GetProperty<string>(WorkCodeCategoryProperty); }
                private set { LoadProperty<string>(WorkCodeCategoryProperty, value); }
            }

            public static readonly PropertyInfo<Guid> WorkCodeIdProperty =
                RegisterProperty<Guid>(c => c.WorkCodeId);

            public Guid WorkCodeId
            {
                get { return GetProperty<Guid>(WorkCodeIdProperty); }
                private set { LoadProperty<Guid>(WorkCodeIdProperty, value); }
            }

            public static readonly PropertyInfo<string> WorkCodeProperty =
                RegisterProperty<string>(c => c.WorkCode);

            public string WorkCode
            {
                get { return GetProperty<string>(WorkCodeProperty); }
                private set { LoadProperty<string>(WorkCodeProperty, value); }
            }

            /// <summary>
            /// Set by the 9-argument constructor, from a join on the schedule row's customerid.
            /// Also set by the 50-argument constructor, from the customer reached through the
            /// engagement.
            /// </summary>
            public static readonly PropertyInfo<string> CustomerNameProperty =
                RegisterProperty<string>(c => c.CustomerName);

            public string CustomerName
            {
                get { return GetProperty<string>(CustomerNameProperty); }
                private set { LoadProperty<string>(CustomerNameProperty, value); }
            }

            /// <summary>
            /// Set by the same two constructors. GetFixedFeeList sorts its entries by this value.
            /// </summary>
            public static readonly PropertyInfo<string> EngagementNameProperty =
                RegisterProperty<string>(c => c.EngagementName);

            public string EngagementName
            {
                get { return GetProperty<string>(EngagementNameProperty); }
                private set { LoadProperty<string>(EngagementNameProperty, value); }
            }

            /// <summary>
            /// GetFixedFeeByEngagementId fills it from the parent row, or an empty string when
            /// there is none. GetFixedFeeById always supplies an empty string.
            /// </summary>
            public static readonly PropertyInfo<string> ParentDeliverableProperty =
                RegisterProperty<string>(c => c.ParentDeliverable);

            public string ParentDeliverable
            {
                get { return GetProperty<string>(ParentDeliverableProperty); }
                private set { LoadProperty<string>(ParentDeliverableProperty, value); }
            }

            /// <summary>
            /// The parent row's billing date from GetFixedFeeByEngagementId. It comes from a NULL
            /// constant column in GetFixedFeeById.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> ParentBillingDateProperty =
                RegisterProperty<SmartDate>(p => p.ParentBillingDate);

            public SmartDate ParentBillingDate
            {
                get { return GetProperty<SmartDate>(ParentBillingDateProperty); }
                private set { LoadProperty<SmartDate>(ParentBillingDateProperty, value); }
            }
            /// <summary>
            /// Nullable because GetFixedFeeById passes a NULL constant, while
            /// GetFixedFeeByEngagementId always supplies true or false.
            /// </summary>
            public static readonly PropertyInfo<bool?> HasScheduleItemsProperty =
                RegisterProperty<bool?>(c => c.HasScheduleItems);

            public bool? HasScheduleItems
            {
                get { return GetProperty<bool?>(HasScheduleItemsProperty); }
                private set { LoadProperty<bool?>(HasScheduleItemsProperty, value); }
            }

            /// <summary>
            /// Has three states. It is true or false from GetFixedFeeItemByEngagementId and from
            /// GetFixedFeeById with Type "ffi". It is null from GetFixedFeeByEngagementId and from
            /// GetFixedFeeById with any other Type.
            /// </summary>
            public static readonly PropertyInfo<bool?> HasUsedProperty =
                RegisterProperty<bool?>(c => c.HasUsed);

            public bool? HasUsed
            {
                get { return GetProperty<bool?>(HasUsedProperty); }
                private set { LoadProperty<bool?>(HasUsedProperty, value); }
            }

            /// <summary>
            /// Only the 28-argument constructor sets it. It is null when the parent row is deleted,
            /// missing or not a ScheduleItem '0' row.
            /// </summary>
            public static readonly PropertyInfo<decimal?> ParentBillingAmountProperty =
                RegisterProperty<decimal?>(p => p.ParentBillingAmount);

            public decimal? ParentBillingAmount
            {
                get { return GetProperty<decimal?>(ParentBillingAmountProperty); }
                private set { LoadProperty<decimal?>(ParentBillingAmountProperty, value); }
            }

            /// <summary>
            /// The audit fields are set by the 28-, 41- and 50-argument constructors. The
            /// engagement and item queries replace NULL ids with the GUID literal, while
            /// GetFixedFeeById passes them through.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> CreatedOnProperty =
                RegisterProperty<SmartDate>(p => p.CreatedOn);

            public SmartDate CreatedOn
            {
                get { return GetProperty<SmartDate>(CreatedOnProperty); }
                private set { LoadProperty<SmartDate>(CreatedOnProperty, value); }
            }

            public static readonly PropertyInfo<Guid?> CreatedByProperty =
                RegisterProperty<Guid?>(c => c.CreatedBy);

            public Guid? CreatedBy
            {
                get { return GetProperty<Guid?>(CreatedByProperty); }
                private set { LoadProperty<Guid?>(CreatedByProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> UpdatedOnProperty =
                RegisterProperty<SmartDate>(p => p.UpdatedOn);

            public SmartDate UpdatedOn
            {
                get { return GetProperty<SmartDate>(UpdatedOnProperty); }
                private set { LoadProperty<SmartDate>(UpdatedOnProperty, value); }
            }

            public static readonly PropertyInfo<Guid?> UpdatedByProperty =
                RegisterProperty<Guid?>(c => c.UpdatedBy);

            public Guid? UpdatedBy
            {
                get { return GetProperty<Guid?>(UpdatedByProperty); }
                private set { LoadProperty<Guid?>(UpdatedByProperty, value); }
            }

            /// <summary>
            /// Every query except GetFixedFeeList wraps invoiceglaid in ISNULL, so this is not null
            /// whenever a constructor sets it.
            /// </summary>
            public static readonly PropertyInfo<Guid?> InvoiceGLAIdProperty =
                RegisterProperty<Guid?>(c => c.InvoiceGLAId);

            public Guid? InvoiceGLAId
            {
                get { return GetProperty<Guid?>(InvoiceGLAIdProperty); }
                private set { LoadProperty<Guid?>(InvoiceGLAIdProperty, value); }
            }

            /// <summary>
            /// Set by every data-filling constructor except the 9-argument one.
            /// </summary>
            public static readonly PropertyInfo<bool> InvoiceWhenTaskCompletedProperty =
                RegisterProperty<bool>(c => c.InvoiceWhenTaskCompleted);

            public bool InvoiceWhenTaskCompleted
            {
                get { return GetProperty<bool>(InvoiceWhenTaskCompletedProperty); }
                private set { LoadProperty<bool>(InvoiceWhenTaskCompletedProperty, value); }
            }

            public static readonly PropertyInfo<bool> DoNotInvoiceProperty =
                RegisterProperty<bool>(c => c.DoNotInvoice);

            /// <summary>
            /// The setter is public, so outside code can change this after construction.
            /// LoadProperty performs that write without an authorization check.
            /// </summary>
            public bool DoNotInvoice
            {
                get { return GetProperty<bool>(DoNotInvoiceProperty); }
                set { LoadProperty<bool>(DoNotInvoiceProperty, value); }
            }

            public static readonly PropertyInfo<bool> AllowTaskLinkProperty =
                RegisterProperty<bool>(c => c.AllowTaskLink);

            /// <summary>
            /// Public setter like DoNotInvoice, so the loaded value can be overwritten after the
            /// fetch.
            /// </summary>
            public bool AllowTaskLink
            {
                get { return GetProperty<bool>(AllowTaskLinkProperty); }
                set { LoadProperty<bool>(AllowTaskLinkProperty, value); }
            }

            /// <summary>
            /// This and the remaining name fields through GLACode are set only by the 50-argument
            /// constructor that GetFixedFeeById uses.
            /// </summary>
            public static readonly PropertyInfo<string> EngagementAltNameProperty =
                RegisterProperty<string>(c => c.EngagementAltName);

            public string EngagementAltName
            {
                get { return GetProperty<string>(EngagementAltNameProperty); }
                private set { LoadProperty<string>(EngagementAltNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CustomerAltNameProperty =
                RegisterProperty<string>(c => c.CustomerAltName);

            /// <summary>
            /// Read from the customer joined through the engagement, without ISNULL.
            /// </summary>
            public string CustomerAltName
            {
                get { return GetProperty<string>(CustomerAltNameProperty); }
                private set { LoadProperty<string>(CustomerAltNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CreatedByNameProperty =
                RegisterProperty<string>(c => c.CreatedByName);

            /// <summary>
            /// An empty string when no Resources row matches the createdby id.
            /// </summary>
            public string CreatedByName
            {
                get { return GetProperty<string>(CreatedByNameProperty); }
                private set { LoadProperty<string>(CreatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CreatedByAltNameProperty =
                RegisterProperty<string>(c => c.CreatedByAltName);

            public string CreatedByAltName
            {
                get { return GetProperty<string>(CreatedByAltNameProperty); }
                private set { LoadProperty<string>(CreatedByAltNameProperty, value); }
            }

            public static readonly PropertyInfo<string> UpdatedByNameProperty =
                RegisterProperty<string>(c => c.UpdatedByName);

            /// <summary>
            /// An empty string when no Resources row matches the updatedby id.
            /// </summary>
            public string UpdatedByName
            {
                get { return GetProperty<string>(UpdatedByNameProperty); }
                private set { LoadProperty<string>(UpdatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<string> UpdatedByAltNameProperty =
                RegisterProperty<string>(c => c.UpdatedByAltName);

            public string UpdatedByAltName
            {
                get { return GetProperty<string>(UpdatedByAltNameProperty); }
                private set { LoadProperty<string>(UpdatedByAltNameProperty, value); }
            }

            public static readonly PropertyInfo<string> GLACodeProperty =
                RegisterProperty<string>(c => c.GLACode);

            /// <summary>
            /// Holds the description of the invoice GL code, and is empty when no code matches.
            /// </summary>
            public string GLACode
            {
                get { return GetProperty<string>(GLACodeProperty); }
                private set { LoadProperty<string>(GLACodeProperty, value); }
            }

            #endregion

            #region Constructor

            /// <summary>
            /// Leaves every property at its registered default.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Used by GetFixedFeeByEngagementId. Its parameters are the first 41 of the
            /// 50-argument constructor in the same order, and it leaves the nine name fields unset.
            /// </summary>
            public Result(Guid FixedFeeId, Guid CustomerId, Guid EngagementId, SmartDate BillingDate, decimal? BillingAmount, string Deliverable, bool Billed, SmartDate CreatedOn, Guid? CreatedBy, SmartDate UpdatedOn, Guid? UpdatedBy, Int16? RevenueMethod, decimal? PPC, decimal? RevTent, decimal? RevRec, Guid DrGL, Guid CrGL, decimal? RevAdj, bool RRUpdate, string UserDefinedfixedFeeID, bool Prepaid, Guid ParentFixedFeeId, string DrGLDescription, string CrGLDescription, string RevenueMethodDescription, Guid WorkLocationGroupID, string WorkLocationGroup, Guid WorkLocationID, string WorkLocation, Guid WorkCodeCategoryId, string WorkCodeCategory, Guid WorkCodeId, string WorkCode, string ParentDeliverable, SmartDate ParentBillingDate, bool? HasScheduleItems, Guid? InvoiceGLAId, bool InvoiceWhenTaskCompleted, bool? HasUsed, bool DoNotInvoice, bool AllowTaskLink)
            {
                // The parameters share the property names, so this. is required. Without it each
                // line would assign a parameter to itself and leave the property unset.
                this.FixedFeeId = FixedFeeId;
                this.CustomerId = CustomerId;
                this.EngagementId = EngagementId;
                this.BillingDate = BillingDate;
                this.BillingAmount = BillingAmount;
                this.Deliverable = Deliverable;
                this.Billed = Billed;
                this.CreatedOn = CreatedOn;
                this.CreatedBy = CreatedBy;
                this.UpdatedOn = UpdatedOn;
                this.UpdatedBy = UpdatedBy;
                this.RevenueMethod = RevenueMethod;
                this.PPC = PPC;
                this.RevTent = RevTent;
                this.RevRec = RevRec;
                this.DrGL = DrGL;
                this.CrGL = CrGL;
                this.RevAdj = RevAdj;
                this.RRUpdate = RRUpdate;
                this.UserDefinedfixedFeeID = UserDefinedfixedFeeID;
                this.Prepaid = Prepaid;
                this.ParentFixedFeeId = ParentFixedFeeId;
                this.DrGLDescription = DrGLDescription;
                this.CrGLDescription = CrGLDescription;
                this.RevenueMethodDescription = RevenueMethodDescription;
                this.WorkLocationGroupID = WorkLocationGroupID;
                this.WorkLocationGroup = WorkLocationGroup;
                this.WorkLocationID = WorkLocationID;
                this.WorkLocation = WorkLocation;
                this.WorkCodeCategoryId = WorkCodeCategoryId;
                this.WorkCodeCategory = WorkCodeCategory;
                this.WorkCodeId = WorkCodeId;
                this.WorkCode = WorkCode;
                this.ParentDeliverable = ParentDeliverable;
                this.ParentBillingDate = ParentBillingDate;
                this.HasScheduleItems = HasScheduleItems;
                this.InvoiceGLAId = InvoiceGLAId;
                this.InvoiceWhenTaskCompleted = InvoiceWhenTaskCompleted;
                this.HasUsed = HasUsed;
                this.DoNotInvoice = DoNotInvoice;
                this.AllowTaskLink = AllowTaskLink;
            }

            /// <summary>
            /// Used by GetFixedFeeList. Here CustomerName and EngagementName sit between the ids,
            /// unlike in the other constructors, so a positional call must follow this exact order.
            /// </summary>
            public Result(Guid FixedFeeId, Guid CustomerId, string CustomerName, Guid EngagementId, string EngagementName, SmartDate BillingDate, decimal? BillingAmount, string Deliverable, bool Billed)
            {
                this.FixedFeeId = FixedFeeId;
                this.CustomerId = CustomerId;
                this.CustomerName = CustomerName;
                this.EngagementId = EngagementId;
                this.EngagementName = EngagementName;
                this.BillingDate = BillingDate;
                this.BillingAmount = BillingAmount;
                this.Deliverable = Deliverable;
                this.Billed = Billed;
            }

            /// <summary>
            /// Used by GetFixedFeeItemByEngagementId. It is the only constructor that sets
            /// ParentBillingAmount, and it sets no CustomerId.
            /// </summary>
            public Result(Guid FixedFeeId, Guid EngagementId, SmartDate BillingDate, decimal? BillingAmount, string Deliverable, bool Billed, SmartDate CreatedOn, Guid? CreatedBy, SmartDate UpdatedOn, Guid? UpdatedBy, decimal? RevRec, string UserDefinedfixedFeeID, bool Prepaid, Guid ParentFixedFeeId, Guid WorkLocationGroupID, string WorkLocationGroup, Guid WorkLocationID, string WorkLocation, Guid WorkCodeCategoryId, string WorkCodeCategory, Guid WorkCodeId, string WorkCode, decimal? ParentBillingAmount, bool? HasUsed, Guid? InvoiceGLAId, bool InvoiceWhenTaskCompleted, bool DoNotInvoice, bool AllowTaskLink)
            {
                this.FixedFeeId = FixedFeeId;
                this.EngagementId = EngagementId;
                this.BillingDate = BillingDate;
                this.BillingAmount = BillingAmount;
                this.Deliverable = Deliverable;
                this.Billed = Billed;
                this.CreatedOn = CreatedOn;
                this.CreatedBy = CreatedBy;
                this.UpdatedOn = UpdatedOn;
                this.UpdatedBy = UpdatedBy;
                this.RevRec = RevRec;
                this.UserDefinedfixedFeeID = UserDefinedfixedFeeID;
                this.Prepaid = Prepaid;
                this.ParentFixedFeeId = ParentFixedFeeId;
                this.WorkLocationGroupID = WorkLocationGroupID;
                this.WorkLocationGroup = WorkLocationGroup;
                this.WorkLocationID = WorkLocationID;
                this.WorkLocation = WorkLocation;
                this.WorkCodeCategoryId = WorkCodeCategoryId;
                this.WorkCodeCategory = WorkCodeCategory;
                this.WorkCodeId = WorkCodeId;
                this.WorkCode = WorkCode;
                this.ParentBillingAmount = ParentBillingAmount;
                this.HasUsed = HasUsed;
                this.InvoiceGLAId = InvoiceGLAId;
                this.InvoiceWhenTaskCompleted = InvoiceWhenTaskCompleted;
                this.DoNotInvoice = DoNotInvoice;
                this.AllowTaskLink = AllowTaskLink;
            }

            /// <summary>
            /// Used by GetByParentFixedFeeId. It sets the four work ids but none of their names,
            /// and no engagement, customer or parent id.
            /// </summary>
            public Result(Guid FixedFeeId, SmartDate BillingDate, decimal? BillingAmount, string Deliverable, bool Billed, string UserDefinedfixedFeeID, bool Prepaid, Guid WorkLocationGroupID, Guid WorkLocationID, Guid WorkCodeCategoryId, Guid WorkCodeId, Guid? InvoiceGLAId, bool InvoiceWhenTaskCompleted, bool DoNotInvoice, bool AllowTaskLink)
            {
                this.FixedFeeId = FixedFeeId;
                this.BillingDate = BillingDate;
                this.BillingAmount = BillingAmount;
                this.Deliverable = Deliverable;
                this.Billed = Billed;
                this.UserDefinedfixedFeeID = UserDefinedfixedFeeID;
                this.Prepaid = Prepaid;
                this.WorkLocationGroupID = WorkLocationGroupID;
                this.WorkLocationID = WorkLocationID;
                this.WorkCodeCategoryId = WorkCodeCategoryId;
                this.WorkCodeId = WorkCodeId;
                this.InvoiceGLAId = InvoiceGLAId;
                this.InvoiceWhenTaskCompleted = InvoiceWhenTaskCompleted;
                this.DoNotInvoice = DoNotInvoice;
                this.AllowTaskLink = AllowTaskLink;
            }
            /// <summary>
            /// Used by GetFixedFeeById. It sets what the 41-argument constructor sets plus the nine
            /// name fields. The overload is chosen by argument count, so passing only the first 41
            /// values would quietly call the shorter constructor and leave the names unset.
            /// </summary>
            public Result(Guid FixedFeeId, Guid CustomerId, Guid EngagementId, SmartDate BillingDate, decimal? BillingAmount, string Deliverable, bool Billed, SmartDate CreatedOn, Guid? CreatedBy, SmartDate UpdatedOn, Guid? UpdatedBy, Int16? RevenueMethod, decimal? PPC, decimal? RevTent, decimal? RevRec, Guid DrGL, Guid CrGL, decimal? RevAdj, bool RRUpdate, string UserDefinedfixedFeeID, bool Prepaid, Guid ParentFixedFeeId, string DrGLDescription, string CrGLDescription, string RevenueMethodDescription, Guid WorkLocationGroupID, string WorkLocationGroup, Guid WorkLocationID, string WorkLocation, Guid WorkCodeCategoryId, string WorkCodeCategory, Guid WorkCodeId, string WorkCode, string ParentDeliverable, SmartDate ParentBillingDate, bool? HasScheduleItems, Guid? InvoiceGLAId, bool InvoiceWhenTaskCompleted, bool? HasUsed, bool DoNotInvoice, bool AllowTaskLink, string EngagementName, string EngagementAltName, string CustomerName, string CustomerAltName, string CreatedByName, string CreatedByAltName, string UpdatedByName, string UpdatedByAltName, string GLACode)
            {
                this.FixedFeeId = FixedFeeId;
                this.CustomerId = CustomerId;
                this.EngagementId = EngagementId;
                this.BillingDate = BillingDate;
                this.BillingAmount = BillingAmount;
                this.Deliverable = Deliverable;
                this.Billed = Billed;
                this.CreatedOn = CreatedOn;
                this.CreatedBy = CreatedBy;
                this.UpdatedOn = UpdatedOn;
                this.UpdatedBy = UpdatedBy;
                this.RevenueMethod = RevenueMethod;
                this.PPC = PPC;
                this.RevTent = RevTent;
                this.RevRec = RevRec;
                this.DrGL = DrGL;
                this.CrGL = CrGL;
                this.RevAdj = RevAdj;
                this.RRUpdate = RRUpdate;
                this.UserDefinedfixedFeeID = UserDefinedfixedFeeID;
                this.Prepaid = Prepaid;
                this.ParentFixedFeeId = ParentFixedFeeId;
                this.DrGLDescription = DrGLDescription;
                this.CrGLDescription = CrGLDescription;
                this.RevenueMethodDescription = RevenueMethodDescription;
                this.WorkLocationGroupID = WorkLocationGroupID;
                this.WorkLocationGroup = WorkLocationGroup;
                this.WorkLocationID = WorkLocationID;
                this.WorkLocation = WorkLocation;
                this.WorkCodeCategoryId = WorkCodeCategoryId;
                this.WorkCodeCategory = WorkCodeCategory;
                this.WorkCodeId = WorkCodeId;
                this.WorkCode = WorkCode;
                this.ParentDeliverable = ParentDeliverable;
                this.ParentBillingDate = ParentBillingDate;
                this.HasScheduleItems = HasScheduleItems;
                this.InvoiceGLAId = InvoiceGLAId;
                this.InvoiceWhenTaskCompleted = InvoiceWhenTaskCompleted;
                this.HasUsed = HasUsed;
                this.DoNotInvoice = DoNotInvoice;
                this.AllowTaskLink = AllowTaskLink;
                this.EngagementName = EngagementName;
                this.EngagementAltName = EngagementAltName;
                this.CustomerName = CustomerName;
                this.CustomerAltName = CustomerAltName;
                this.CreatedByName = CreatedByName;
                this.CreatedByAltName = CreatedByAltName;
                this.UpdatedByName = UpdatedByName;
                this.UpdatedByAltName = UpdatedByAltName;
                this.GLACode = GLACode;
            }
            #endregion
        }
    }
}

/*
 * Declares the CSLA managed-property keys for the CheckCommand class, plus a nested read-only
 * totals object and two private loaders that copy data-reader columns into those properties. Each
 * static PropertyInfo field registers, through a lambda naming one of the class's properties, the
 * metadata CSLA uses to store and read that value. LoadAddressProperties advances the reader by
 * itself and reads one row. When any of the three address lines has text, it packs address and
 * name columns into a single pipe-delimited Address string and sets the work-location and country
 * values. LoadFixedFeeEntityTotals reads the row the reader is already on and replaces
 * FixedFeeEntityTotals with a new FixedFeeEntityTotalsObject.
 */
using System;
using System.Data;
using System.Text;
using System.Security.Permissions;
using Csla;
using Csla.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Engagement
{
    public partial class CheckCommand : CPCommandBase<CheckCommand>
    {
        #region Business Methods

        /// <summary>
        /// Each field is the key CSLA's property methods use for the matching property. The lambda
        /// only names the property so CSLA can take its name and type, and registration runs once
        /// per type when the static fields are initialized.
        /// </summary>
        public static readonly PropertyInfo<string> CommandTypeProperty = RegisterProperty<string>(c => c.CommandType);
        public static readonly PropertyInfo<Guid> FixedFeeIdProperty = RegisterProperty<Guid>(c => c.FixedFeeId);
        public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
        public static readonly PropertyInfo<Guid> CostCenterIdProperty = RegisterProperty<Guid>(c => c.CostCenterId);
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
        public static readonly PropertyInfo<Guid> ResourceId1Property = RegisterProperty<Guid>(c => c.ResourceId1);
        public static readonly PropertyInfo<Guid> BillingRoleIdProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
        public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
        public static readonly PropertyInfo<string> AidProperty = RegisterProperty<string>(c => c.Aid);
        public static readonly PropertyInfo<string> ApproverIdProperty = RegisterProperty<string>(c => c.ApproverId);
        public static readonly PropertyInfo<string> RevenueTypeProperty = RegisterProperty<string>(c => c.RevenueType);
        public static readonly PropertyInfo<string> OriginalApproveridProperty = RegisterProperty<string>(c => c.OriginalApproverid);
        public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
        public static readonly PropertyInfo<int> iStatusProperty = RegisterProperty<int>(c => c.iStatus);
        public static readonly PropertyInfo<int> iTypeProperty = RegisterProperty<int>(c => c.iType);
        public static readonly PropertyInfo<string> FeatureCodeProperty = RegisterProperty<string>(c => c.FeatureCode);
        public static readonly PropertyInfo<int> useAddressProperty = RegisterProperty<int>(c => c.useAddress);
        /// <summary>
        /// CustomerId and ContactId are Guid? and can hold null, while the plain Guid properties
        /// default to Guid.Empty when no value is loaded.
        /// </summary>
        public static readonly PropertyInfo<Guid?> CustomerIdProperty = RegisterProperty<Guid?>(c => c.CustomerId);
        public static readonly PropertyInfo<Guid> InvoiceFormatIdProperty = RegisterProperty<Guid>(c => c.InvoiceFormatId);
        public static readonly PropertyInfo<Guid?> ContactIdProperty = RegisterProperty<Guid?>(c => c.ContactId);
        /// <summary>
        /// SmartDate is CSLA's date type that can also represent an empty date, unlike
        /// System.DateTime.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(c => c.EffectiveDate);
        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
        public static readonly PropertyInfo<bool> CheckViewEditProperty = RegisterProperty<bool>(c => c.CheckViewEdit);
        public static readonly PropertyInfo<string> StatusIdProperty = RegisterProperty<string>(c => c.StatusId);
        public static readonly PropertyInfo<bool> bTraceAddressProperty = RegisterProperty<bool>(c => c.bTraceAddress);
        public static readonly PropertyInfo<string> LevelProperty = RegisterProperty<string>(c => c.Level);
        public static readonly PropertyInfo<string> ProductCurrencyProperty = RegisterProperty<string>(c => c.ProductCurrency);
        public static readonly PropertyInfo<string> EngagementCurrencyProperty = RegisterProperty<string>(c => c.EngagementCurrency);
        public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);
        public static readonly PropertyInfo<Guid> PriorityIdProperty = RegisterProperty<Guid>(c => c.PriorityId);
        public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);
        public static readonly PropertyInfo<Guid> EngagementSLAIdProperty = RegisterProperty<Guid>(c => c.EngagementSLAId);
        public static readonly PropertyInfo<Guid> FunctionIdProperty = RegisterProperty<Guid>(c => c.FunctionId);
        public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
        public static readonly PropertyInfo<SmartDate> FinishDateProperty = RegisterProperty<SmartDate>(c => c.FinishDate);
        public static readonly PropertyInfo<Guid> BillingRateIdProperty = RegisterProperty<Guid>(c => c.BillingRateId);
        public static readonly PropertyInfo<string> UserDefinedIDProperty = RegisterProperty<string>(c => c.UserDefinedID);
        public static readonly PropertyInfo<string> DeliverableProperty = RegisterProperty<string>(c => c.Deliverable);
        public static readonly PropertyInfo<decimal> BillingAmountProperty = RegisterProperty<decimal>(c => c.BillingAmount);
        public static readonly PropertyInfo<SmartDate> BillingDateProperty = RegisterProperty<SmartDate>(c => c.BillingDate);
        public static readonly PropertyInfo<string> QuickProjectXMLProperty = RegisterProperty<string>(c => c.QuickProjectXML);
        public static readonly PropertyInfo<SmartDate> ProductDateProperty = RegisterProperty<SmartDate>(c => c.ProductDate);
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
        public static readonly PropertyInfo<Guid> EngFixedFeeIdProperty = RegisterProperty<Guid>(c => c.EngFixedFeeId);
        public static readonly PropertyInfo<Guid> EngProductIdProperty = RegisterProperty<Guid>(c => c.EngProductId);
        public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<bool>(c => c.Found);
        public static readonly PropertyInfo<Guid?> ReturnIdProperty = RegisterProperty<Guid?>(c => c.ReturnId);
        public static readonly PropertyInfo<short> ReturnInt16Property = RegisterProperty<short>(c => c.ReturnInt16);
        public static readonly PropertyInfo<int> ReturnInt32Property = RegisterProperty<int>(c => c.ReturnInt32);
        public static readonly PropertyInfo<string> ReturnStringProperty = RegisterProperty<string>(c => c.ReturnString);
        public static readonly PropertyInfo<bool> BOLockDesubmitProperty = RegisterProperty<bool>(c => c.BOLockDesubmit);
        public static readonly PropertyInfo<bool> BOLockTransferProperty = RegisterProperty<bool>(c => c.BOLockTransfer);
        public static readonly PropertyInfo<decimal> ReturnDecimalProperty = RegisterProperty<decimal>(c => c.ReturnDecimal);
        public static readonly PropertyInfo<string> AddressProperty = RegisterProperty<string>(c => c.Address);
        public static readonly PropertyInfo<Guid> WorklocationGroupIdProperty = RegisterProperty<Guid>(c => c.WorklocationGroupId);
        public static readonly PropertyInfo<Guid> WorkLocationIdProperty = RegisterProperty<Guid>(c => c.WorkLocationId);
        public static readonly PropertyInfo<Guid> WorkCodeCategoryIdProperty = RegisterProperty<Guid>(c => c.WorkCodeCategoryId);
        public static readonly PropertyInfo<Guid> WorkCodeIdProperty = RegisterProperty<Guid>(c => c.WorkCodeId);
        public static readonly PropertyInfo<bool> TaskRestrictionProperty = RegisterProperty<bool>(c => c.TaskRestriction);
        public static readonly PropertyInfo<bool> EnablePrjTskRestrictionProperty = RegisterProperty<bool>(c => c.EnablePrjTskRestriction);
        public static readonly PropertyInfo<string> CountryCodeProperty = RegisterProperty<string>(c => c.CountryCode);
        public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
        public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(c => c.Currency);
        public static readonly PropertyInfo<decimal> DiscountProperty = RegisterProperty<decimal>(c => c.Discount);
        /// <summary>
        /// The object is stored as the value of FixedFeeEntityTotalsProperty, so it has to be
        /// serializable to travel with the command through CSLA serialization.
        /// </summary>
        [Serializable]
        public class FixedFeeEntityTotalsObject : CPReadOnlyBase<FixedFeeEntityTotalsObject>
        {
            /// <summary>
            /// The lambda here is on the nested type, so this metadata belongs to
            /// FixedFeeEntityTotalsObject and not to CheckCommand.
            /// </summary>
            public static readonly PropertyInfo<decimal> ItemsAmountProperty = RegisterProperty<decimal>(p => p.ItemsAmount);
            public decimal ItemsAmount
            {
                get { return GetProperty(ItemsAmountProperty); }
                // The setter is private and uses LoadProperty, which stores the value without
                // running rules or authorization. Values are only assigned by the constructor, so
                // callers see a read-only object.
                private set { LoadProperty(ItemsAmountProperty, value); }
            }
            /// <summary>
            /// MinItemsDate is a plain DateTime, not a SmartDate, so it has no empty state of its
            /// own.
            /// </summary>
            public static readonly PropertyInfo<System.DateTime> MinItemsDateProperty = RegisterProperty<System.DateTime>(p => p.MinItemsDate);
            public System.DateTime MinItemsDate
            {
                get { return GetProperty(MinItemsDateProperty); }
                private set { LoadProperty(MinItemsDateProperty, value); }
            }
            public static readonly PropertyInfo<bool> HasScheduleItemsProperty = RegisterProperty<bool>(p => p.HasScheduleItems);
            public bool HasScheduleItems
            {
                get { return GetProperty(HasScheduleItemsProperty); }
                private set { LoadProperty(HasScheduleItemsProperty, value); }
            }
            public static readonly PropertyInfo<bool> HasRevMethItemsProperty = RegisterProperty<bool>(p => p.HasRevMethItems);
            public bool HasRevMethItems
            {
                get { return GetProperty(HasRevMethItemsProperty); }
                private set { LoadProperty(HasRevMethItemsProperty, value); }
            }
            public static readonly PropertyInfo<bool> ShowScheduleProperty = RegisterProperty<bool>(p => p.ShowSchedule);
            public bool ShowSchedule
            {
                get { return GetProperty(ShowScheduleProperty); }
                private set { LoadProperty(ShowScheduleProperty, value); }
            }
            /// <summary>
            /// Creates an instance with no values loaded, for code that builds the object without a
            /// data row.
            /// </summary>
            public FixedFeeEntityTotalsObject() { }
            /// <summary>
            /// Copies all five values in one step. Each assignment targets a separate managed
            /// property, so their order does not matter.
            /// </summary>
            public FixedFeeEntityTotalsObject(decimal itemsAmount, System.DateTime minItemsDate, bool hasScheduleItems, bool hasRevMethItems, bool showSchedule)
            {
                ItemsAmount = itemsAmount;
                MinItemsDate = minItemsDate;
                HasScheduleItems = hasScheduleItems;
                HasRevMethItems = hasRevMethItems;
                ShowSchedule = showSchedule;
            }
        }
        /// <summary>
        /// Calls Read itself, so the caller must pass a reader positioned before the row. Only the
        /// first row is used. If there is no row, or all three address lines are null or empty,
        /// Address, WorklocationGroupId, WorkLocationId and CountryCode keep whatever values they
        /// already had.
        /// </summary>
        private void LoadAddressProperties(CPSafeDataReader reader)
        {
            if (reader.Read())
            {
                // In each clause the IsDBNull check comes before GetString, and || short-circuits,
                // so the test stops at the first non-empty line. For example, with Address1 null
                // and Address2 "Suite 4", the second clause is true and the address is loaded.
                if ((!reader.IsDBNull("Address1") && reader.GetString("Address1") != "") ||
                       (!reader.IsDBNull("Address2") && reader.GetString("Address2") != "") ||
                       (!reader.IsDBNull("Address3") && reader.GetString("Address3") != ""))
                {
                    // bTraceAddress picks the format of the fifth and sixth fields. When false,
                    // the Province and Country columns are used. When true, ProvinceId (a Guid
                    // passed through Utility.FormatGuid) and the CountryId column are used.
                    if (!bTraceAddress)
                    {
                        // Thirteen values are joined by twelve "|" separators in a fixed order:
                        // Address1, Address2, Address3, City, Province, Country, Postal,
                        // CustomerName, Prefix, FirstName, MiddleName, LastName, FullName. Code
                        // that splits Address relies on these positions, so both branches must
                        // keep the same order and count.
                        Address = reader.GetString("Address1") + "|" + reader.GetString("Address2") + "|" + reader.GetString("Address3") +
                    "|" + reader.GetString("City") + "|" + reader.GetString("Province") + "|" + reader.GetString("Country") +
                    "|" + reader.GetString("Postal") + "|" + reader.GetString("CustomerName") + "|" + reader.GetString("Prefix") +
                    "|" + reader.GetString("FirstName") + "|" + reader.GetString("MiddleName") + "|" +
                    reader.GetString("LastName") + "|" + reader.GetString("FullName");
                    }
                    else
                    {
                        // Same positions as the other branch. Only positions five and six change,
                        // from names to the ProvinceId and CountryId columns.
                        Address = reader.GetString("Address1") + "|" + reader.GetString("Address2") + "|" + reader.GetString("Address3") +
                        "|" + reader.GetString("City") + "|" + Utility.FormatGuid(reader.GetGuid("ProvinceId").ToString(), false) + "|" + reader.GetString("CountryId").ToString() +
                        "|" + reader.GetString("Postal") + "|" + reader.GetString("CustomerName") + "|" + reader.GetString("Prefix") +
                        "|" + reader.GetString("FirstName") + "|" + reader.GetString("MiddleName") + "|" +
                        reader.GetString("LastName") + "|" + reader.GetString("FullName");
                    }
                    // Column names differ from the property names here: WorkLocationGroup feeds
                    // WorklocationGroupId and WorkLocation feeds WorkLocationId. These three
                    // columns are read only inside the non-empty-address branch.
                    WorklocationGroupId = reader.GetGuid("WorkLocationGroup");
                    WorkLocationId = reader.GetGuid("WorkLocation");
                    CountryCode = reader.GetString("CountryCode");
                }
            }
        }

        /// <summary>
        /// Unlike LoadAddressProperties, this method does not call Read, so the caller must have
        /// already advanced the reader onto the totals row. The column MinItemDate feeds the
        /// MinItemsDate property.
        /// </summary>
        private void LoadFixedFeeEntityTotals(CPSafeDataReader reader)
        {
            var itemsTotal = reader.GetDecimal("ItemsAmount");
            var minItemsDate = reader.GetDateTime("MinItemDate");
            var hasScheduleItems = reader.GetBoolean("HasScheduleItems");
            var hasRevMethItems = reader.GetBoolean("HasRevMethItems");
            var showSchedule = reader.GetBoolean("ShowSchedule");
            // The totals object is built through its constructor because its setters are private.
            // Each call replaces the previous FixedFeeEntityTotals instance rather than updating
            // it.
            FixedFeeEntityTotals = new FixedFeeEntityTotalsObject(itemsTotal, minItemsDate, hasScheduleItems, hasRevMethItems, showSchedule);
        }

        /// <summary>
        /// Registering the nested object as a managed property lets the totals be stored on the
        /// command and serialized with it.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeEntityTotalsObject> FixedFeeEntityTotalsProperty = RegisterProperty<FixedFeeEntityTotalsObject>(c => c.FixedFeeEntityTotals);


        #endregion

        public static readonly PropertyInfo<bool> EnableProjectTimeApprovalProperty = RegisterProperty<bool>(c => c.EnableProjectTimeApproval);

        /// <summary>
        /// Time and expense approvers are each kept as a Guid id and a separate string name
        /// property. Nothing here ties the two together, so code that loads them must set both.
        /// </summary>
        public static readonly PropertyInfo<Guid> TimeApproverIdProperty = RegisterProperty<Guid>(c => c.TimeApproverId);
        public static readonly PropertyInfo<string> TimeApproverNameProperty = RegisterProperty<string>(c => c.TimeApproverName);

        public static readonly PropertyInfo<Guid> ExpenseApproverIdProperty = RegisterProperty<Guid>(c => c.ExpenseApproverId);
        public static readonly PropertyInfo<string> ExpenseApproverNameProperty = RegisterProperty<string>(c => c.ExpenseApproverName);

        public static readonly PropertyInfo<bool> ExpAppIsHiddenProperty = RegisterProperty<bool>(c => c.ExpAppIsHidden);
    }
}

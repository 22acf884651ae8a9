/*
 * Builds new engagement business objects in their starting state for the CSLA data portal, along
 * with a child taxation item and a static delete helper. Each DataPortal_Create overload follows
 * the same order: InitializeReferenceTypeProperties, then InitializeLists, then the new id and
 * that overload's own defaults, and last SetupPropertyTracking and BusinessRules.CheckRules. The
 * overloads differ in where their data comes from: fixed defaults, one row from the opportunity
 * tables, a fetched CustomerEntity, or a request row plus an optional customer. Values are set
 * with LoadProperty, which in CSLA skips authorization and rule checks, so the rule check runs
 * once at the end over the finished state. The opportunity and request overloads throw
 * RecordNotFoundException when their query returns no row.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.DataTypes;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Rules.CommonRules;
using System.Linq;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>
    {
        #region properties

        /// <summary>
        /// Creates the taxation child through the data portal's child-create path, passing this
        /// engagement as the criteria value so the child is built with its parent at hand. It then
        /// stores the child in EngagementTaxationProperty, replacing any item already held there,
        /// and returns that same instance so the caller can fill it in.
        /// </summary>
        public EngagementTaxationEntity NewEngagementTaxationItem()
        {
            EngagementTaxationEntity entity = DataPortal.CreateChild<EngagementTaxationEntity>(new SingleCriteria<EngagementTaxationEntity, EngagementEntity>(this));
            LoadProperty(EngagementTaxationProperty, entity);
            return entity;
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Deletes the engagement with the given id.
        /// </summary>
        public static void DeleteEngagement(System.Guid id)
        {
            // Wraps the id in a single-value criteria and hands it to the data portal, so the
            // delete runs in the entity's delete handler for that criteria type without first
            // fetching the object.
            DataPortal.Delete<EngagementEntity>(new SingleCriteria<EngagementEntity, System.Guid>(id));
        }
        /// <summary>
        /// This region contains methods that initialize the entity.
        /// These methods are normally called from the DataPortal_Create
        /// method and possibly from the n-level undo change 
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            // Every create overload calls this method first, before InitializeLists and before any
            // source data is loaded, so any property that an overload loads later overwrites what
            // is set here.
            this.InitializeIdentityFields();
            // The allLocations and allWorkCodes flags start true in every creation path, because
            // each overload goes through this method.
            this.LoadProperty<bool>(EngagementEntity.allLocationsProperty, true);
            this.LoadProperty<bool>(EngagementEntity.allWorkCodesProperty, true);

        }

        protected void InitializeLists()
        {
            // Each collection property starts with an empty list rather than being left unset. The
            // available-to and allow-edit-to properties share the EngagementAvailableToEntityList
            // type, but each is loaded from its own NewList() call.
            LoadProperty(EngagementAvailableToProperty, EngagementAvailableToEntityList.NewList());
            LoadProperty(EngagementAllowEditToProperty, EngagementAvailableToEntityList.NewList());
            LoadProperty(EngagementAuditProperty, EngagementAuditEntityList.NewList());
            LoadProperty(SplitBillingRuleProperty, SplitBillingRuleEntityList.NewList());
            LoadProperty(SLAProperty, SLAEntityList.NewList());
            LoadProperty(RequestBillingRuleProperty, RequestBillingRuleEntityList.NewList());
            LoadProperty(ProjectedResourceProperty, ProjectedResourceEntityList.NewList());

        }

        #endregion


        #region DataPortal Methods

        #region DataPortal Methods
        /// <summary>
        /// Creates a new object.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<EngagementEntity, System.Guid> criteria)
        {
            // This is the plainest path: the shared initialization runs, and then only the id and
            // fixed flag values are loaded, with no database read.
            InitializeReferenceTypeProperties();

            InitializeLists();
            // The Guid carried in the single-value criteria becomes the engagement id, so the
            // caller chooses the id.
            LoadProperty<System.Guid>(EngagementEntity.engagementIdProperty, criteria.Value);
            // allowEditToAll starts true, and every reject and warn flag below starts false. The
            // same block of false flags is repeated in all four overloads, so a new flag of this
            // kind has to be added to each overload to keep them in step.
            LoadProperty<bool>(allowEditToAllProperty, true);
            LoadProperty<bool>(GroupByProjectResourceAndRateProperty, false);
            LoadProperty<bool>(TaxOnSumProperty, false);
            LoadProperty<bool>(rejectAllItemsAmountProperty, false);
            LoadProperty<bool>(warnAllItemsAmountProperty, false);
            LoadProperty<bool>(rejectTimeAmountProperty, false);
            LoadProperty<bool>(warnTimeAmountProperty, false);
            LoadProperty<bool>(rejectTimeEffortProperty, false);
            LoadProperty<bool>(warnTimeEffortProperty, false);
            LoadProperty<bool>(rejectRequestTimeAmountProperty, false);
            LoadProperty<bool>(warnRequestTimeAmountProperty, false);
            LoadProperty<bool>(rejectRequestTimeEffortProperty, false);
            LoadProperty<bool>(warnRequestTimeEffortProperty, false);
            LoadProperty<bool>(rejectProductAmountProperty, false);
            LoadProperty<bool>(warnProductAmountProperty, false);
            LoadProperty<bool>(rejectProductQuantityProperty, false);
            LoadProperty<bool>(warnProductQuantityProperty, false);
            LoadProperty<bool>(rejectExpenseAmountProperty, false);
            LoadProperty<bool>(warnExpenseAmountProperty, false);
            LoadProperty<bool>(rejectExpenseQuantityProperty, false);
            LoadProperty<bool>(warnExpenseQuantityProperty, false);
            LoadProperty<bool>(rejectFixedFeeAmountProperty, false);
            LoadProperty<bool>(warnFixedFeeAmountProperty, false);
            LoadProperty<bool>(rejectAdditionalItemsAmountProperty, false);
            LoadProperty<bool>(warnAdditionalItemsAmountProperty, false);
            // Runs only after every property has been loaded. The rule check comes last because
            // LoadProperty does not fire rules, so the broken-rule state reflects the complete
            // initial values.
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Creates a new entity pre-populated from the given opportunity.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromOpportunity criteria)
        {
            InitializeReferenceTypeProperties();

            InitializeLists();
            // The new id comes from the criteria and not from the opportunity; the opportunity row
            // supplies only related data.
            LoadProperty<Guid>(engagementIdProperty, criteria.NewEngagementId);
            LoadProperty(allowEditToAllProperty, true);

            SqlDatabase cpFnDatabase = CPUtilities.CreateDatabase();

            StringBuilder sqlString = new StringBuilder();

            // One row combines the opportunity with its customer, contact, billing office and that
            // office's invoice defaults. From it the engagement takes the opportunity's customer,
            // currency, workgroup, billing office and billing type, plus the office's approval,
            // remit-to, payment-terms and invoice-format defaults.
            sqlString.Append("select o.CustomerId, o.OpportunityId, c.Name as CustomerName, c.AlternateName as AltCName, o.name as Name, o.PrimaryContactId as MainContact, isnull(Contact.Name,'') as MainContactName, ");
            sqlString.Append("o.RevenueForecast as ContractAmount, o.OpportunityCurrency as BillingCurrency, cd.Description as BillingCurrencyDescription, o.StaffingWorkgroupId, wg.Name as AssociatedWorkgroupName, ");
            sqlString.Append("o.BillingOfficeId, bo.Description as BillingOfficeDescription, bo.RecognizeRevenue, o.BillingType, bt.Description as BillingTypeDescription,");
            // The billing-office defaults come in through a left join. ISNULL maps a missing
            // defaults row to 0 for these flags, so GetBoolean below reads false instead of null.
            sqlString.Append("ISNULL(BOD.EngagementBillable, 0x0) as Billable, ISNULL(BOD.UseTwoLevelApproval, 0x0) as UseTwoLevelApproval, ");
            sqlString.Append("dbo.F_AccessCheckBillingOffice(BOD.SecondLevelApprover, BOD.BillingOfficeId, 0) BOAccess, ");
            sqlString.Append("BOD.SecondLevelapprover, slApprover.Name as SecondLevelApproverName, ISNULL(BOD.UseTwoLevelOnContractOverage, 0x0) as UseTwoLevelOnContractOverage, ");
            sqlString.Append("ISNULL(BOD.UseTwoLevelOnWOffs, 0x0) as UseTwoLevelOnWOffs, R.Id as RemitToAddress, RemitTo.Description as RemitToAddressDescription,");
            sqlString.Append("BOD.DefaultPaymentTerms as PaymentTerms, BOD.DefaultInvoiceFormat, ISNULL(invf.Description, '') as DefaultInvoiceFormatDescription, pt.Description as PaymentTermsDescription, ISNULL(BOD.ForceFixedFeeSelection,0) as ForceFixedFeeSelection ");
            sqlString.Append("from Opportunity o WITH (NOLOCK) ");
            // Putting o.deleted=0x0 in this inner join's ON clause drops deleted opportunities and
            // opportunities with no matching customer. In both cases no row comes back and the
            // not-found exception below is raised.
            sqlString.Append("inner join Customer c WITH (NOLOCK) ON o.CustomerId=c.CustomerId and o.deleted=0x0 ");
            sqlString.Append("LEFT OUTER JOIN Contact WITH (NOLOCK) on o.PrimaryContactId = Contact.ContactId  ");
            sqlString.Append("LEFT OUTER JOIN BillingOffice bo ON o.BillingOfficeId =  bo.BillingOfficeId ");
            sqlString.Append("LEFT OUTER JOIN BillingOfficeInvoiceDefaults BOD  WITH (NOLOCK) ON o.BillingOfficeId = BOD.BillingOfficeID ");
            sqlString.Append("LEFT OUTER JOIN InvoiceFormats invf  WITH (NOLOCK) ON BOD.DefaultInvoiceFormat = invf.InvoiceFormatID ");
            // Only a remit-to row with Deleted = 0 matches. When none does, R.Id is null and the
            // remit-to columns come back null.
            sqlString.Append("LEFT OUTER JOIN RemitTo R  WITH (NOLOCK) ON BOD.DefaultRemitTo = R.Id AND R.Deleted = 0 ");
            sqlString.Append("LEFT OUTER JOIN Workgroup wg WITH (NOLOCK) ON o.StaffingWorkgroupId = wg.WorkgroupId ");
            sqlString.Append("LEFT OUTER JOIN BillingType bt WITH (NOLOCK) ON o.BillingType = bt.Code ");
            sqlString.Append("LEFT OUTER JOIN Resources slApprover WITH (NOLOCK) ON BOD.SecondLevelApprover = slApprover.ResourceId ");
            // Joins RemitTo a second time on R.Id to supply the description column. When the
            // previous join found nothing, this join also yields null.
            sqlString.Append("LEFT OUTER JOIN RemitTo WITH (NOLOCK) ON R.Id = RemitTo.Id ");
            sqlString.Append("LEFT OUTER JOIN PaymentTerms pt WITH (NOLOCK) ON BOD.DefaultPaymentTerms = pt.Code ");
            sqlString.Append("LEFT OUTER JOIN CurrencyDescription cd WITH (NOLOCK) ON o.OpportunityCurrency = cd.Code ");
            // The opportunity id is supplied as a parameter and is not placed in the SQL text.
            sqlString.Append("where o.OpportunityId = @OpportunityId");

            using (DbCommand cpFnCmd = CPUtilities.GetSqlStringCommand(cpFnDatabase, sqlString.ToString()))
            {
                cpFnDatabase.AddInParameter(cpFnCmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);

                // The nested usings dispose the reader and the command even when the not-found
                // exception below is thrown.
                using (CPSafeDataReader dr = new CPSafeDataReader(cpFnDatabase.ExecuteReader(cpFnCmd)))
                {
                    // Only the first row is read, and any further rows are ignored.
                    if (dr.Read())
                    {
                        // An identity field pairs a key with display text, so the reader combines
                        // the key column with its name columns. For the customer, both the name
                        // and the alternate name are used.
                        LoadProperty(customerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "AltCName"));
                        LoadProperty(opportunityIdProperty, dr.GetIdentityField("OpportunityId", "Name"));
                        LoadProperty(nameProperty, dr.GetString("Name"));
                        // Columns that come from left joins can be null, so they are read with the
                        // nullable readers. The contract amount is read as a nullable decimal for
                        // the same reason.
                        LoadProperty(mainContactProperty, dr.GetNullableIdentityField("MainContact", "MainContactName"));
                        LoadProperty(contractAmountProperty, dr.GetNullableDecimal("ContractAmount"));
                        LoadProperty(billingCurrencyProperty, dr.GetCodeField("BillingCurrency", "BillingCurrencyDescription"));
                        LoadProperty(associatedWorkgroupProperty, dr.GetNullableIdentityField("StaffingWorkgroupId", "AssociatedWorkgroupName"));
                        LoadProperty(billingOfficeIdProperty, dr.GetNullableIdentityField("BillingOfficeId", "BillingOfficeDescription"));
                        // rROn takes the billing office's RecognizeRevenue value.
                        LoadProperty(rROnProperty, dr.GetBoolean("RecognizeRevenue"));
                        LoadProperty(billingTypeProperty, dr.GetCodeField("BillingType", "BillingTypeDescription"));
                        LoadProperty(billableProperty, dr.GetBoolean("Billable"));
                        LoadProperty(useTwoLevelApprovalProperty, dr.GetBoolean("UseTwoLevelApproval"));
                        LoadProperty(secondLevelApproverProperty, dr.GetNullableIdentityField("SecondLevelApprover", "SecondLevelApproverName"));
                        LoadProperty(useTwoLevelOnWOffsProperty, dr.GetBoolean("UseTwoLevelOnWOffs"));
                        LoadProperty(useTwoLevelOnContractOverageProperty, dr.GetBoolean("UseTwoLevelOnContractOverage"));
                        LoadProperty(remitToAddressProperty, dr.GetIdentityField("RemitToAddress", "RemitToAddressDescription"));
                        LoadProperty(paymentTermsProperty, dr.GetNullableIdentityField("PaymentTerms", "PaymentTermsDescription"));
                        LoadProperty(forceFixedFeeSelectionProperty, dr.GetBoolean("ForceFixedFeeSelection"));
                        // Records the opportunity as the origin. None of the other overloads in
                        // this file sets createdFrom.
                        LoadProperty(createdFromProperty, "Opportunity");
                        LoadProperty(invoiceformatidProperty, dr.GetNullableIdentityField("DefaultInvoiceFormat", "DefaultInvoiceFormatDescription"));
                        LoadProperty<bool>(GroupByProjectResourceAndRateProperty, false);
                        LoadProperty<bool>(TaxOnSumProperty, false);
                        LoadProperty<bool>(rejectAllItemsAmountProperty, false);
                        LoadProperty<bool>(warnAllItemsAmountProperty, false);
                        LoadProperty<bool>(rejectTimeAmountProperty, false);
                        LoadProperty<bool>(warnTimeAmountProperty, false);
                        LoadProperty<bool>(rejectTimeEffortProperty, false);
                        LoadProperty<bool>(warnTimeEffortProperty, false);
                        LoadProperty<bool>(rejectRequestTimeAmountProperty, false);
                        LoadProperty<bool>(warnRequestTimeAmountProperty, false);
                        LoadProperty<bool>(rejectRequestTimeEffortProperty, false);
                        LoadProperty<bool>(warnRequestTimeEffortProperty, false);
                        LoadProperty<bool>(rejectProductAmountProperty, false);
                        LoadProperty<bool>(warnProductAmountProperty, false);
                        LoadProperty<bool>(rejectProductQuantityProperty, false);
                        LoadProperty<bool>(warnProductQuantityProperty, false);
                        LoadProperty<bool>(rejectExpenseAmountProperty, false);
                        LoadProperty<bool>(warnExpenseAmountProperty, false);
                        LoadProperty<bool>(rejectExpenseQuantityProperty, false);
                        LoadProperty<bool>(warnExpenseQuantityProperty, false);
                        LoadProperty<bool>(rejectFixedFeeAmountProperty, false);
                        LoadProperty<bool>(warnFixedFeeAmountProperty, false);
                        LoadProperty<bool>(rejectAdditionalItemsAmountProperty, false);
                        LoadProperty<bool>(warnAdditionalItemsAmountProperty, false);
                    }
                    else
                    {
                        // No row means the opportunity id matched nothing after the joins and
                        // filters. The exception leaves through the usings, so
                        // SetupPropertyTracking and the rule check are skipped.
                        throw new RecordNotFoundException();
                    }
                }
            }
            // Tracking setup and the rule check run only after the opportunity row has been
            // loaded.
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }
        #endregion
        /// <summary>
        /// Creates a new entity pre-populated from the given customer.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromCustomer criteria)
        {
            // Same opening as the other overloads; the customer id comes from the criteria, and
            // the new engagement id also comes from the criteria.
            InitializeReferenceTypeProperties();
            InitializeLists();

            LoadProperty<Guid>(engagementIdProperty, criteria.NewEngagementId);
            LoadProperty(allowEditToAllProperty, true);

            // Loads the whole customer through its own factory method, but only to copy its id,
            // name and alternate name into an identity field.
            Albezo.BusinessServices.Customer.CustomerEntity entityCustomer = Albezo.BusinessServices.Customer.CustomerEntity.GetCustomer(criteria.CustomerId);
            LoadProperty(customerIdProperty, new IdentityField<Guid>(entityCustomer.CustomerId, entityCustomer.Name, entityCustomer.AlternateName));

            // These values are fixed in code and are not read from the customer. The engagement
            // starts billable with batch invoicing on, useAddress set to 1 and rRChg true, while
            // rRExpChg and rROn start false.
            LoadProperty(billableProperty, true);
            LoadProperty(enableBatchInvoiceProperty, true);
            LoadProperty(useAddressProperty, 1);
            LoadProperty(rRChgProperty, true);
            LoadProperty(rRExpChgProperty, false);
            LoadProperty(rROnProperty, false);

            LoadProperty<bool>(GroupByProjectResourceAndRateProperty, false);
            LoadProperty<bool>(TaxOnSumProperty, false);
            LoadProperty<bool>(rejectAllItemsAmountProperty, false);
            LoadProperty<bool>(warnAllItemsAmountProperty, false);
            LoadProperty<bool>(rejectTimeAmountProperty, false);
            LoadProperty<bool>(warnTimeAmountProperty, false);
            LoadProperty<bool>(rejectTimeEffortProperty, false);
            LoadProperty<bool>(warnTimeEffortProperty, false);
            LoadProperty<bool>(rejectRequestTimeAmountProperty, false);
            LoadProperty<bool>(warnRequestTimeAmountProperty, false);
            LoadProperty<bool>(rejectRequestTimeEffortProperty, false);
            LoadProperty<bool>(warnRequestTimeEffortProperty, false);
            LoadProperty<bool>(rejectProductAmountProperty, false);
            LoadProperty<bool>(warnProductAmountProperty, false);
            LoadProperty<bool>(rejectProductQuantityProperty, false);
            LoadProperty<bool>(warnProductQuantityProperty, false);
            LoadProperty<bool>(rejectExpenseAmountProperty, false);
            LoadProperty<bool>(warnExpenseAmountProperty, false);
            LoadProperty<bool>(rejectExpenseQuantityProperty, false);
            LoadProperty<bool>(warnExpenseQuantityProperty, false);
            LoadProperty<bool>(rejectFixedFeeAmountProperty, false);
            LoadProperty<bool>(warnFixedFeeAmountProperty, false);
            LoadProperty<bool>(rejectAdditionalItemsAmountProperty, false);
            LoadProperty<bool>(warnAdditionalItemsAmountProperty, false);

            SqlDatabase cpFnDatabase = CPUtilities.CreateDatabase();

            // As in the other overloads, tracking setup and then the rule check close the creation
            // once every value is in place.
            SetupPropertyTracking();
            BusinessRules.CheckRules();

        }

        /// <summary>
        /// Creates an engagement from a request. The request supplies the name, description, main
        /// contact and request link, and the customer is filled in only when one is given and that
        /// customer allows engagements.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromRequest criteria)
        {
            InitializeReferenceTypeProperties();

            InitializeLists();
            LoadProperty<Guid>(engagementIdProperty, criteria.NewEngagementId);
            LoadProperty(allowEditToAllProperty, true);

            // The customer id is turned into text, any braces are removed, and the result is
            // compared with NULLID. The customer lookup runs only when the two differ.
            if (criteria.CustomerId.ToString().Replace("{", "").Replace("}", "") != NULLID)
            {
                Albezo.BusinessServices.Customer.CustomerEntity entityCustomer = Albezo.BusinessServices.Customer.CustomerEntity.GetCustomer(criteria.CustomerId);
                // If the customer does not allow engagements, the customer property keeps its
                // initialized value and creation continues without raising an error.
                if (entityCustomer.AllowEngagement)
                {
                    LoadProperty(customerIdProperty, new IdentityField<Guid>(entityCustomer.CustomerId, entityCustomer.Name, entityCustomer.AlternateName));
                }

            }

            SqlDatabase cpFnDatabase = CPUtilities.CreateDatabase();
            StringBuilder sqlString = new StringBuilder();

            // The union covers both kinds of initiator. The first branch matches a resource and
            // the second a contact, and each returns the initiator's id and name as the main
            // contact. UNION removes duplicate rows, and the details column is cast to
            // nvarchar(4000).
            sqlString.Append("SELECT r.requestid,r.description,cast(r.details as nvarchar(4000)) as details,r.requestNum, ");
            sqlString.Append("        re.resourceid as resourceid, re.Name as MainContactName FROM Request r WITH (NOLOCK),Resources re ");
            sqlString.Append("where re.resourceid = r.initiator and RequestId=@requestId ");
            sqlString.Append("Union ");
            sqlString.Append("select r.requestid,r.description,cast(r.details as nvarchar(4000)) as details,r.requestNum, ");
            sqlString.Append("        c.contactid as resourceid, c.name as MainContactName FROM Request r WITH (NOLOCK),contact c ");
            sqlString.Append("where c.contactid = r.initiator and RequestId=@requestId ");

            using (DbCommand cpFnCmd = CPUtilities.GetSqlStringCommand(cpFnDatabase, sqlString.ToString()))
            {
                // Both union branches read the same @requestId parameter.
                cpFnDatabase.AddInParameter(cpFnCmd, "@requestId", DbType.Guid, criteria.RequestId);
                cpFnDatabase.AddInParameter(cpFnCmd, "@requestId1", DbType.Guid, criteria.RequestId);

                using (CPSafeDataReader dr = new CPSafeDataReader(cpFnDatabase.ExecuteReader(cpFnCmd)))
                {
                    if (dr.Read())
                    {
                        // The request's description becomes the engagement name, and its details
                        // become the engagement description.
                        LoadProperty(nameProperty, dr.GetString("Description"));
                        LoadProperty(descriptionProperty, dr.GetString("Details"));
                        // The initiator's id and name, whether they come from a resource or from a
                        // contact, form the main-contact identity field.
                        LoadProperty(mainContactProperty, dr.GetNullableIdentityField("resourceid", "MainContactName"));
                        // The request link pairs the request id with its requestNum as display
                        // text.
                        LoadProperty(requestIdProperty, dr.GetNullableIdentityField("requestid", "requestNum"));
                        LoadProperty<bool>(GroupByProjectResourceAndRateProperty, false);
                        LoadProperty<bool>(TaxOnSumProperty, false);
                        LoadProperty<bool>(rejectAllItemsAmountProperty, false);
                        LoadProperty<bool>(warnAllItemsAmountProperty, false);
                        LoadProperty<bool>(rejectTimeAmountProperty, false);
                        LoadProperty<bool>(warnTimeAmountProperty, false);
                        LoadProperty<bool>(rejectTimeEffortProperty, false);
                        LoadProperty<bool>(warnTimeEffortProperty, false);
                        LoadProperty<bool>(rejectRequestTimeAmountProperty, false);
                        LoadProperty<bool>(warnRequestTimeAmountProperty, false);
                        LoadProperty<bool>(rejectRequestTimeEffortProperty, false);
                        LoadProperty<bool>(warnRequestTimeEffortProperty, false);
                        LoadProperty<bool>(rejectProductAmountProperty, false);
                        LoadProperty<bool>(warnProductAmountProperty, false);
                        LoadProperty<bool>(rejectProductQuantityProperty, false);
                        LoadProperty<bool>(warnProductQuantityProperty, false);
                        LoadProperty<bool>(rejectExpenseAmountProperty, false);
                        LoadProperty<bool>(warnExpenseAmountProperty, false);
                        LoadProperty<bool>(rejectExpenseQuantityProperty, false);
                        LoadProperty<bool>(warnExpenseQuantityProperty, false);
                        LoadProperty<bool>(rejectFixedFeeAmountProperty, false);
                        LoadProperty<bool>(warnFixedFeeAmountProperty, false);
                        LoadProperty<bool>(rejectAdditionalItemsAmountProperty, false);
                        LoadProperty<bool>(warnAdditionalItemsAmountProperty, false);
                    }
                    else
                    {
                        // This is also reached when the request exists but its initiator is found
                        // in neither Resources nor contact, because each union branch needs a
                        // matching initiator.
                        throw new RecordNotFoundException();
                    }
                }
            }
            SetupPropertyTracking();


            // The rule check runs last, after the request data and all flags are loaded, so rule
            // results reflect the request-derived values.
            BusinessRules.CheckRules();

        }

        #endregion
    }
}

/*
 * Lists the request types of one engagement that have invoice activity, each paired with the
 * billing type and description its engagement rule gives, keyed by request type.
 * GetEngagementUsedReqBillingTypeList passes a criteria object to the CSLA data portal. The portal
 * runs DataPortal_Fetch, which builds a single SQL query, reads its rows and wraps each one in a
 * Result. The SplitBilling flag in the criteria widens the set of invoice statuses that count and
 * adds two more ways a request can qualify. The list can be written only while the rows load and
 * is read-only afterwards.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Core;
using System.Linq.Expressions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable()]
	public class EngagementUsedReqBillingTypeNameValueList : CPNameValueListBase<string, EngagementUsedReqBillingTypeNameValueList.Result>
    {
        /// <summary>
        /// Carries the engagement id and the split-billing flag to the fetch. It is marked
        /// serializable so the data portal can send it to a remote server.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngagementUsedReqBillingTypeList : CPCriteriaBase<CriteriaGetEngagementUsedReqBillingTypeList>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>((Expression<Func<CriteriaGetEngagementUsedReqBillingTypeList, object>>)(c => c.EngagementId));
            internal Guid EngagementId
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

            public static readonly PropertyInfo<bool> SplitBillingProperty = RegisterProperty<bool>((Expression<Func<CriteriaGetEngagementUsedReqBillingTypeList, object>>)(c => c.SplitBilling));
            public bool SplitBilling
            {
                get
                {
                    return ReadProperty(SplitBillingProperty);
                }
                set
                {
                    LoadProperty(SplitBillingProperty, value);
                }
            }

            internal CriteriaGetEngagementUsedReqBillingTypeList()
            {
            }

            internal CriteriaGetEngagementUsedReqBillingTypeList(Guid EngagementId, bool SplitBilling)
            {
                this.EngagementId = EngagementId;
                this.SplitBilling = SplitBilling;

            }
        }

        /// <summary>
        /// Nothing is cached, so every call runs the query again.
        /// </summary>
        public static EngagementUsedReqBillingTypeNameValueList GetEngagementUsedReqBillingTypeList(Guid EngagementId, bool bSplitBilling)
        {
            return Csla.DataPortal.Fetch<EngagementUsedReqBillingTypeNameValueList>(new CriteriaGetEngagementUsedReqBillingTypeList(EngagementId, bSplitBilling));
        }

        protected void DataPortal_Fetch(CriteriaGetEngagementUsedReqBillingTypeList criteria)
        {
            // Events are muted and the read-only lock is lifted so Add can fill the list without
            // notifying bound controls. Both are restored once the reader is done.
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();

            StringBuilder sbQuery = new StringBuilder();
            sbQuery.Append("SELECT DISTINCT R.RequestType , RBR.RequestBillingType, RBR.EngRequestType, RB.Description ");
            sbQuery.Append("FROM Request R  WITH (NOLOCK) ");
            // The derived table RBR pairs each request type with a billing type. This first half
            // takes engagement rules that name a request type and copies that type into
            // EngRequestType.
            sbQuery.Append("INNER JOIN (SELECT ER.RequestType, ER.RequestBillingType, ER.RequestType AS EngRequestType FROM EngRequestBillingRule ER WITH (NOLOCK) ");
            sbQuery.Append("            WHERE ER.EngagementId = @EngagementId AND ER.Deleted = 0x0 AND ER.RequestType IS NOT NULL ");
            sbQuery.Append("            UNION ");
            // The second half applies a rule with no request type to every RequestType code that
            // has no non-deleted rule of its own on the engagement, and leaves EngRequestType
            // null. For example, with a rule for code X and a typeless rule, X gets only its own
            // billing type and every other code gets the typeless one.
            sbQuery.Append("            SELECT RT.Code AS RequestType, ER.RequestBillingType, null AS EngRequestType FROM EngRequestBillingRule ER WITH (NOLOCK), RequestType RT WITH (NOLOCK) ");
            sbQuery.Append("            WHERE ER.EngagementId = @EngagementId AND ER.Deleted = 0x0 AND ER.RequestType IS NULL ");
            sbQuery.Append("            AND NOT EXISTS(SELECT TOP 1 RequestType FROM EngRequestBillingRule ER1 WITH (NOLOCK) WHERE EngagementId = @EngagementId AND RT.Code = ER1.RequestType AND ER1.Deleted = 0x0) ");
            sbQuery.Append("           ) RBR ON R.RequestType = RBR.RequestType ");
            sbQuery.Append("INNER JOIN RequestBillingType RB WITH (NOLOCK) ON RBR.RequestBillingType = RB.RequestBillingType ");
            // This condition belongs to the ON clause of the billing-type join. A request passes
            // only if it has invoiced time or invoiced product on a non-deleted invoice whose
            // status is in the listed set.
            sbQuery.Append("AND (EXISTS(SELECT TOP 1 IT.RequestId FROM InvoicedRequestTime IT WITH (NOLOCK)  ");
            sbQuery.Append("            INNER JOIN Invoice I  WITH (NOLOCK) ON R.RequestId = IT.RequestId AND R.EngagementId = @EngagementId "); 
            // With split billing, four more status codes are accepted, and the same wider set is
            // used for the product check below.
            if (criteria.SplitBilling)
            {
                sbQuery.Append("            AND I.InvoiceId = IT.InvoiceId AND I.Deleted = 0 AND UPPER(I.Status) IN ('D', 'PA', 'P2A', 'A', 'C', 'S', 'PP', 'P') ) ");
            }
            else
            {
                sbQuery.Append("            AND I.InvoiceId = IT.InvoiceId AND I.Deleted = 0 AND UPPER(I.Status) IN ('D', 'PA', 'P2A', 'A') ) ");
            }
            sbQuery.Append("    OR ");
            sbQuery.Append("    EXISTS(SELECT TOP 1 IP.RequestId FROM InvoicedProduct IP WITH (NOLOCK) ");
            sbQuery.Append("            INNER JOIN Invoice I  WITH (NOLOCK) ON R.RequestId = IP.RequestId AND R.EngagementId = @EngagementId ");
            if (criteria.SplitBilling)
            {
                sbQuery.Append("            AND I.InvoiceId = IP.InvoiceId AND I.Deleted = 0 AND UPPER(I.Status) IN ('D', 'PA', 'P2A', 'A', 'C', 'S', 'PP', 'P') ) ");
                // Split billing adds two more ways to qualify. One is time with InvoiceStatus 1
                // and a SplitBillPercent other than 1. The other is a product-billed request whose
                // invoiced quantity differs from its quantity, with a null quantity counted as 0,
                // so a null quantity with 2 invoiced qualifies.
                sbQuery.Append("OR ");
                sbQuery.Append("EXISTS(SELECT TOP 1 RT.RequestId FROM RequestTime RT WITH (NOLOCK) WHERE RT.RequestId = R.RequestId AND RT.InvoiceStatus = 1 AND RT.SplitBillPercent <> 1) ");
                sbQuery.Append("OR ");
                sbQuery.Append("(R.ProductBilled = 1 AND ISNULL(R.Quantity, 0) <> R.InvoicedQuantity) ");
            }
            else
            { 
                sbQuery.Append("            AND I.InvoiceId = IP.InvoiceId AND I.Deleted = 0 AND UPPER(I.Status) IN ('D', 'PA', 'P2A', 'A') ) ");
            }
            
            // Closes the parenthesis opened before the first EXISTS, which keeps all the ORs
            // grouped under the single AND.
            sbQuery.Append("    ) ");
            sbQuery.Append("WHERE R.EngagementId = @EngagementId");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString()))
            {
                // One parameter serves every @EngagementId reference in the query text.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // The loop has no braces, so the single Add below is its body. DISTINCT runs
                    // over four columns, which means a request type can come back in more than one
                    // row, and each row is added with its RequestType as the key.
                    while (reader.Read())

                        base.Add(new NameValuePair(
                            reader.GetString("RequestType"),
                            new Result(reader.GetString("RequestType"), reader.GetByte("RequestBillingType"), reader.GetString("Description"), reader.GetString("EngRequestType"))
                        ));
                }
            }
            IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }

        #region Result Business Object

        /// <summary>
        /// Holds one query row: the request type, its billing type code and description, and the
        /// request type named by the engagement's own rule, which comes back null from the query
        /// for rows that come from a typeless rule.
        /// </summary>
        [Serializable()]
		public class Result : CPReadOnlyBase<Result>
		{
			#region Public Properties

			public static readonly PropertyInfo<string> InvoicedRequestTypeProperty = RegisterProperty<string>((Expression<Func<Result, object>>)(c => c.InvoicedRequestType));
            public string InvoicedRequestType
			{
				get
				{
                    return ReadProperty(InvoicedRequestTypeProperty);
				}
				set
				{
                    LoadProperty(InvoicedRequestTypeProperty, value);
				}
			}

            public static readonly PropertyInfo<byte> RequestBillingTypeProperty = RegisterProperty<byte>((Expression<Func<Result, object>>)(c => c.RequestBillingType));
            public byte RequestBillingType
            {
                get
                {
                    return ReadProperty(RequestBillingTypeProperty);
                }
                set
                {
                    LoadProperty(RequestBillingTypeProperty, value);
                }
            }

            public static readonly PropertyInfo<string> RequestBillingTypeDescProperty = RegisterProperty<string>((Expression<Func<Result, object>>)(c => c.RequestBillingTypeDesc));
            public string RequestBillingTypeDesc
            {
                get
                {
                    return ReadProperty(RequestBillingTypeDescProperty);
                }
                set
                {
                    LoadProperty(RequestBillingTypeDescProperty, value);
                }
            }

            public static readonly PropertyInfo<string> EngagementRequestTypeProperty = RegisterProperty<string>((Expression<Func<Result, object>>)(c => c.EngagementRequestType));
            public string EngagementRequestType
            {
                get
                {
                    return ReadProperty(EngagementRequestTypeProperty);
                }
                set
                {
                    LoadProperty(EngagementRequestTypeProperty, value);
                }
            }

            #endregion

            public Result() : base() { }

            /// <summary>
            /// The setters use LoadProperty, which stores each value without running business rules
            /// or authorization checks.
            /// </summary>
            public Result(string invoicedRequestType, byte requestBillingType, string requestBillingTypeDesc, string engagementRequestType)
            {
                this.InvoicedRequestType = invoicedRequestType;
                this.RequestBillingType = requestBillingType;
                this.RequestBillingTypeDesc = requestBillingTypeDesc;
                this.EngagementRequestType = engagementRequestType;
            }
        }
            #endregion
        }
}

/*
 * Loads the engagement statuses in one billing office's workflow as a read-only list keyed by
 * status code. The static factory wraps the office id in a criteria object, and the CSLA data
 * portal runs the matching DataPortal_Fetch. That method queries the status and workflow tables
 * and adds one Result per row. It turns list-changed events off and lifts the read-only flag while
 * loading, then restores both after the reader closes.
 */
using System;
using System.Data;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable()]
    public class EngagementsStatusNameValueList : CPNameValueListBase<String, EngagementsStatusNameValueList.Result>
    {
        #region Criteria
        /// <summary>
        /// Criteria carrying only the billing office id; its type selects the DataPortal_Fetch
        /// overload below.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetStatusByBillingOfficeId : CPCriteriaBase<CriteriaGetStatusByBillingOfficeId>
        {
            internal CriteriaGetStatusByBillingOfficeId() { }

            /// <summary>
            /// Initialize a criteria object with appropriate criteria
            /// </summary>
            /// <param name="BillingOfficeId">Gets or sets the BillingOfficeId.</param>
            internal CriteriaGetStatusByBillingOfficeId(
                Guid BillingOfficeId) {
                this.BillingOfficeId = BillingOfficeId;
            }

            #region Properties
            public static readonly PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeId);

            internal System.Guid BillingOfficeId {
                get { return base.ReadProperty(BillingOfficeIdProperty); }
                set { base.LoadProperty(BillingOfficeIdProperty, value); }
            }
            #endregion
        }
        #endregion

        #region Business Methods

        /// <summary>
        /// Returns the statuses in the office's workflow, ordered by step. An office with no
        /// matching workflow rows gives an empty list.
        /// </summary>
        public static EngagementsStatusNameValueList GetStatusByBillingOfficeId(Guid BillingOfficeId) {
            return Csla.DataPortal.Fetch<EngagementsStatusNameValueList>(new CriteriaGetStatusByBillingOfficeId(BillingOfficeId));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Uses Code both as the entry key and as the Result's Code. If a status is linked to
        /// several of the office's workflow rows, the query returns one row for each, and each is
        /// added under the same key.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetStatusByBillingOfficeId criteria) {
            //important for performance reason
            this.RaiseListChangedEvents = false;
            // Add needs a writable list, so the flag is lifted during loading and set back to true
            // at the end.
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sbSql = new StringBuilder(450);
            sbSql.Append("SELECT   es.Code, ");
            sbSql.Append("         es.Description, ");
            sbSql.Append("         ewf.Step, ");
            sbSql.Append("         ewf.Engagementworkflowid, ");
            sbSql.Append("         ewf.Billable ");
            // The comma-separated FROM with the code match in WHERE acts as an inner join: a
            // status appears only if one of this office's workflow rows points to it.
            sbSql.Append("FROM     EngagementStatus es, ");
            sbSql.Append("         EngagementWorkflow ewf ");
            sbSql.Append("WHERE    es.Code = ewf.EngagementStatuscode ");
            // Deleted statuses and workflow rows marked Unused are excluded; the casts compare
            // those bit columns with false.
            sbSql.Append("         AND es.Deleted = Cast(0 AS BIT) ");
            sbSql.Append("         AND ewf.Unused = Cast(0 AS BIT) ");
            sbSql.Append("         AND ewf.BillingOfficeId = @BillingOfficeId ");
            // Rows are ordered by Step, then Description. For example, Step 1 'Open', Step 1
            // 'Active' and Step 2 'Closed' come back as Active, Open, Closed.
            sbSql.Append("ORDER BY ewf.Step, ");
            sbSql.Append("         es.Description");
           

            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, sbSql.ToString())) {
                db.AddInParameter(dbCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read()) {
                        // GetInt16 and GetBoolean need Step and Billable to hold values those
                        // types accept. The Result takes its id and billable flag from the
                        // workflow row, not from the status row.
                        this.Add(
                            new NameValuePair(reader.GetString("Code"),
                                              new Result(reader.GetString("Code"),
                                                         reader.GetString("Description"),
                                                         reader.GetInt16("Step"),
                                                         reader.GetGuid("Engagementworkflowid"),
                                                         reader.GetBoolean("Billable"))));
                    }

                }

            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Result
        /// <summary>
        /// Read-only value for each entry. All five setters are private, so the values are loaded
        /// only through the five-argument constructor.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Constructors
            public Result() {
            }

            public Result(String Code,
                          String Description,
                          Int16 Step,
                          Guid EngagementWorkFlowId,
                          Boolean Billable) {
                this.Code = Code;
                this.Description = Description;
                this.Step = Step;
                this.EngagementWorkFlowId = EngagementWorkFlowId;
                this.Billable = Billable;
            }
            #endregion

            #region Properties
            public static readonly PropertyInfo<System.String> CodeProperty = RegisterProperty<System.String>(c => c.Code);

            public System.String Code {
                get { return GetProperty(CodeProperty); }
                private set { LoadProperty(CodeProperty, value); }
            }

            public static readonly PropertyInfo<System.String> DescriptionProperty = RegisterProperty<System.String>(c => c.Description);

            public System.String Description {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }

            /// <summary>
            /// Step keeps the value the fetch sorted on first.
            /// </summary>
            public static readonly PropertyInfo<System.Int16> StepProperty = RegisterProperty<System.Int16>(c => c.Step);

            public System.Int16 Step {
                get { return GetProperty(StepProperty); }
                private set { LoadProperty(StepProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> EngagementWorkFlowIdProperty = RegisterProperty<System.Guid>(c => c.EngagementWorkFlowId);

            public System.Guid EngagementWorkFlowId {
	            get { return GetProperty(EngagementWorkFlowIdProperty); }
	            private set { LoadProperty(EngagementWorkFlowIdProperty, value); }
            }


            /// <summary>
            /// Billable comes from the workflow row, so the same status code can be billable in one
            /// office's workflow and not in another's.
            /// </summary>
            public static readonly PropertyInfo<System.Boolean> BillableProperty = RegisterProperty<System.Boolean>(c => c.Billable);

            public System.Boolean Billable {
	            get { return GetProperty(BillableProperty); }
	            private set { LoadProperty(BillableProperty, value); }
            }
            #endregion
        }
        #endregion
    }
}

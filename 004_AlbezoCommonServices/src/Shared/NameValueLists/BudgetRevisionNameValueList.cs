using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists {
    /// <summary>
    /// Name value list of the revisions of a budget
    /// </summary>
    [Serializable]
    public class BudgetRevisionNameValueList : CPNameValueListBase<Guid, BudgetRevisionNameValueList.RevisionResult> {

        /// <summary>
        /// Retrieves selected revisions
        /// </summary>
        /// <param name="budgetId">Budget's id</param>
        /// <param name="revisionId">Revision id</param>
        /// <returns>Budget Revision Name Value List</returns>
        public static BudgetRevisionNameValueList GetRevision(Guid budgetId, Guid revisionId) {
            // The data portal runs DataPortal_Fetch with this criteria; both ids must match, so
            // the list holds at most the rows for that one revision.
            return Csla.DataPortal.Fetch<BudgetRevisionNameValueList>(new CriteriaGetRevision(budgetId, revisionId));
        }

        /// <summary>Retrieves selected revisions</summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetRevision criteria) {
            // The list is unlocked and events are silenced while rows are added, then relocked at
            // the end; if the query throws, neither flag is restored on this instance.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT RevisionId, RevisionTypeId, RevisionNum, RevisionName, FPBillingOfficeId, Comments, Commited, Description, Contingency ");
            sb.Append("FROM RevisionHistory WITH (NOLOCK)  ");
            // A left outer join keeps the revision when it has no billing office or the office is
            // deleted; the Description column then reads as null through the reader.
            sb.Append("LEFT OUTER JOIN BillingOffice bo  WITH(NOLOCK) ON bo.BillingOfficeId=FPBillingOfficeId AND bo.Deleted=0x0  ");
            // SQL Server parameter names are not case sensitive, so @BudgetID here binds to the
            // @BudgetId parameter added below.
            sb.Append("WHERE BudgetID = @BudgetID AND RevisionId = @RevisionId ");

            using (var dbcmd = CPUtilities.GetSqlStringCommand(db, sb.ToString())) {
                db.AddInParameter(dbcmd, "@BudgetId", System.Data.DbType.Guid, criteria.BudgetId);
                db.AddInParameter(dbcmd, "@RevisionId", System.Data.DbType.Guid, criteria.RevisionId);

                // Rows are keyed by RevisionId; the same id is stored again inside the
                // RevisionResult value.
                using (var dr = new CPSafeDataReader(db.ExecuteReader(dbcmd))) {
                    while (dr.Read()) {
                        // Description comes from the billing office and lands in BODescription;
                        // the reader column "comments" is looked up in lowercase.
                        Add(new NameValuePair(dr.GetGuid("RevisionId"), new RevisionResult(dr.GetGuid("RevisionId"), dr.GetString("RevisionName"), dr.GetInt32("RevisionNum"),
                            dr.GetBoolean("Commited"), dr.GetGuid("FPBillingOfficeId"), dr.GetString("Description"), dr.GetGuid("RevisionTypeId"), dr.GetString("comments"), dr.GetDecimal("Contingency"))));
                    }
                }
            }
            // Relocking makes the list read-only for callers once loading is done.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Internal criteria class
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRevision : CPCriteriaBase<CriteriaGetRevision> {

            internal Guid BudgetId {
                get { return ReadProperty<Guid>(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal Guid RevisionId {
                get { return ReadProperty<Guid>(RevisionIdProperty); }
                set { LoadProperty(RevisionIdProperty, value); }
            }

            internal CriteriaGetRevision() { }

            internal CriteriaGetRevision(Guid budgetId, Guid revisionId) {
                BudgetId = budgetId;
                RevisionId = revisionId;
            }

            internal static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
            internal static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);

        }

        /// <summary>
        /// Container class for the revisions
        /// </summary>
        [Serializable]
        public class RevisionResult {

            /// <summary>
            /// Plain settable properties, unlike the CSLA-managed Result in the udf list, so
            /// callers can change a fetched value.
            /// </summary>
            public Guid RevisionId { get; set; }
            public string RevisionName { get; set; }
            public int RevisionNum { get; set; }
            public bool Commited { get; set; }
            public Guid FPBillingOfficeId { get; set; }
            public string BODescription { get; set; }
            public Guid RevisionTypeId { get; set; }
            public string Comments { get; set; }
            public decimal Contingency { get; set; }

            /// <summary>
            /// Constructor for the class
            /// </summary>
            /// <param name="revisionId">revisionId loaded for the budget</param>
            /// <param name="revisionName">Revision name for the selected budget</param>
            /// <param name="revisionNum">Revision number for the revision</param>
            /// <param name="fpBillingOfficeId">The billing office id for the selected revision</param>
            /// <param name="boDescription">The billing office's description</param>
            /// <param name="commited">Whether or not the budget has been submitted to billing</param>
            /// <param name="revisionTypeId">The revision type id</param>
            /// <param name="comments">The Revision Comments</param>
            /// <param name="contingency">The Revision Contingency</param>
            public RevisionResult(Guid revisionId, string revisionName, int revisionNum, bool commited, Guid fpBillingOfficeId, string boDescription, Guid revisionTypeId, string comments, decimal contingency) {
                // The constructor takes commited before the billing office id, which differs from
                // the column order in the query.
                RevisionId = revisionId;
                RevisionName = revisionName;
                RevisionNum = revisionNum;
                Commited = commited;
                FPBillingOfficeId = fpBillingOfficeId;
                BODescription = boDescription;
                RevisionTypeId = revisionTypeId;
                Comments = comments;
                Contingency = contingency;
            }

        }
    }
}

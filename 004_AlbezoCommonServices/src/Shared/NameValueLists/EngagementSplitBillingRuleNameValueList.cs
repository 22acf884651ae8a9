/*
 * Loads read-only lists of split billing rules from the splitbillingrule table. Each entry is
 * keyed by the split engagement id and carries a Result with customer, contact and engagement
 * details. A caller uses one of two static factories, and each wraps the engagement id in its own
 * criteria type and passes it to the CSLA data portal. The data portal runs the DataPortal_Fetch
 * overload whose parameter matches that type. One fetch finds the rules under a main engagement;
 * the other finds the rules for one split engagement and adds audit and name columns. Both fetches
 * lift the read-only flag and suspend list-changed events while adding rows, then restore both.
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
	#region EngagementSplitBillingRuleNameValueList

	[Serializable()]
    public class EngagementSplitBillingRuleNameValueList : CPNameValueListBase<Guid, EngagementSplitBillingRuleNameValueList.Result>
    {
        #region Criteria
        /// <summary>
        /// Criteria for the fetch by main engagement. It holds the same single EngagementId as
        /// CriteriaGetSplitBillingRuleById, so it is the type, not the content, that decides which
        /// DataPortal_Fetch overload runs. Merging the two types would send both factories to one
        /// query.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetSplitBillingRulesList : CPCriteriaBase<CriteriaGetSplitBillingRulesList>
        {
            internal CriteriaGetSplitBillingRulesList() { }

            /// <summary>
            /// Initialize a criteria object with appropriate criteria
            /// </summary>
            /// <param name="EngagementId">Gets or sets the EngagementId.</param>
            internal CriteriaGetSplitBillingRulesList(
                Guid EngagementId) {
                this.EngagementId = EngagementId;
            }

            #region Properties
            /// <summary>
            /// Registered property holding EngagementId in the criteria object. Its internal
            /// accessor uses ReadProperty and LoadProperty, which read and write the value without
            /// authorization or rule checks.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);

            internal System.Guid EngagementId {
                get { return base.ReadProperty(EngagementIdProperty); }
                set { base.LoadProperty(EngagementIdProperty, value); }
            }
            #endregion
        }

        /// <summary>
        /// Criteria for the fetch of a single split engagement. Its EngagementId is matched against
        /// s.splitengagementid rather than s.mainengagementid.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetSplitBillingRuleById : CPCriteriaBase<CriteriaGetSplitBillingRuleById>
        {
            internal CriteriaGetSplitBillingRuleById() { }

            /// <summary>
            /// Initialize a criteria object with appropriate criteria
            /// </summary>
            /// <param name="EngagementId">Gets or sets the EngagementId.</param>
            internal CriteriaGetSplitBillingRuleById(
                Guid EngagementId) {
                this.EngagementId = EngagementId;
            }

            #region Properties
            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);

            internal System.Guid EngagementId {
	            get { return base.ReadProperty(EngagementIdProperty); }
	            set { base.LoadProperty(EngagementIdProperty, value); }
            }
            #endregion
        }
        #endregion

        #region Business Methods

        /// <summary>
        /// Returns every split billing rule whose main engagement is EngagementId, one entry per
        /// rule row, sorted by customer name and then alternate name. An id with no rules gives an
        /// empty list.
        /// </summary>
        public static EngagementSplitBillingRuleNameValueList GetSplitBillingRulesList(Guid EngagementId) {
            return Csla.DataPortal.Fetch<EngagementSplitBillingRuleNameValueList>(new CriteriaGetSplitBillingRulesList(EngagementId));
        }

        /// <summary>
        /// Returns a list rather than one rule: every rule row whose split engagement is
        /// EngagementId, with the audit and name fields filled.
        /// </summary>
        public static EngagementSplitBillingRuleNameValueList GetSplitBillingRuleById(Guid EngagementId) {
            return Csla.DataPortal.Fetch<EngagementSplitBillingRuleNameValueList>(new CriteriaGetSplitBillingRuleById(EngagementId));
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Runs for CriteriaGetSplitBillingRulesList. It builds one SELECT and reads each row into
        /// a NameValuePair keyed by splitengagementid. It uses the nine-argument Result
        /// constructor, so UseAddress is filled while the audit and main engagement name properties
        /// are never loaded.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetSplitBillingRulesList criteria) {
            //important for performance reason
            this.RaiseListChangedEvents = false;
            // Add needs a writable list, so the flag is lifted here and set back to true at the
            // end, which hands callers a read-only list.
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sbSql = new StringBuilder(570);
            sbSql.Append("SELECT   c.name AS customername, ");
            sbSql.Append("         c.alternatename customeraltname, ");
            // The contact is LEFT JOINed, so a split engagement without a matching main contact
            // still yields a row. Isnull fills the missing contact id and turns the missing
            // contact name into ''.
            sbSql.Append("         Isnull(ct.contactid,'00000000-0000-0000-0000-000000000000') maincontactid, ");
            sbSql.Append("         Isnull(ct.name,'') maincontactname, ");
            // A NULL useaddress becomes 0 here, so Convert.ToInt16 further down never receives
            // DBNull. For example, a rule whose split engagement has useaddress NULL ends up with
            // UseAddress 0.
            sbSql.Append("         Isnull(e.useaddress, 0) useaddress, ");
            // s.* supplies splitengagementid, customerid, mainengagementid and Percentage, which
            // the reader below reads by name. Renaming any of those columns breaks the fetch.
            sbSql.Append("         s.* ");
            sbSql.Append("FROM     splitbillingrule s WITH (NOLOCK) ");
            // Both of these joins are INNER, so a rule whose customer row or split engagement row
            // is missing is left out of the list.
            sbSql.Append("         INNER JOIN customer c WITH (NOLOCK) ");
            sbSql.Append("           ON s.customerid = c.customerid ");
            sbSql.Append("         INNER JOIN engagement e WITH (NOLOCK) ");
            sbSql.Append("           ON s.splitengagementid = e.engagementid ");
            sbSql.Append("         LEFT OUTER JOIN contact ct WITH (NOLOCK) ");
            sbSql.Append("           ON e.maincontact = ct.contactid ");
            // Filters on the main engagement, so all split rules under that one main engagement
            // come back together.
            sbSql.Append("WHERE    s.mainengagementid = @EngagementId ");
            // Sorting uses the output aliases: customers appear in name order, and ties are broken
            // by the alternate name.
            sbSql.Append("ORDER BY customername, ");
            sbSql.Append("         customeraltname");

            // The using blocks dispose the command and the reader even if reading throws.
            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, sbSql.ToString())) {
                // The id is bound as a typed Guid parameter, not concatenated into the SQL text.
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);

                // CPSafeDataReader wraps the raw reader and supplies the by-name getters used
                // below, including GetNullableGuid for maincontactid.
                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read()) {
                        // Each row becomes one entry keyed by the split engagement id, with the
                        // full Result as its value. Convert.ToInt16 accepts whatever numeric or
                        // boolean type the useaddress column holds, and throws OverflowException
                        // for a value outside -32768 to 32767.
                        this.Add(
                            new NameValuePair(reader.GetGuid("splitengagementid"),
                                              new Result(reader.GetGuid("splitengagementid"),
                                                         reader.GetGuid("customerid"),
                                                         reader.GetString("customername"),
                                                         reader.GetString("customeraltname"),
                                                         reader.GetNullableGuid("maincontactid"),
                                                         reader.GetString("maincontactname"),
                                                         reader.GetGuid("mainengagementid"),
                                                         reader.GetDecimal("Percentage"),
                                                         Convert.ToInt16(reader.GetValue("useaddress")
                                              ))));
                    }

                }

            }
            // List-changed events are turned back on only after all rows are added, so no event
            // fires per added row.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Runs for CriteriaGetSplitBillingRuleById and follows the same load pattern as the other
        /// overload. The query adds the split engagement's audit columns, the main engagement names
        /// and the creator and updater names. It uses the eighteen-argument Result constructor, so
        /// UseAddress is never loaded.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetSplitBillingRuleById criteria)
        {
            //important for performance reason
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sbSql = new StringBuilder(700);
            sbSql.Append("SELECT c.name customername, ");
            sbSql.Append("       c.alternatename customeraltname, ");
            // Unlike the list query, this contact id is not wrapped in Isnull. A split engagement
            // with no matching contact gives NULL here, and GetNullableGuid returns null for
            // MainContactId.
            sbSql.Append("       ct.contactid maincontactid, ");
            sbSql.Append("       Isnull(ct.name,'') maincontactname, ");
            // The audit columns come from the split engagement row e, not from the rule row s.
            sbSql.Append("       e.createdon, ");
            sbSql.Append("       e.createdby, ");
            sbSql.Append("       e.updatedon, ");
            sbSql.Append("       e.updatedby, ");
            sbSql.Append("       s.*, ");
            sbSql.Append("       en.name mainengagementname, ");
            sbSql.Append("       en.alternatename mainengagementaltname, ");
            // The creator and updater Resources rows are LEFT JOINed, so a missing resource yields
            // '' names instead of dropping the row.
            sbSql.Append("       isnull(r1.name, '') createdbyname, ");
            sbSql.Append("       isnull(r1.alternatename, '') createdbyaltname, ");
            sbSql.Append("       isnull(r2.name, '') updatedbyname, ");
            sbSql.Append("       isnull(r2.alternatename, '') updatedbyaltname ");
            sbSql.Append("FROM   splitbillingrule s WITH (NOLOCK) ");
            sbSql.Append("       INNER JOIN customer c WITH (NOLOCK) ");
            sbSql.Append("         ON s.customerid = c.customerid ");
            sbSql.Append("       INNER JOIN engagement e WITH (NOLOCK) ");
            sbSql.Append("         ON s.splitengagementid = e.engagementid ");
            // This second join on engagement is INNER and carries an extra condition on
            // en.MainEngagementID. A rule comes back only when its main engagement row exists and
            // meets that condition; otherwise it is left out.
            sbSql.Append("       INNER JOIN engagement en WITH (NOLOCK) ");
            sbSql.Append("         ON s.MainEngagementId = en.engagementid AND en.MainEngagementID = '{00000000-0000-0000-0000-000000000000}' ");
            sbSql.Append("       LEFT OUTER JOIN contact ct WITH (NOLOCK) ");
            sbSql.Append("         ON e.maincontact = ct.contactid ");
            sbSql.Append("       LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ");
            sbSql.Append("         ON r1.resourceid = e.createdby ");
            sbSql.Append("       LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            sbSql.Append("         ON r2.resourceid = e.updatedby ");
            // Filters on the split engagement rather than the main one, so the result holds only
            // the rule rows for that one split engagement.
            sbSql.Append("WHERE  s.splitengagementid = @EngagementId");

            using (var dbCommand = CPUtilities.GetSqlStringCommand(db, sbSql.ToString()))
            {
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (var reader = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                {
                    while (reader.Read())
                    {
                        // The key of every entry equals criteria.EngagementId because of the WHERE
                        // clause. GetSmartDate reads createdon and updatedon as SmartDate values.
                        this.Add(
                            new NameValuePair(reader.GetGuid("splitengagementid"),
                                              new Result(reader.GetGuid("splitengagementid"),
                                                         reader.GetGuid("customerid"),
                                                         reader.GetString("customername"),
                                                         reader.GetString("customeraltname"),
                                                         reader.GetNullableGuid("maincontactid"),
                                                         reader.GetString("maincontactname"),
                                                         reader.GetGuid("mainengagementid"),
                                                         reader.GetDecimal("Percentage"),
                                                         reader.GetSmartDate("createdon"),
                                                         reader.GetNullableGuid("createdby"),
                                                         reader.GetSmartDate("updatedon"),
                                                         reader.GetNullableGuid("updatedby"),
                                                         reader.GetString("mainengagementname"),
                                                         reader.GetString("mainengagementaltname"),
                                                         reader.GetString("createdbyname"),
                                                         reader.GetString("createdbyaltname"),
                                                         reader.GetString("updatedbyname"),
                                                         reader.GetString("updatedbyaltname"))));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Result
        /// <summary>
        /// Read-only row object held as the value of each entry. Its setters are private and call
        /// LoadProperty, so values are set only through the constructors. Any property that a given
        /// constructor does not take is never loaded by it.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Constructors
            public Result() {
            }

            /// <summary>
            /// Used by the fetch by split engagement id; it loads every property except UseAddress.
            /// </summary>
            public Result(Guid SplitEngagementId,
                          Guid CustomerId,
                          string CustomerName,
                          string CustomerAltName,
                          Guid? MainContactId,
                          string MainContactName,
                          Guid MainEngagementId,
                          Decimal Percentage,
                          SmartDate CreatedOn,
                          Guid? CreatedBy,
                          SmartDate UpdatedOn,
                          Guid? UpdatedBy,
                          string MainEngagementName,
                          string MainEngagementAltName,
                          string CreatedByName,
                          string CreatedByAltName,
                          string UpdatedByName,
                          string UpdatedByAltName) {
                this.SplitEngagementId = SplitEngagementId;
                this.CustomerId = CustomerId;
                this.CustomerName = CustomerName;
                this.CustomerAltName = CustomerAltName;
                this.MainContactId = MainContactId;
                this.MainContactName = MainContactName;
                this.MainEngagementId = MainEngagementId;
                this.Percentage = Percentage;
                this.CreatedOn = CreatedOn;
                this.CreatedBy = CreatedBy;
                this.UpdatedOn = UpdatedOn;
                this.UpdatedBy = UpdatedBy;
                this.MainEngagementName = MainEngagementName;
                this.MainEngagementAltName = MainEngagementAltName;
                this.CreatedByName = CreatedByName;
                this.CreatedByAltName = CreatedByAltName;
                this.UpdatedByName = UpdatedByName;
                this.UpdatedByAltName = UpdatedByAltName;
            }

            /// <summary>
            /// Used by the list fetch; it loads the rule, customer, contact and percentage fields
            /// plus UseAddress, and leaves the audit and name fields unloaded.
            /// </summary>
            public Result(Guid SplitEngagementId,
                          Guid CustomerId,
                          string CustomerName,
                          string CustomerAltName,
                          Guid? MainContactId,
                          string MainContactName,
                          Guid MainEngagementId,
                          Decimal Percentage,
                          Int16 UseAddress) {
                this.SplitEngagementId = SplitEngagementId;
                this.CustomerId = CustomerId;
                this.CustomerName = CustomerName;
                this.CustomerAltName = CustomerAltName;
                this.MainContactId = MainContactId;
                this.MainContactName = MainContactName;
                this.MainEngagementId = MainEngagementId;
                this.Percentage = Percentage;
                this.UseAddress = UseAddress;
            }
            #endregion

            #region Properties
            /// <summary>
            /// ProjectedResourceIdProperty is the registered field behind SplitEngagementId. The
            /// lambda binds it to that property, so code that reaches SplitEngagementId through its
            /// PropertyInfo must use this field.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ProjectedResourceIdProperty = RegisterProperty<System.Guid>(c => c.SplitEngagementId);


            public Guid SplitEngagementId {
                get { return GetProperty(ProjectedResourceIdProperty); }
                private set { LoadProperty(ProjectedResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);

            public System.Guid CustomerId {
                get { return GetProperty(CustomerIdProperty); }
                private set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CustomerNameProperty = RegisterProperty<System.String>(c => c.CustomerName);
            public string CustomerName {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CustomerAltNameProperty = RegisterProperty<System.String>(c => c.CustomerAltName);
            public string CustomerAltName {
                get { return GetProperty(CustomerAltNameProperty); }
                private set { LoadProperty(CustomerAltNameProperty, value); }
            }

            /// <summary>
            /// Nullable because the query by id can return NULL for maincontactid. In list entries
            /// it always holds a value, since the list query replaces NULL with Isnull.
            /// </summary>
            public static readonly PropertyInfo<System.Guid?> MainContactIdProperty = RegisterProperty<System.Guid?>(c => c.MainContactId);
            public Guid? MainContactId
            {
                get { return GetProperty(MainContactIdProperty); }
                private set { LoadProperty(MainContactIdProperty, value); }
            }
            public static readonly PropertyInfo<System.String> MainContactNameProperty = RegisterProperty<System.String>(c => c.MainContactName);
            public string MainContactName
            {
                get { return GetProperty(MainContactNameProperty); }
                private set { LoadProperty(MainContactNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> MainEngagementIdProperty = RegisterProperty<System.Guid>(c => c.MainEngagementId);

            public System.Guid MainEngagementId {
                get { return GetProperty(MainEngagementIdProperty); }
                private set { LoadProperty(MainEngagementIdProperty, value); }
            }

            /// <summary>
            /// Percentage is read from the rule row's Percentage column as a decimal, with no
            /// rounding: 25.50 stays 25.50.
            /// </summary>
            public static readonly PropertyInfo<System.Decimal> PercentageProperty = RegisterProperty<System.Decimal>(p => p.Percentage);
            public System.Decimal Percentage {
	            get { return GetProperty(PercentageProperty); }
	            private set { LoadProperty(PercentageProperty, value); }
            }

            /// <summary>
            /// Filled from createdon only by the fetch by split engagement id; list entries never
            /// load it.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
            public SmartDate CreatedOn
            {
                get { return GetProperty(CreatedOnProperty); }
                private set { LoadProperty(CreatedOnProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid?> CreatedByProperty = RegisterProperty<System.Guid?>(c => c.CreatedBy);
            public Guid? CreatedBy
            {
                get { return GetProperty(CreatedByProperty); }
                private set { LoadProperty(CreatedByProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
            public SmartDate UpdatedOn
            {
                get { return GetProperty(UpdatedOnProperty); }
                private set { LoadProperty(UpdatedOnProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid?> UpdatedByProperty = RegisterProperty<System.Guid?>(c => c.UpdatedBy);
            public Guid? UpdatedBy
            {
                get { return GetProperty(UpdatedByProperty); }
                private set { LoadProperty(UpdatedByProperty, value); }
            }

            /// <summary>
            /// Loaded only by the nine-argument constructor, from the Isnull'd useaddress column. A
            /// list entry therefore holds 0 when the engagement's value was NULL.
            /// </summary>
            public static readonly PropertyInfo<System.Int16> UseAddressProperty = RegisterProperty<System.Int16>(p => p.UseAddress);
            public System.Int16	UseAddress {
	            get { return GetProperty(UseAddressProperty); }
	            private set { LoadProperty(UseAddressProperty, value); }
            }

            public static readonly PropertyInfo<System.String> MainEngagementNameProperty = RegisterProperty<System.String>(c => c.MainEngagementName);
            public string MainEngagementName
            {
                get { return GetProperty(MainEngagementNameProperty); }
                private set { LoadProperty(MainEngagementNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> MainEngagementAltNameProperty = RegisterProperty<System.String>(c => c.MainEngagementAltName);
            public string MainEngagementAltName
            {
                get { return GetProperty(MainEngagementAltNameProperty); }
                private set { LoadProperty(MainEngagementAltNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CreatedByNameProperty = RegisterProperty<System.String>(c => c.CreatedByName);
            public string CreatedByName
            {
                get { return GetProperty(CreatedByNameProperty); }
                private set { LoadProperty(CreatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CreatedByAltNameProperty = RegisterProperty<System.String>(c => c.CreatedByAltName);
            public string CreatedByAltName
            {
                get { return GetProperty(CreatedByAltNameProperty); }
                private set { LoadProperty(CreatedByAltNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> UpdatedByNameProperty = RegisterProperty<System.String>(c => c.UpdatedByName);
            public string UpdatedByName
            {
                get { return GetProperty(UpdatedByNameProperty); }
                private set { LoadProperty(UpdatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> UpdatedByAltNameProperty = RegisterProperty<System.String>(c => c.UpdatedByAltName);
            public string UpdatedByAltName
            {
                get { return GetProperty(UpdatedByAltNameProperty); }
                private set { LoadProperty(UpdatedByAltNameProperty, value); }
            }
            #endregion
        }
        #endregion
    }


    #endregion
}

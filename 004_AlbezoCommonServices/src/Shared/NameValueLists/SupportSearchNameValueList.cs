/*
 * Runs a paged support search through the KBSearch stored procedure and keeps each returned row as
 * a read-only result keyed by a Guid. The static factory packs its sixteen arguments into a
 * serializable criteria object and passes it to the CSLA data portal, which calls DataPortal_Fetch
 * with that object. The fetch maps each criteria property to a named procedure parameter and turns
 * empty SmartDates into database nulls. It then reads every row into a name/value pair whose value
 * is a SupportSearchResult. The list is unlocked, with change events muted, only while rows are
 * added, and is locked again afterwards.
 */
#region UsingDirectives
using System;
using System.Linq;

using Csla;
using Csla.Core;

using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
#endregion

namespace Albezo.CommonServices.Shared.NameValueLists {
    /// <summary>
    /// Returns a list of support search results
    /// </summary>
    [Serializable()]
    public class SupportSearchNameValueList : CPNameValueListBase<Guid, SupportSearchNameValueList.SupportSearchResult> {

        #region Factory Methods
        /// <summary>
        /// Static helper method to get the list of support search results
        /// </summary>
        public static SupportSearchNameValueList GetSupportSearchList(System.Guid userId, string searchString, bool bSearchRequests, bool bSearchNotes, bool bSearchFAQ, bool bSearchDocumentation, bool bSearchTools,
                                                                      string productXML, string requestTypeXML, int numOfDays, SmartDate startDate, SmartDate endDate, bool bPublic, bool bGuest,
                                                                      int pageSize, int pageNo) {
            // The criteria constructor takes its arguments by position, so the order here must
            // match it exactly. Swapping two of the many bool flags would still compile but would
            // send the wrong value to the procedure. Note that searchString ends up in the
            // SearchPhrase property, which feeds the @SearchString parameter.
            return DataPortal.Fetch<SupportSearchNameValueList>(new CriteriaGetSupportSearchList(userId, searchString, bSearchRequests, bSearchNotes, bSearchFAQ, bSearchDocumentation, bSearchTools,
                                                                                                    productXML, requestTypeXML, numOfDays, startDate, endDate, bPublic, bGuest, pageSize, pageNo));
        }
        #endregion

        #region DataAccess

        #region Server Code
        /// <summary>
        /// Load the list items from the KBSearch stored procedure
        /// </summary>
        /// <param name="criteria">The search criteria</param>
        protected void DataPortal_Fetch(CriteriaGetSupportSearchList criteria) {
            // Change notifications are muted so each Add below does not raise its own list-changed
            // event. The read-only flag is lifted because the CSLA read-only list rejects
            // additions while it is locked.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            // A new database object is created for each fetch, and the using block disposes the
            // command once the rows have been read.
            var database = CPUtilities.CreateDatabase();
            using (var cmd = CPUtilities.GetStoredProcCommand(database, "KBSearch")) {
                // Each parameter name must match a parameter declared by KBSearch, and the DbType
                // given must fit the criteria value passed with it.
                database.AddInParameter(cmd, "@UserId", System.Data.DbType.Guid, criteria.UserId);
                database.AddInParameter(cmd, "@SearchString", System.Data.DbType.String, criteria.SearchPhrase);
                database.AddInParameter(cmd, "@Req", System.Data.DbType.Boolean, criteria.SearchRequests);
                database.AddInParameter(cmd, "@Notes", System.Data.DbType.Boolean, criteria.SearchNotes);
                database.AddInParameter(cmd, "@FAQ", System.Data.DbType.Boolean, criteria.SearchFAQs);
                database.AddInParameter(cmd, "@Docs", System.Data.DbType.Boolean, criteria.SearchDocumentation);
                database.AddInParameter(cmd, "@Tools", System.Data.DbType.Boolean, criteria.SearchTools);
                // The product and request-type filters go to the procedure as plain strings; they
                // are not parsed or checked as XML here.
                database.AddInParameter(cmd, "@ProductXML", System.Data.DbType.String, criteria.ProductXML);
                database.AddInParameter(cmd, "@ReqTypeXML", System.Data.DbType.String, criteria.RequestTypeXML);
                database.AddInParameter(cmd, "@NumOfDays", System.Data.DbType.Int32, criteria.NumOfDays);
                // An empty SmartDate is sent as DBNull, so the procedure receives SQL NULL.
                // Sending the empty value's Date instead would pass DateTime.MinValue or MaxValue,
                // and MinValue (year 1) lies outside the SQL datetime range, which starts in 1753.
                if (criteria.StartDate.IsEmpty)
                    database.AddInParameter(cmd, "@StartDate", System.Data.DbType.DateTime, DBNull.Value);
                else
                    database.AddInParameter(cmd, "@StartDate", System.Data.DbType.DateTime, criteria.StartDate.Date);
                // The end date uses the same rule as the start date: an empty SmartDate becomes
                // SQL NULL, otherwise its Date value is sent.
                if (criteria.EndDate.IsEmpty)
                    database.AddInParameter(cmd, "@EndDate", System.Data.DbType.DateTime, DBNull.Value);
                else
                    database.AddInParameter(cmd, "@EndDate", System.Data.DbType.DateTime, criteria.EndDate.Date);
                database.AddInParameter(cmd, "@Public", System.Data.DbType.Boolean, criteria.IsPublic);
                database.AddInParameter(cmd, "@Guest", System.Data.DbType.Boolean, criteria.IsGuest);
                // Page size and page number are passed through unchecked, so zero or negative
                // values reach the procedure as they are.
                database.AddInParameter(cmd, "@PageSize", System.Data.DbType.Int32, criteria.PageSize);
                database.AddInParameter(cmd, "@PageNo", System.Data.DbType.Int32, criteria.PageNo);

                // Rows are read in the order the procedure returns them, and each one becomes one
                // list entry; an empty result set leaves the list empty.
                using (var dataReader = new CPSafeDataReader(database.ExecuteReader(cmd))) {
                    while (dataReader.Read()) {
                        // The pair's key comes from the "Id" column. The result's Entity is built
                        // from the "id" and "description" columns, while Customer and Product come
                        // from nullable identity fields spread over several columns. The rank and
                        // approved columns are read as Int32 values.
                        Add(new NameValuePair(dataReader.GetGuid("Id"),
                                                new SupportSearchResult(dataReader.GetIdentityField("id", "description"),
                                                                        dataReader.GetNullableIdentityField("customerid", "customername", "altcname", "customerfullname"),
                                                                        dataReader.GetNullableIdentityField("productid", "productname"),
                                                                        dataReader.GetString("type"),
                                                                        dataReader.GetString("subtype"),
                                                                        dataReader.GetSmartDate("lastmodifiedon"),
                                                                        dataReader.GetInt32("rank"),
                                                                        dataReader.GetInt32("approved"))));
                    }
                }
            }
            // The list is locked before events are turned back on, so the first notification after
            // loading reports a complete, read-only list.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #endregion
        #region Criteria
        /// <summary>
        /// The criteria is serializable so the data portal can carry it to wherever
        /// DataPortal_Fetch runs.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetSupportSearchList : CPCriteriaBase<CriteriaGetSupportSearchList> {
            internal CriteriaGetSupportSearchList() : base() { }
            /// <summary>
            /// RegisterProperty links each static PropertyInfo to its property through the lambda.
            /// The internal accessors use ReadProperty and LoadProperty, which skip CSLA's
            /// authorization and rule checks, so any value given is stored as it is.
            /// </summary>
            public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
            internal Guid UserId {
                get { return ReadProperty<Guid>(UserIdProperty); }
                set { LoadProperty<Guid>(UserIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchPhraseProperty = RegisterProperty<string>(c => c.SearchPhrase);
            internal string SearchPhrase {
                get { return ReadProperty<string>(SearchPhraseProperty); }
                set { LoadProperty<string>(SearchPhraseProperty, value); }
            }

            public static readonly PropertyInfo<bool> SearchRequestsProperty = RegisterProperty<bool>(c => c.SearchRequests);
            internal bool SearchRequests {
                get { return ReadProperty<bool>(SearchRequestsProperty); }
                set { LoadProperty<bool>(SearchRequestsProperty, value); }
            }

            public static readonly PropertyInfo<bool> SearchNotesProperty = RegisterProperty<bool>(c => c.SearchNotes);
            internal bool SearchNotes {
                get { return ReadProperty<bool>(SearchNotesProperty); }
                set { LoadProperty<bool>(SearchNotesProperty, value); }
            }

            public static readonly PropertyInfo<bool> SearchFAQsProperty = RegisterProperty<bool>(c => c.SearchFAQs);
            internal bool SearchFAQs {
                get { return ReadProperty<bool>(SearchFAQsProperty); }
                set { LoadProperty<bool>(SearchFAQsProperty, value); }
            }

            public static readonly PropertyInfo<bool> SearchDocumentationProperty = RegisterProperty<bool>(c => c.SearchDocumentation);
            internal bool SearchDocumentation {
                get { return ReadProperty<bool>(SearchDocumentationProperty); }
                set { LoadProperty<bool>(SearchDocumentationProperty, value); }
            }

            public static readonly PropertyInfo<bool> SearchToolsProperty = RegisterProperty<bool>(c => c.SearchTools);
            internal bool SearchTools {
                get { return ReadProperty<bool>(SearchToolsProperty); }
                set { LoadProperty<bool>(SearchToolsProperty, value); }
            }

            /// <summary>
            /// Both XML filters are stored as plain text and passed to the procedure unchanged.
            /// </summary>
            public static readonly PropertyInfo<string> ProductXMLProperty = RegisterProperty<string>(c => c.ProductXML);
            internal string ProductXML {
                get { return ReadProperty<string>(ProductXMLProperty); }
                set { LoadProperty<string>(ProductXMLProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestTypeXMLProperty = RegisterProperty<string>(c => c.RequestTypeXML);
            internal string RequestTypeXML {
                get { return ReadProperty<string>(RequestTypeXMLProperty); }
                set { LoadProperty<string>(RequestTypeXMLProperty, value); }
            }

            /// <summary>
            /// NumOfDays is sent whether or not a start or end date is also set; this code does not
            /// choose between them.
            /// </summary>
            public static readonly PropertyInfo<int> NumOfDaysProperty = RegisterProperty<int>(c => c.NumOfDays);
            internal int NumOfDays {
                get { return ReadProperty<int>(NumOfDaysProperty); }
                set { LoadProperty<int>(NumOfDaysProperty, value); }
            }

            /// <summary>
            /// Both dates are kept as SmartDate so DataPortal_Fetch can test IsEmpty before
            /// deciding between NULL and a real date.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            internal SmartDate StartDate {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty<SmartDate>(StartDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
            internal SmartDate EndDate {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty<SmartDate>(EndDateProperty, value); }
            }

            public static readonly PropertyInfo<bool> IsPublicProperty = RegisterProperty<bool>(c => c.IsPublic);
            internal bool IsPublic {
                get { return ReadProperty<bool>(IsPublicProperty); }
                set { LoadProperty<bool>(IsPublicProperty, value); }
            }

            public static readonly PropertyInfo<bool> IsGuestProperty = RegisterProperty<bool>(c => c.IsGuest);
            internal bool IsGuest {
                get { return ReadProperty<bool>(IsGuestProperty); }
                set { LoadProperty<bool>(IsGuestProperty, value); }
            }

            public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
            internal int PageSize {
                get { return ReadProperty<int>(PageSizeProperty); }
                set { LoadProperty<int>(PageSizeProperty, value); }
            }

            public static readonly PropertyInfo<int> PageNoProperty = RegisterProperty<int>(c => c.PageNo);
            internal int PageNo {
                get { return ReadProperty<int>(PageNoProperty); }
                set { LoadProperty<int>(PageNoProperty, value); }
            }

            /// <summary>
            /// The constructor copies each argument into its matching property through the
            /// LoadProperty setters, so no rules run while the criteria is being built.
            /// </summary>
            internal CriteriaGetSupportSearchList(Guid userId, string searchPhrase, bool bSearchRequests, bool bSearchNotes, bool bSearchFAQ, bool bSearchDocumentation, bool bSearchTools,
                                                  string productXML, string requestTypeXML, int numOfDays, SmartDate startDate, SmartDate endDate, bool bPublic, bool bGuest,
                                                  int pageSize, int pageNo) : base() {
                this.UserId = userId;
                this.SearchPhrase = searchPhrase;
                this.SearchRequests = bSearchRequests;
                this.SearchNotes = bSearchNotes;
                this.SearchFAQs = bSearchFAQ;
                this.SearchDocumentation = bSearchDocumentation;
                this.SearchTools = bSearchTools;
                this.ProductXML = productXML;
                this.RequestTypeXML = requestTypeXML;
                this.NumOfDays = numOfDays;
                this.StartDate = startDate;
                this.EndDate = endDate;
                this.IsPublic = bPublic;
                this.IsGuest = bGuest;
                this.PageSize = pageSize;
                this.PageNo = pageNo;
            }
        } //end of criteria class

        #endregion

        #region SupportSearchResult

        /// <summary>
        /// Support search result
        /// </summary>
        [Serializable()]
        public class SupportSearchResult : CPReadOnlyBase<SupportSearchResult> {

            #region Model

            /// <summary>
            /// Entity is always filled from the non-nullable "id" and "description" columns, while
            /// Customer and Product use nullable Guid identity fields.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<Guid>> EntityProperty = RegisterProperty<IdentityField<Guid>>(c => c.Entity);
            public IdentityField<Guid> Entity {
                // GetProperty applies CSLA's read-authorization check before it returns the value.
                // The private setters mean values can only be loaded through the constructor.
                get { return GetProperty(EntityProperty); }
                private set { LoadProperty(EntityProperty, value); }
            }

            /// <summary>
            /// The customer identity is built from four columns: customerid, customername, altcname
            /// and customerfullname.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<Guid?>> CustomerProperty = RegisterProperty<IdentityField<Guid?>>(c => c.Customer);
            public IdentityField<Guid?> Customer {
                get { return GetProperty(CustomerProperty); }
                private set { LoadProperty(CustomerProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid?>> ProductProperty = RegisterProperty<IdentityField<Guid?>>(c => c.Product);
            public IdentityField<Guid?> Product {
                get { return GetProperty(ProductProperty); }
                private set { LoadProperty(ProductProperty, value); }
            }

            /// <summary>
            /// Type and SubType hold the raw "type" and "subtype" column text, with no mapping to
            /// an enumeration.
            /// </summary>
            public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(c => c.Type);
            public string Type {
                get { return GetProperty(TypeProperty); }
                private set { LoadProperty(TypeProperty, value); }
            }

            public static readonly PropertyInfo<string> SubTypeProperty = RegisterProperty<string>(c => c.SubType);
            public string SubType {
                get { return GetProperty(SubTypeProperty); }
                private set { LoadProperty(SubTypeProperty, value); }
            }

            /// <summary>
            /// LastModifiedOn is a SmartDate, so callers should check IsEmpty rather than compare
            /// against a fixed date.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> LastModifiedOnProperty = RegisterProperty<SmartDate>(c => c.LastModifiedOn);
            public SmartDate LastModifiedOn {
                get { return GetProperty(LastModifiedOnProperty); }
                private set { LoadProperty(LastModifiedOnProperty, value); }
            }
            /// <summary>
            /// Rank is copied from the "rank" column as returned, and this code does not reorder
            /// results by it.
            /// </summary>
            public static readonly PropertyInfo<int> RankProperty = RegisterProperty<int>(c => c.Rank);
            public int Rank {
                get { return GetProperty(RankProperty); }
                private set { LoadProperty(RankProperty, value); }
            }
            /// <summary>
            /// Approved is kept as an int taken from the "approved" column, not converted to a
            /// bool.
            /// </summary>
            public static readonly PropertyInfo<int> ApprovedProperty = RegisterProperty<int>(c => c.Approved);
            public int Approved {
                get { return GetProperty(ApprovedProperty); }
                private set { LoadProperty(ApprovedProperty, value); }
            }
            #endregion

            #region Constructor
            /// <summary>
            /// The parameterless constructor leaves every property at its default value.
            /// </summary>
            public SupportSearchResult() {
            }

            /// <summary>
            /// This constructor is what DataPortal_Fetch uses for each row, with its arguments in
            /// the same order as the reader calls there.
            /// </summary>
            public SupportSearchResult(IdentityField<Guid> entity,
                                         IdentityField<Guid?> customer,
                                         IdentityField<Guid?> product,
                                         string type,
                                         string subtype,
                                         SmartDate lastModifiedOn,
                                         int rank,
                                         int approved) {
                // Assignments go through the private setters, which use LoadProperty, so no
                // business rules or authorization checks run while a row is loading.
                Entity = entity;
                Customer = customer;
                Product = product;
                Type = type;
                SubType = subtype;
                LastModifiedOn = lastModifiedOn;
                Rank = rank;
                Approved = approved;
            }

            #endregion
        } //end of SupportSearchResult class
        #endregion
    } //end of SupportSearchNameValueList class
} //end of namespace

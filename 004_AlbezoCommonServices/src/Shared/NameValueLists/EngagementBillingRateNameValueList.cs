/*
 * Loads a read-only list of engagement billing rates, keyed by rate id, from two SQL Server tables
 * combined with UNION. The two public factory methods each build a CriteriaGetBillingRate with one
 * Guid set and the other left as Guid.Empty, and CSLA's DataPortal.Fetch routes that criteria to
 * DataPortal_Fetch. DataPortal_Fetch adds filter clauses, and matching parameters, only for the id
 * that is not empty. It then runs the query and turns each row into a NameValuePair whose value is
 * a Result. Result's properties have private setters that only its constructor uses, and the list
 * is locked once loading ends.
 */
using System;
using Csla;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// This class contains the Billing Office Rate information
    /// </summary>	
    [Serializable()]
    public class EngagementBillingRateNameValueList : CPNameValueListBase<Guid, EngagementBillingRateNameValueList.Result>
    {
        #region CriteriaGetBillingRate class

        /// <summary>
        /// CriteriaGetBillingRates class.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBillingRate : CPCriteriaBase<CriteriaGetBillingRate>
        {
            #region Criteria Declaration
            /// <summary>
            /// Registers the criteria's two ids with CSLA; a value of Guid.Empty in either one
            /// means DataPortal_Fetch does not apply that filter.
            /// </summary>
            public static readonly PropertyInfo<Guid> BillingRateIdProperty = RegisterProperty<Guid>(c => c.BillingRateId);
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            #endregion

            #region Properties
            /// <summary>
            /// Read and written with ReadProperty and LoadProperty, which store and return the
            /// value directly without running CSLA's authorization or rule checks.
            /// </summary>
            internal Guid BillingRateId
            {
                get { return ReadProperty(BillingRateIdProperty); }
                set { LoadProperty(BillingRateIdProperty, value); }
            }

            /// <summary>
            /// Same pattern as BillingRateId; an empty value here leaves the engagement WHERE
            /// clauses out of the query.
            /// </summary>
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            #endregion

            #region Constructor

            /// <summary>
            /// Leaves both ids at their default of Guid.Empty, which DataPortal_Fetch treats as no
            /// filter at all.
            /// </summary>
            internal CriteriaGetBillingRate()
            { /* require use of factory methods */ }
            /// <summary>
            /// Used by both factory methods; each passes Guid.Empty for the id it does not filter
            /// on.
            /// </summary>
            internal CriteriaGetBillingRate(Guid billingRateId, Guid engagementId)
            {
                BillingRateId = billingRateId;
                EngagementId = engagementId;
            }

            #endregion

        }
        #endregion

        /// <summary>
        /// Get the billing rates for a billing rate
        /// </summary>
        /// <returns></returns>
        public static EngagementBillingRateNameValueList GetBillingRate(Guid BillingRateId)
        {
            // Only the rate filter is set here. If BillingRateId is itself Guid.Empty, neither
            // filter applies and every row of both rate tables is returned.
            return DataPortal.Fetch<EngagementBillingRateNameValueList>(new CriteriaGetBillingRate(BillingRateId, Guid.Empty));
        }

        /// <summary>
        /// Get the billing rates for a engagement
        /// </summary>
        /// <returns></returns>
        public static EngagementBillingRateNameValueList GetBillingRatesByEngagementId(Guid EngagementId)
        {
            // Only the engagement filter is set here. Passing Guid.Empty likewise removes all
            // filtering and returns every rate from both tables.
            return DataPortal.Fetch<EngagementBillingRateNameValueList>(new CriteriaGetBillingRate(Guid.Empty, EngagementId));
        }

        #region Data Access - Fetch

        /// <summary>
        /// Called by DataPortal.Fetch with the criteria a factory method built. Builds one SQL
        /// statement in two halves joined by UNION: the first reads per-resource rates from
        /// engagementresourcerates, the second reads role-based rates from engagementbillingrates.
        /// Both halves must list the same number of columns in the same order, because UNION
        /// matches columns by position, not by name.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingRate criteria)
        {
            // defer firing property change events until the list is loaded
            RaiseListChangedEvents = false;
            // Unlocks the list so Add can be called below; the end of the method locks it again,
            // so the caller receives a read-only list.
            IsReadOnly = false;

            // The command text is built piece by piece because which join conditions and WHERE
            // clauses appear depends on which criteria id is set.
            var db = CPUtilities.CreateDatabase();
            StringBuilder sqlSelect = new StringBuilder();

            // First half. The aliases here name the columns of the whole UNION result, which is
            // why the reader below can ask for rateid, resourcename or alternateresource even on
            // rows from the second half.
            sqlSelect.Append(@"SELECT e.customerid, ");
            sqlSelect.Append(@"       e.engagementid, ");
            sqlSelect.Append(@"       b.DESCRIPTION AS billingofficename, ");
            sqlSelect.Append(@"       br.DESCRIPTION AS billingroledescription, ");
            sqlSelect.Append(@"       c.DESCRIPTION AS currencydescription, ");
            sqlSelect.Append(@"       r.name AS resourcename, ");
            sqlSelect.Append(@"       r.alternatename AS alternateresource, ");
            sqlSelect.Append(@"       e.resourcerateid as rateid, ");
            sqlSelect.Append(@"       e.resourceid, ");
            sqlSelect.Append(@"       e.billingofficeid, ");
            sqlSelect.Append(@"       e.billingroleid, ");
            sqlSelect.Append(@"       e.standardrate, ");
            sqlSelect.Append(@"       e.discountpercentage, ");
            sqlSelect.Append(@"       e.negotiatedrate, ");
            sqlSelect.Append(@"       e.currency, ");
            sqlSelect.Append(@"       e.costrate, ");
            sqlSelect.Append(@"       e.costcurrency, ");
            sqlSelect.Append(@"       e.requestonly, ");
            sqlSelect.Append(@"       bre.billingofficerateid, ");
            sqlSelect.Append(@"       e.otcostrate, ");
            sqlSelect.Append(@"       e.createdon, ");
            sqlSelect.Append(@"       e.createdby, ");
            sqlSelect.Append(@"       en.name engagementname, ");
            sqlSelect.Append(@"       en.alternatename engagementaltname, ");
            sqlSelect.Append(@"       cus.name customername, ");
            sqlSelect.Append(@"       cus.alternatename customeraltname, ");
            // The left outer joins leave these columns null when no match exists; isnull turns
            // them into empty strings instead.
            sqlSelect.Append(@"       isnull(cd.DESCRIPTION, '') costcurrencydesc, ");
            sqlSelect.Append(@"       isnull(r1.name, '') createdbyname, ");
            // A null updatedby is replaced with a fixed GUID literal, so this column is never null
            // in the result.
            sqlSelect.Append(@"       isnull(r1.alternatename, '') createdbyaltname, isnull(e.updatedby, '00000000-0000-0000-0000-000000000000') updatedby, ");
            sqlSelect.Append(@"       e.updatedon, ");
            sqlSelect.Append(@"       isnull(r2.name, '') updatedbyname, ");
            sqlSelect.Append(@"       isnull(r2.alternatename, '') updatedbyaltname ");
            // WITH (NOLOCK) on each table reads without taking shared locks, so the query does not
            // wait on writers and may return rows from uncommitted transactions.
            sqlSelect.Append(@"FROM   engagementresourcerates e WITH (NOLOCK) ");
            sqlSelect.Append(@"       INNER JOIN resources r WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.resourceid = r.resourceid ");
            // The rate filter is added to the ON clause of an inner join rather than to a WHERE.
            // Because the join is inner, rows with a different resourcerateid are dropped just as
            // a WHERE would drop them.
            if (!criteria.BillingRateId.Equals(Guid.Empty))
            {
                sqlSelect.Append(@"       AND e.resourcerateid = @resourcerateid ");
            }
            sqlSelect.Append(@"       INNER JOIN currencydescription c WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.currency = c.code ");
            // Inner join on billingrateseffectivedates. A resource rate with no row there is left
            // out, and one with several rows appears once per distinct row, so the same rate id
            // can be added to the list more than once.
            sqlSelect.Append(@"       INNER JOIN billingrateseffectivedates bre WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.resourcerateid = bre.billingrateid ");
            sqlSelect.Append(@"       INNER JOIN engagement en WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.engagementid = en.engagementid ");
            sqlSelect.Append(@"       INNER JOIN customer cus WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON cus.customerid = en.customerid ");
            // Left outer joins keep rates that have no role, office, cost currency, creator or
            // updater. The matching description columns are then null, or empty where wrapped in
            // isnull.
            sqlSelect.Append(@"       LEFT OUTER JOIN billingrole br WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.billingroleid = br.billingroleid ");
            sqlSelect.Append(@"       LEFT OUTER JOIN billingoffice b WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.billingofficeid = b.billingofficeid ");
            sqlSelect.Append(@"       LEFT OUTER JOIN currencydescription cd WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.costcurrency = cd.code ");
            sqlSelect.Append(@"       LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON r1.resourceid = e.createdby ");
            sqlSelect.Append(@"       LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON r2.resourceid = e.updatedby ");

            // This WHERE limits only the first half. The second half repeats it with its own
            // placeholder, @EngagementId1, because each placeholder gets its own parameter below.
            if (!criteria.EngagementId.Equals(Guid.Empty))
            {
                sqlSelect.Append(@" WHERE e.EngagementId = @EngagementId  ");
            }
            // UNION, unlike UNION ALL, also removes rows that are identical in every column,
            // including duplicates within one half.
            sqlSelect.Append(@"UNION  ");
            sqlSelect.Append(@"SELECT e.customerid, ");
            sqlSelect.Append(@"       e.engagementid, ");
            sqlSelect.Append(@"       b.DESCRIPTION AS billingofficename, ");
            sqlSelect.Append(@"       br.DESCRIPTION AS billingroledescription, ");
            sqlSelect.Append(@"       c.DESCRIPTION AS currencydescription, ");
            // Role-based rates have no resource, so empty strings fill the resourcename and
            // alternateresource positions and NULL fills resourceid, keeping the column count and
            // order equal to the first half.
            sqlSelect.Append(@"       '', ");
            sqlSelect.Append(@"       '', ");
            // billingrateid sits in the rateid position. The list key therefore comes from
            // resourcerateid for first-half rows and from billingrateid for second-half rows.
            sqlSelect.Append(@"       e.billingrateid as rateid, ");
            sqlSelect.Append(@"       NULL,");
            sqlSelect.Append(@"       e.billingofficeid, ");
            sqlSelect.Append(@"       e.billingroleid, ");
            sqlSelect.Append(@"       e.standardrate, ");
            sqlSelect.Append(@"       e.discountpercentage, ");
            sqlSelect.Append(@"       e.negotiatedrate, ");
            sqlSelect.Append(@"       e.currency, ");
            sqlSelect.Append(@"       e.costrate, ");
            sqlSelect.Append(@"       e.costcurrency, ");
            sqlSelect.Append(@"       e.requestonly, ");
            // Here billingofficerateid comes from the rate row itself; the first half reads it
            // from the effective-dates table.
            sqlSelect.Append(@"       e.billingofficerateid, ");
            sqlSelect.Append(@"       e.otcostrate, ");
            sqlSelect.Append(@"       e.createdon, ");
            sqlSelect.Append(@"       e.createdby, ");
            sqlSelect.Append(@"       en.name engagementname, ");
            sqlSelect.Append(@"       en.alternatename engagementaltname, ");
            sqlSelect.Append(@"       cus.name customername, ");
            sqlSelect.Append(@"       cus.alternatename customeraltname, ");
            sqlSelect.Append(@"       isnull(cd.DESCRIPTION, '') costcurrencydesc, ");
            sqlSelect.Append(@"       isnull(r1.name, '') createdbyname, ");
            sqlSelect.Append(@"       isnull(r1.alternatename, '') createdbyaltname, isnull(e.updatedby, '00000000-0000-0000-0000-000000000000') updatedby, ");
            sqlSelect.Append(@"       e.updatedon, ");
            sqlSelect.Append(@"       isnull(r2.name, '') updatedbyname, ");
            sqlSelect.Append(@"       isnull(r2.alternatename, '') updatedbyaltname ");
            // Second half: rates defined per billing role for an engagement, with no
            // effective-dates join.
            sqlSelect.Append(@"FROM   engagementbillingrates e WITH (NOLOCK) ");
            // Unlike the first half, billingrole is an inner join here, so a role-based rate
            // without a matching role row is excluded. The rate filter again sits on this join's
            // ON clause.
            sqlSelect.Append(@"       INNER JOIN billingrole br WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.billingroleid = br.billingroleid ");
            if (!criteria.BillingRateId.Equals(Guid.Empty))
            {
                sqlSelect.Append(@"            AND e.billingrateid = @billingrateid ");
            }
            sqlSelect.Append(@"       INNER JOIN currencydescription c WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.currency = c.code ");
            sqlSelect.Append(@"       INNER JOIN engagement en WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.engagementid = en.engagementid ");
            sqlSelect.Append(@"       INNER JOIN customer cus WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON cus.customerid = en.customerid ");
            // In this half only the billing office and the lookups below are optional joins.
            sqlSelect.Append(@"       LEFT OUTER JOIN billingoffice b WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.billingofficeid = b.billingofficeid");
            sqlSelect.Append(@"       LEFT OUTER JOIN currencydescription cd WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON e.costcurrency = cd.code ");
            sqlSelect.Append(@"       LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON r1.resourceid = e.createdby ");
            sqlSelect.Append(@"       LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            sqlSelect.Append(@"         ON r2.resourceid = e.updatedby ");

            // Both halves need their own WHERE: they are separate SELECTs, and a filter on one
            // does not restrict the other.
            if (!criteria.EngagementId.Equals(Guid.Empty))
            {
                sqlSelect.Append(@" WHERE e.EngagementId = @EngagementId1  ");
            }

            // CPUtilities.GetSqlStringCommand wraps the finished text as a command for db; the
            // using block disposes the command when the read is done.
            using (DbCommand dbcmd = CPUtilities.GetSqlStringCommand(db, sqlSelect.ToString()))
            {
                //Depending on the parameter type, we must set the parameter value & the parameter type
                if (!criteria.BillingRateId.Equals(Guid.Empty))
                {
                    // The same id is bound twice because each half of the UNION refers to its own
                    // placeholder. The factory methods set at most one id, so the branch taken
                    // here matches the placeholders appended above. With both ids empty, no
                    // parameters are added and none are referenced.
                    db.AddInParameter(dbcmd, "@resourcerateid", DbType.Guid, criteria.BillingRateId);
                    db.AddInParameter(dbcmd, "@billingrateid", DbType.Guid, criteria.BillingRateId);
                }
                else if (!criteria.EngagementId.Equals(Guid.Empty))
                {
                    // Engagement filter: @EngagementId serves the first half and @EngagementId1
                    // the second.
                    db.AddInParameter(dbcmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                    db.AddInParameter(dbcmd, "@EngagementId1", DbType.Guid, criteria.EngagementId);
                }

                // CPSafeDataReader wraps the reader from ExecuteReader and provides the typed,
                // name-based getters used below.
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbcmd)))
                {
                    // The query has no ORDER BY, so list order is whatever order SQL Server
                    // returns the rows in.
                    while (dr.Read())
                    {
                        // Each row becomes one NameValuePair keyed by the rateid column, which is
                        // also read again as RateId, so the key always equals Result.RateId.
                        // Columns are found by name, so the aliases above must keep these names.
                        // The arguments are positional and must follow the Result constructor's
                        // parameter order exactly.
                        this.Add(new NameValuePair
                            (
                            dr.GetGuid("rateid"),
                            new Result(
                                dr.GetGuid("CustomerId"),
                                dr.GetString("AlternateResource"),
                                dr.GetGuid("BillingOfficeId"),
                                dr.GetString("BillingOfficeName"),
                                dr.GetGuid("BillingOfficeRateId"),
                                dr.GetString("BillingRoleDescription"),
                                dr.GetGuid("BillingRoleId"),
                                dr.GetString("CostCurrency"),
                                dr.GetDecimal("CostRate"),
                                dr.GetGuid("CreatedBy"),
                                dr.GetSmartDate("CreatedOn"),
                                dr.GetString("Currency"),
                                dr.GetString("CurrencyDescription"),
                                dr.GetDecimal("DiscountPercentage"),
                                dr.GetGuid("EngagementId"),
                                dr.GetDecimal("NegotiatedRate"),
                                dr.GetDecimal("OTCostRate"),
                                dr.GetGuid("RateId"),
                                dr.GetBoolean("RequestOnly"),
                                dr.GetGuid("ResourceId"),
                                dr.GetString("ResourceName"),
                                dr.GetDecimal("StandardRate"),
                                dr.GetString("EngagementName"),
                                dr.GetString("EngagementAltName"),
                                dr.GetString("CustomerName"),
                                dr.GetString("CustomerAltName"),
                                dr.GetString("CostCurrencyDesc"),
                                dr.GetString("CreatedByName"),
                                dr.GetString("CreatedByAltName"),
                                dr.GetGuid("UpdatedBy"),
                                dr.GetSmartDate("UpdatedOn"),
                                dr.GetString("UpdatedByName"),
                                dr.GetString("UpdatedByAltName")
                            )
                        ));
                    }
                }
            }
            // Relocks the list and resumes list-changed events only after every row has been
            // added, so bound consumers see the finished list rather than one event per row.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// One query row as a read-only CSLA object. Each property is registered with
        /// RegisterProperty, read through GetProperty, which applies CSLA's read authorization, and
        /// stored through a private setter that calls LoadProperty.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Business Object Properties and Methods

            /// <summary>
            /// Taken from the rate row's own customerid column in both halves, not from the
            /// customer join.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public Guid CustomerId
            {
                get { return GetProperty(CustomerIdProperty); }
                private set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public Guid EngagementId
            {
                get { return GetProperty(EngagementIdProperty); }
                private set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingOfficeNameProperty = RegisterProperty<string>(c => c.BillingOfficeName);
            public string BillingOfficeName
            {
                get { return GetProperty(BillingOfficeNameProperty); }
                private set { LoadProperty(BillingOfficeNameProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingRoleDescriptionProperty = RegisterProperty<string>(c => c.BillingRoleDescription);
            public string BillingRoleDescription
            {
                get { return GetProperty(BillingRoleDescriptionProperty); }
                private set { LoadProperty(BillingRoleDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<string> CurrencyDescriptionProperty = RegisterProperty<string>(c => c.CurrencyDescription);
            public string CurrencyDescription
            {
                get { return GetProperty(CurrencyDescriptionProperty); }
                private set { LoadProperty(CurrencyDescriptionProperty, value); }
            }

            /// <summary>
            /// Always an empty string for role-based rows, which have no resource.
            /// </summary>
            public static readonly PropertyInfo<string> ResourceNameProperty = RegisterProperty<string>(c => c.ResourceName);
            public string ResourceName
            {
                get { return GetProperty(ResourceNameProperty); }
                private set { LoadProperty(ResourceNameProperty, value); }
            }

            public static readonly PropertyInfo<string> AlternateResourceProperty = RegisterProperty<string>(c => c.AlternateResource);
            public string AlternateResource
            {
                get { return GetProperty(AlternateResourceProperty); }
                private set { LoadProperty(AlternateResourceProperty, value); }
            }

            /// <summary>
            /// Holds the same value as the list key: resourcerateid for resource rates,
            /// billingrateid for role-based rates.
            /// </summary>
            public static readonly PropertyInfo<Guid> RateIdProperty = RegisterProperty<Guid>(c => c.RateId);
            public Guid RateId
            {
                get { return GetProperty(RateIdProperty); }
                private set { LoadProperty(RateIdProperty, value); }
            }

            /// <summary>
            /// Filled only for resource rates; role-based rows supply NULL in this column, and the
            /// value seen then depends on how CPSafeDataReader.GetGuid reads NULL.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public Guid ResourceId
            {
                get { return GetProperty(ResourceIdProperty); }
                private set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            public Guid BillingOfficeId
            {
                get { return GetProperty(BillingOfficeIdProperty); }
                private set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingRoleIdProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
            public Guid BillingRoleId
            {
                get { return GetProperty(BillingRoleIdProperty); }
                private set { LoadProperty(BillingRoleIdProperty, value); }
            }

            /// <summary>
            /// Read from billingrateseffectivedates for resource rates and from the rate row itself
            /// for role-based rates.
            /// </summary>
            public static readonly PropertyInfo<Guid> BillingOfficeRateIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeRateId);
            public Guid BillingOfficeRateId
            {
                get { return GetProperty(BillingOfficeRateIdProperty); }
                private set { LoadProperty(BillingOfficeRateIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
            public Guid CreatedBy
            {
                get { return GetProperty(CreatedByProperty); }
                private set { LoadProperty(CreatedByProperty, value); }
            }

            /// <summary>
            /// SmartDate is CSLA's date wrapper, which can represent an empty date as well as a
            /// real one.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
            public SmartDate CreatedOn
            {
                get { return GetProperty(CreatedOnProperty); }
                private set { LoadProperty(CreatedOnProperty, value); }
            }

            public static readonly PropertyInfo<decimal> StandardRateProperty = RegisterProperty<decimal>(c => c.StandardRate);
            public decimal StandardRate
            {
                get { return GetProperty(StandardRateProperty); }
                private set { LoadProperty(StandardRateProperty, value); }
            }

            /// <summary>
            /// StandardRate, DiscountPercentage and NegotiatedRate are copied from their columns as
            /// stored; this code derives none of them from the others.
            /// </summary>
            public static readonly PropertyInfo<decimal> DiscountPercentageProperty = RegisterProperty<decimal>(c => c.DiscountPercentage);
            public decimal DiscountPercentage
            {
                get { return GetProperty(DiscountPercentageProperty); }
                private set { LoadProperty(DiscountPercentageProperty, value); }
            }

            public static readonly PropertyInfo<decimal> NegotiatedRateProperty = RegisterProperty<decimal>(c => c.NegotiatedRate);
            public decimal NegotiatedRate
            {
                get { return GetProperty(NegotiatedRateProperty); }
                private set { LoadProperty(NegotiatedRateProperty, value); }
            }

            public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(c => c.Currency);
            public string Currency
            {
                get { return GetProperty(CurrencyProperty); }
                private set { LoadProperty(CurrencyProperty, value); }
            }

            public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(c => c.CostRate);
            public decimal CostRate
            {
                get { return GetProperty(CostRateProperty); }
                private set { LoadProperty(CostRateProperty, value); }
            }

            public static readonly PropertyInfo<string> CostCurrencyProperty = RegisterProperty<string>(c => c.CostCurrency);
            public string CostCurrency
            {
                get { return GetProperty(CostCurrencyProperty); }
                private set { LoadProperty(CostCurrencyProperty, value); }
            }

            /// <summary>
            /// Copied from the requestonly column of either rate table.
            /// </summary>
            public static readonly PropertyInfo<bool> RequestOnlyProperty = RegisterProperty<bool>(c => c.RequestOnly);
            public bool RequestOnly
            {
                get { return GetProperty(RequestOnlyProperty); }
                private set { LoadProperty(RequestOnlyProperty, value); }
            }

            public static readonly PropertyInfo<decimal> OTCostRateProperty = RegisterProperty<decimal>(c => c.OTCostRate);
            public decimal OTCostRate
            {
                get { return GetProperty(OTCostRateProperty); }
                private set { LoadProperty(OTCostRateProperty, value); }
            }

            /// <summary>
            /// Never null coming from the query, because the SELECT replaces a null updatedby with
            /// a fixed GUID literal.
            /// </summary>
            public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(c => c.UpdatedBy);
            public Guid UpdatedBy
            {
                get { return GetProperty(UpdatedByProperty); }
                private set { LoadProperty(UpdatedByProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(c => c.UpdatedOn);
            public SmartDate UpdatedOn
            {
                get { return GetProperty(UpdatedOnProperty); }
                private set { LoadProperty(UpdatedOnProperty, value); }
            }

            /// <summary>
            /// Engagement and customer names come from inner joins, so every loaded row has a
            /// matching engagement and customer record.
            /// </summary>
            public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);
            public string EngagementName
            {
                get { return GetProperty(EngagementNameProperty); }
                private set { LoadProperty(EngagementNameProperty, value); }
            }

            public static readonly PropertyInfo<string> EngagementAltNameProperty = RegisterProperty<string>(c => c.EngagementAltName);
            public string EngagementAltName
            {
                get { return GetProperty(EngagementAltNameProperty); }
                private set { LoadProperty(EngagementAltNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
            public string CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CustomerAltNameProperty = RegisterProperty<string>(c => c.CustomerAltName);
            public string CustomerAltName
            {
                get { return GetProperty(CustomerAltNameProperty); }
                private set { LoadProperty(CustomerAltNameProperty, value); }
            }

            /// <summary>
            /// Along with the creator and updater names below, this comes from a left join wrapped
            /// in isnull, so it is an empty string rather than null when no match exists.
            /// </summary>
            public static readonly PropertyInfo<string> CostCurrencyDescProperty = RegisterProperty<string>(c => c.CostCurrencyDesc);
            public string CostCurrencyDesc
            {
                get { return GetProperty(CostCurrencyDescProperty); }
                private set { LoadProperty(CostCurrencyDescProperty, value); }
            }

            public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(c => c.CreatedByName);
            public string CreatedByName
            {
                get { return GetProperty(CreatedByNameProperty); }
                private set { LoadProperty(CreatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CreatedByAltNameProperty = RegisterProperty<string>(c => c.CreatedByAltName);
            public string CreatedByAltName
            {
                get { return GetProperty(CreatedByAltNameProperty); }
                private set { LoadProperty(CreatedByAltNameProperty, value); }
            }

            public static readonly PropertyInfo<string> UpdatedByNameProperty = RegisterProperty<string>(c => c.UpdatedByName);
            public string UpdatedByName
            {
                get { return GetProperty(UpdatedByNameProperty); }
                private set { LoadProperty(UpdatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<string> UpdatedByAltNameProperty = RegisterProperty<string>(c => c.UpdatedByAltName);
            public string UpdatedByAltName
            {
                get { return GetProperty(UpdatedByAltNameProperty); }
                private set { LoadProperty(UpdatedByAltNameProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its registered default; DataPortal_Fetch uses the full
            /// constructor instead.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Sets every property from the values DataPortal_Fetch reads. Many neighbouring
            /// parameters share a type (strings, Guids, decimals), so two swapped arguments at the
            /// call site still compile; callers must keep this exact order.
            /// </summary>
            public Result(Guid customerId, string alternateResource, Guid billingOfficeId, string billingOfficeName, Guid billingOfficeRateId,
                            string billingRoleDescription, Guid billingRoleId, string costCurrency, decimal costRate, Guid createdBy,
                            SmartDate createdOn, string currency, string currencyDescription, decimal discountPercentage, Guid engagementId,
                            decimal negotiatedRate, decimal otCostRate, Guid rateId, bool requestOnly, Guid resourceId, string resourceName,
                            decimal standardRate, string engagementname,  string engagementaltname, string customername, string customeraltname,
                            string costcurrencydesc, string createdbyname, string createdbyaltname, 
                            Guid updatedby, SmartDate updatedon, string updatedbyname, string updatedbyaltname)
            {
                CustomerId = customerId;
                AlternateResource = alternateResource;
                BillingOfficeId =billingOfficeId;
                BillingOfficeName = billingOfficeName;
                BillingOfficeRateId = billingOfficeRateId;
                BillingRoleDescription = billingRoleDescription;
                BillingRoleId = billingRoleId;
                CostCurrency = costCurrency;
                CostRate = costRate;
                CreatedBy = createdBy;
                CreatedOn = createdOn;
                Currency = currency;
                CurrencyDescription = currencyDescription;
                DiscountPercentage = discountPercentage;
                EngagementId = engagementId;
                NegotiatedRate = negotiatedRate;
                OTCostRate = otCostRate;
                RateId = rateId;
                RequestOnly = requestOnly;
                ResourceId = resourceId;
                ResourceName = resourceName;
                StandardRate = standardRate;
                EngagementName = engagementname;
                EngagementAltName = engagementaltname;
                CustomerName = customername;
                CustomerAltName = customeraltname;
                CostCurrencyDesc = costcurrencydesc;
                CreatedByName = createdbyname;
                CreatedByAltName = createdbyaltname;
                UpdatedBy = updatedby;
                UpdatedOn = updatedon;
                UpdatedByName = updatedbyname;
                UpdatedByAltName = updatedbyaltname;
            }            

            #endregion

        }
    }
}

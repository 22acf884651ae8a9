/*
 * Loads the service rows of one opportunity into a read-only keyed list, optionally capped to a
 * maximum count; the keys are service ids and the values are Result row objects. GetList wraps the
 * opportunity id and the cap in CriteriaGetServices and passes them to the CSLA data portal, which
 * runs DataPortal_Fetch with that criteria. The fetch builds one SQL statement joining the service
 * rows to their opportunity and lookup tables. It reads each row through CPSafeDataReader and adds
 * one pair per row. The list is unlocked and its change events are silenced only while that load
 * runs.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using System.ComponentModel;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared.NameValueLists;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>Name Value List for Opportunity Services</summary>
    [Serializable]
    public class OpportunityServicesNameValueList : CPNameValueListBase<Guid, OpportunityServicesNameValueList.Result>
    {
        /// <summary>
        /// Get the name value list
        /// </summary>
        /// <param name="opportunityId">opportunityId</param>
        /// <param name="maxRecords">maxRecords</param>
        public static OpportunityServicesNameValueList GetList(Guid opportunityId, short maxRecords)
        {
            // The short cap is widened to int inside the criteria; a cap of zero or less means no
            // limit, because that is how DataPortal_Fetch treats it.
            return DataPortal.Fetch<OpportunityServicesNameValueList>(new CriteriaGetServices(opportunityId, maxRecords));
        }

        /// <summary>
        /// Get the services of an opportunity
        /// </summary>
        /// <param name="criteria">Criteria</param>
        protected void DataPortal_Fetch(CriteriaGetServices criteria)
        {
            // The list is read-only outside loading, so it is unlocked here to allow Add; change
            // notifications are turned off so the load does not raise one event per added row.
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            // The same database object is used to build the parameters and to run the command
            // below.
            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // The TOP clause and its parameter are governed by the same MaxRecords > 0 test, so
            // the parameter is added only when the SQL refers to it. For example, a cap of 10
            // returns the first 10 services in StartDate order, while 0 or -1 returns every
            // service of the opportunity.
            if (criteria.MaxRecords > 0)
            {
                sql.Append(string.Format("SELECT top (@MaxRecords) os.ServicesId, "));
            }
            else
            {
                sql.Append(string.Format("SELECT os.ServicesId, "));
            }
            // The column aliases here are the names the reader looks up below, so renaming an
            // alias means renaming the matching GetString or GetGuid call.
            sql.Append(string.Format("os.OpportunityId, o.FullName AS OpportunityName, os.CustomerId, c.Name AS CustomerName, c.AlternateName AS CustomerAlternateName, "));
            sql.Append(string.Format("os.BillingRoleId, br.Description AS BillingRoleDescription, os.FunctionId, "));
            sql.Append(string.Format("fd.Description AS FunctionDescription, os.ResourceId, r.Name AS ResourceName, "));
            sql.Append(string.Format("r.AlternateName AS ResourceAlternateName, os.EstimatedTime, os.ServiceTotal "));
            // The NOLOCK hints read without taking shared locks, so the rows can include changes
            // that are not yet committed.
            sql.Append(string.Format(" FROM OpportunityServices os WITH (NOLOCK) "));
            // The inner join drops service rows that have no matching opportunity. The left joins
            // below keep a service row even when its billing role, function, resource or customer
            // has no match; those looked-up columns then come back NULL, and CPSafeDataReader
            // decides the value stored for them.
            sql.Append(string.Format(" INNER JOIN Opportunity o WITH (NOLOCK) ON os.OpportunityId = o.OpportunityId "));
            sql.Append(string.Format("LEFT JOIN BillingRole br WITH (NOLOCK) ON os.BillingRoleId = br.BillingRoleId "));
            sql.Append(string.Format("LEFT JOIN FunctionDescription fd WITH (NOLOCK) ON os.FunctionId = fd.FunctionId  "));
            sql.Append(string.Format("LEFT JOIN Resources r WITH (NOLOCK) ON os.ResourceId = r.ResourceId "));
            sql.Append(string.Format("LEFT JOIN Customer c WITH (NOLOCK) ON os.CustomerId = c.CustomerId "));
            // Only the opportunity id filters rows. Ordering by StartDate decides which rows a TOP
            // cap keeps, even though StartDate is not returned.
            sql.Append(string.Format("WHERE os.OpportunityId = @OpportunityId ORDER BY os.StartDate"));

            // The SQL is sent as text, and values reach it only through the @MaxRecords and
            // @OpportunityId parameters added below.
            using (var command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                if (criteria.MaxRecords > 0)
                {
                    // DbType.Int32 matches the int MaxRecords property that holds the widened cap.
                    db.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }
                // An opportunity id with no service rows produces an empty list rather than an
                // error.
                db.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);

                // The using blocks dispose the reader and the command once reading ends, including
                // when reading throws.
                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // Each Read advances one row; an empty result skips the loop and leaves the
                    // list empty.
                    while (dataReader.Read())
                    {
                        // ServicesId is read twice, once as the pair key and once inside the
                        // Result, so a lookup by key returns the whole row. The arguments follow
                        // the Result constructor order, where FunctionId comes before
                        // BillingRoleId, and the BillingRoleDescription column fills
                        // BillingRoleName.
                        this.Add(new NameValuePair(dataReader.GetGuid("ServicesId"), new Result
                            (
                                dataReader.GetGuid("ServicesId"),
                                dataReader.GetGuid("OpportunityId"),
                                dataReader.GetString("OpportunityName"),
                                dataReader.GetGuid("CustomerId"),
                                dataReader.GetString("CustomerName"),
                                dataReader.GetString("CustomerAlternateName"),
                                dataReader.GetGuid("FunctionId"),
                                dataReader.GetString("FunctionDescription"),
                                dataReader.GetGuid("BillingRoleId"),
                                dataReader.GetString("BillingRoleDescription"),
                                dataReader.GetGuid("ResourceId"),
                                dataReader.GetString("ResourceName"),
                                dataReader.GetString("ResourceAlternateName"),
                                dataReader.GetDecimal("EstimatedTime"),
                                dataReader.GetDecimal("ServiceTotal")
                            )
                        ));
                    }
                }
            }

            // Restores the read-only state and the notifications, in reverse of the order they
            // were changed at the start.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #region CriteriaBase

        /// <summary>
        /// Carries the opportunity id and record cap to DataPortal_Fetch; it is serializable so the
        /// data portal can move it between client and server.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetServices : CPCriteriaBase<CriteriaGetServices>
        {
            /// <summary>
            /// The registered property name comes from the lambda. ReadProperty and LoadProperty
            /// below read and store the value directly, without authorization or rule checks.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            /// <summary> Gets or sets the OpportunityId </summary>
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary> Gets or sets the MaxRecords </summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            /// <summary>
            /// Gives the framework a parameterless way to create the criteria.
            /// </summary>
            internal CriteriaGetServices()
            {
                /* Default initialization */
            }

            internal CriteriaGetServices(Guid opportunityId, short maxRecords)
            {
                OpportunityId = opportunityId;
                // A short always fits in int, so the widening loses nothing; negative caps are
                // kept as given and mean no limit in the fetch.
                MaxRecords = maxRecords;
            }
        }

        #endregion

        #region Result

        /// <summary>
        /// One row of the services query; the id and name setters are private and are called only
        /// from the constructor.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// Each static PropertyInfo registers one field's metadata with CSLA once per type.
            /// </summary>
            public static readonly PropertyInfo<Guid> ServicesIdProperty = RegisterProperty<Guid>(c => c.ServicesId);
            /// <summary> Gets or sets the ServicesId </summary>          
            public Guid ServicesId
            {
                // GetProperty applies CSLA read authorization before returning the value.
                get { return GetProperty(ServicesIdProperty); }
                private set { LoadProperty(ServicesIdProperty, value); }
            }

            /// <summary>
            /// The field is named OpportunityProperty but registers OpportunityId, because the name
            /// comes from the lambda; CustomerProperty, BillingRoleProperty, FunctionProperty and
            /// ResourceProperty follow the same pattern.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            /// <summary> Gets or sets the OpportunityId </summary>
            public Guid OpportunityId
            {
                get { return GetProperty(OpportunityProperty); }
                private set { LoadProperty(OpportunityProperty, value); }
            }

            public static readonly PropertyInfo<String> OpportunityNameProperty = RegisterProperty<String>(c => c.OpportunityName);
            /// <summary> Gets or sets the OpportunityName </summary>
            public String OpportunityName
            {
                get { return GetProperty(OpportunityNameProperty); }
                private set { LoadProperty(OpportunityNameProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CustomerProperty = RegisterProperty<Guid>(c => c.CustomerId);
            /// <summary> Gets or sets the CustomerId </summary>
            public Guid CustomerId
            {
                get { return GetProperty(CustomerProperty); }
                private set { LoadProperty(CustomerProperty, value); }
            }

            public static readonly PropertyInfo<String> CustomerNameProperty = RegisterProperty<String>(c => c.CustomerName);
            /// <summary> Gets or sets the CustomerName </summary>
            public String CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<String> CustomerAlternateNameProperty = RegisterProperty<String>(c => c.CustomerAlternateName);
            /// <summary> Gets or sets the CustomerAlternateName </summary>
            public String CustomerAlternateName
            {
                get { return GetProperty(CustomerAlternateNameProperty); }
                private set { LoadProperty(CustomerAlternateNameProperty, value); }
            }

            public static readonly PropertyInfo<Guid> BillingRoleProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
            /// <summary> Gets or sets the BillingRoleId </summary>           
            public Guid BillingRoleId
            {
                get { return GetProperty(BillingRoleProperty); }
                private set { LoadProperty(BillingRoleProperty, value); }
            }

            /// <summary>
            /// BillingRoleName is filled from the query's BillingRoleDescription column.
            /// </summary>
            public static readonly PropertyInfo<String> BillingRoleNameProperty = RegisterProperty<String>(c => c.BillingRoleName);
            /// <summary> Gets or sets the BillingRoleName </summary>           
            public String BillingRoleName
            {
                get { return GetProperty(BillingRoleNameProperty); }
                private set { LoadProperty(BillingRoleNameProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FunctionProperty = RegisterProperty<Guid>(c => c.FunctionId);
            /// <summary> Gets or sets the FunctionId </summary>            
            public Guid FunctionId
            {
                get { return GetProperty(FunctionProperty); }
                private set { LoadProperty(FunctionProperty, value); }
            }

            public static readonly PropertyInfo<String> FunctionDescriptionProperty = RegisterProperty<String>(c => c.FunctionDescription);
            /// <summary> Gets or sets the FunctionDescription </summary>           
            public String FunctionDescription
            {
                get { return GetProperty(FunctionDescriptionProperty); }
                private set { LoadProperty(FunctionDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceProperty = RegisterProperty<Guid>(c => c.ResourceId);
            /// <summary> Gets or sets the ResourceId </summary>           
            public Guid ResourceId
            {
                get { return GetProperty(ResourceProperty); }
                private set { LoadProperty(ResourceProperty, value); }
            }

            public static readonly PropertyInfo<String> ResourceNameProperty = RegisterProperty<String>(c => c.ResourceName);
            /// <summary> Gets or sets the ResourceName </summary>            
            public String ResourceName
            {
                get { return GetProperty(ResourceNameProperty); }
                private set { LoadProperty(ResourceNameProperty, value); }
            }

            public static readonly PropertyInfo<String> ResourceAlternateNameProperty = RegisterProperty<String>(c => c.ResourceAlternateName);
            /// <summary> Gets or sets the ResourceAlternateName </summary>           
            public String ResourceAlternateName
            {
                get { return GetProperty(ResourceAlternateNameProperty); }
                private set { LoadProperty(ResourceAlternateNameProperty, value); }
            }

            public static readonly PropertyInfo<Decimal> EstimatedTimeProperty = RegisterProperty<Decimal>(c => c.EstimatedTime);
            /// <summary> Gets or sets the EstimatedTime </summary>
            public Decimal EstimatedTime
            {
                // Unlike the id and name properties, these two decimal properties read through
                // ReadProperty, which skips the read authorization check, and they have public
                // setters.
                get { return ReadProperty(EstimatedTimeProperty); }
                set { LoadProperty(EstimatedTimeProperty, value); }
            }

            public static readonly PropertyInfo<Decimal> ServiceTotalProperty = RegisterProperty<Decimal>(c => c.ServiceTotal);
            /// <summary> Gets or sets the ServiceTotal </summary>
            public Decimal ServiceTotal
            {
                get { return ReadProperty(ServiceTotalProperty); }
                set { LoadProperty(ServiceTotalProperty, value); }
            }

            /// <summary>
            /// Gives the framework a parameterless way to create a row; its values stay at their
            /// defaults.
            /// </summary>
            public Result()
            {
                /* Default initialization */
            }

            /// <summary>
            /// Stores each argument through the private setters with LoadProperty, so no business
            /// rules run. The parameter order, with function before billing role, must match the
            /// call in DataPortal_Fetch, because adjacent arguments share the Guid or String type
            /// and a swap would still compile.
            /// </summary>
            public Result
                (
                    Guid servicesId,
                    Guid opportunityId,
                    String opportunityName,
                    Guid customerId,
                    String customerName,
                    String customerAlternateName,
                    Guid functionId,
                    String functionDescription,
                    Guid billingRoleId,
                    String billingRoleName,
                    Guid resourceId,
                    String resourceName,
                    String resourceAlternateName,
                    Decimal estimatedTime,
                    Decimal serviceTotal
                )
            {
                ServicesId = servicesId;
                OpportunityId = opportunityId;
                OpportunityName = opportunityName;
                CustomerId = customerId;
                CustomerName = customerName;
                CustomerAlternateName = customerAlternateName;
                FunctionId = functionId;
                FunctionDescription = functionDescription;
                BillingRoleId = billingRoleId;
                BillingRoleName = billingRoleName;
                ResourceId = resourceId;
                ResourceName = resourceName;
                ResourceAlternateName = resourceAlternateName;
                EstimatedTime = estimatedTime;
                ServiceTotal = serviceTotal;
            }
        }


        #endregion
    }
}

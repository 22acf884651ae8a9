/*
 * Lists the customers that the database table-valued function FT_PortfolioCriteria_GetCustomers
 * returns for one resource, as a read-only keyed list of customer id to Result. GetList wraps the
 * resource id in a SingleCriteria, and the CSLA data portal passes it to DataPortal_Fetch. The
 * fetch runs the function, sorts the rows by Name and adds one pair per row.
 */
using System;
using System.Data.Common;
using System.Text;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name Value List for PortfolioItemCriteriaCustomers
    /// </summary>
    [Serializable]
    public class PortfolioItemCriteriaCustomersNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaCustomersNameValueList.Result>
    {

        /// <summary>
        /// Get the name value list
        /// </summary>
        /// <param name="resourceId">resourceId</param>
        public static PortfolioItemCriteriaCustomersNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<PortfolioItemCriteriaCustomersNameValueList>(new SingleCriteria<Guid>(resourceId));
        }

        /// <summary>
        /// Gets the names and keys
        /// </summary>
        /// <param name="criteria">Criteria</param>
        protected void DataPortal_Fetch(SingleCriteria<Guid> criteria)
        {
            // The list stays read-only outside this method; it is unlocked and its events silenced
            // only while rows are added.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder(512);
            // SELECT * takes whatever columns the function returns; the loop below needs at least
            // CustomerId and Name among them, and ORDER BY Name sets the list order.
            sql.Append(@"SELECT * FROM [dbo].[FT_PortfolioCriteria_GetCustomers](@ResourceId) ORDER BY Name");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // criteria.Value is the resource id passed to GetList, and it reaches the function
                // only as this parameter.
                db.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, criteria.Value);

                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        // CustomerId is used both as the pair key and inside the Result, so a
                        // lookup by key returns the whole row.
                        Add(new NameValuePair(dataReader.GetGuid("CustomerId"), new Result(
                            dataReader.GetGuid("CustomerId"),
                            dataReader.GetString("Name")
                        )));
                    }
                }
            }

            // Relocks the list and turns notifications back on once every row has been added.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #region Result
        /// <summary> Represents a row of results </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            /// <summary>
            /// The registered name comes from the lambda. GetProperty applies CSLA read
            /// authorization, while LoadProperty in the private setter stores the value without
            /// rule checks.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            /// <summary> Gets or sets the CustomerId </summary>
            public Guid CustomerId
            {
                get { return GetProperty(CustomerIdProperty); }
                private set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<String> NameProperty = RegisterProperty<String>(c => c.Name);
            /// <summary> Gets or sets the Name </summary>
            public String Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public Result()
            {
                /* Default initialization */
            }

            /// <summary>
            /// Only this constructor sets the values, through the private setters; the
            /// parameterless one leaves them at their defaults.
            /// </summary>
            public Result(Guid customerId, string nameField)
            {
                CustomerId = customerId;
                Name = nameField;
            }
        }
        #endregion
    }
}

/*
 * Builds a read-only list of revenue methods for a caller-supplied context string, keyed by the
 * integer RevenueMethod column with Description as the value. The factory wraps that string in
 * CriteriaGetRevenueMethod, and the data portal routes it to the matching DataPortal_Fetch. That
 * fetch appends a WHERE clause only for two recognised contexts, then reads rows in description
 * order. It suspends change events and lifts the read-only flag while adding, and restores both at
 * the end.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Logging;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class RevenueMethodsNameValueList : CPNameValueListBase<Int32, string>
    {
        #region Constructor
        public RevenueMethodsNameValueList()
            : base()
        {
            //blank constructor
        }
        #endregion

        #region Factory Methods

        public static RevenueMethodsNameValueList GetRevenueMethods(string from)
        {
            // The context string travels through the data portal inside the criteria object, which
            // picks the DataPortal_Fetch overload taking CriteriaGetRevenueMethod.
            return DataPortal.Fetch<RevenueMethodsNameValueList>(new CriteriaGetRevenueMethod(from));
        }

       
        #endregion

        #region Fetch Methods
       /// <summary>
       /// Serializable criteria carrying the context string; its property is read and loaded
       /// through CSLA's ReadProperty and LoadProperty.
       /// </summary>
       [Serializable()]
        protected internal class CriteriaGetRevenueMethod : CPCriteriaBase<CriteriaGetRevenueMethod>
        {
            public static readonly PropertyInfo<string> FromProperty = RegisterProperty<string>(c => c.From);
            internal string From
            {
                get { return ReadProperty(FromProperty); }
                set { LoadProperty(FromProperty, value); }
            }
            internal CriteriaGetRevenueMethod() 
            {
            }
            internal CriteriaGetRevenueMethod(string from)
            {
                this.From = from;
            }
        }

        protected void DataPortal_Fetch(CriteriaGetRevenueMethod criteria)
        {
            base.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();
        
            StringBuilder commandText = new StringBuilder();
       
            commandText.Append("SELECT RevenueMethod, Description ");
            commandText.Append("FROM  RevenueMethod WITH (NOLOCK) ");

            // The comparison ignores case through ToUpper, so "EngagementProduct" and
            // "ENGAGEMENTPRODUCT" both keep only codes 2, 3 and 4. "EngagementFixedFee" keeps
            // codes 1, 2, 3, 4 and 6.
            if (criteria.From.ToUpper() == "ENGAGEMENTPRODUCT")
            {
                commandText.Append("WHERE RevenueMethod in ( '2','3','4')  ");
            }
            else if (criteria.From.ToUpper() == "ENGAGEMENTFIXEDFEE")
            {
                commandText.Append("WHERE RevenueMethod in ('1', '2','3','4','6')  ");
            }
            // Any other context adds no WHERE clause, so every row of the table is returned.
            commandText.Append("ORDER BY Description ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {



                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetInt32("RevenueMethod"), reader.GetString("Description")));
                    }
                }
            }
            this.IsReadOnly = true;
            base.RaiseListChangedEvents = true;
        }
        #endregion
    }
}

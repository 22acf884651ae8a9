/*
 * Loads every project status not flagged deleted into a read-only list keyed by its string code,
 * sorted by description. GetList passes no criteria, so the data portal calls the parameterless
 * DataPortal_Fetch, which reads code and description pairs and adds each as a Result under its
 * code.
 */
using System;
using System.Text;
using Albezo.CommonServices.BO;
using Csla;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class PortfolioItemCriteriaProjectStatusNameValueList : CPNameValueListBase<string, PortfolioItemCriteriaProjectStatusNameValueList.Result>
    {
        public static PortfolioItemCriteriaProjectStatusNameValueList GetList()
        {
            // With no criteria the portal matches the parameterless DataPortal_Fetch below; the
            // list is the same for every caller.
            return DataPortal.Fetch<PortfolioItemCriteriaProjectStatusNameValueList>();
        }

        #region Data Access
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            // Add is refused while the CSLA list is read-only, so it is opened only for the load
            // loop.
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder(512);
            sql.AppendLine("SELECT DISTINCT code, ");
            sql.AppendLine("                DESCRIPTION ");
            // NOLOCK reads without taking shared locks, so rows from uncommitted transactions can
            // appear in the list.
            sql.AppendLine("FROM   projectstatus WITH (NOLOCK) ");
            sql.AppendLine("WHERE  deleted = 0 ");
            sql.AppendLine("ORDER  BY DESCRIPTION ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Unlike the other criteria lists here, the key is a string code read with
                        // GetString, not a Guid.
                        this.Add(new NameValuePair(dr.GetString("Code"),
                            new Result(dr.GetString("Code"), dr.GetString("Description"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// One status row; Code and Description are set once through the constructor and exposed
        /// read-only.
        /// </summary>
        [Serializable]public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public string Code
            {
                get { return GetProperty(CodeProperty); }
                private set { LoadProperty(CodeProperty, value); }
            }

            public string Description
            {
                get { return GetProperty(DescriptionProperty); }
                private set { LoadProperty(DescriptionProperty, value); }
            }
            #endregion

            #region Constructors
            public Result()
            { }

            public Result(string code, string description)
            {
                Code = code;
                Description = description;
            }
            #endregion

            #region Business Methods
            public static readonly PropertyInfo<string> CodeProperty = RegisterProperty<string>(c => c.Code);
            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            #endregion
        }
    
    }
}

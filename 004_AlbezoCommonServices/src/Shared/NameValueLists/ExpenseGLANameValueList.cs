using System;
using System.Data.Common;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// This is only for the Expense Report/Change History screen.  It is needed 
    /// for the "Change History" feature (not the Expense Report History).  This returns the NameValueList of 
    /// GLA Centers Descriptions(Alt name).  It is used to convert the Id's in the change history datasets to be
    /// readable values.
    /// </summary>
    /// <remarks>This List is only for Change History</remarks>
    [Serializable]
    public class ExpenseGLANameValueList : CPNameValueListBase<string, string>
    {
        #region Factory Methods

        public static ExpenseGLANameValueList GetList()
        {
            // The parameterless fetch loads every GLA center, with no filter or criteria.
            return DataPortal.Fetch<ExpenseGLANameValueList>();
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Codes become the keys, so the table's codes are expected to be unique for lookups by
        /// code to be unambiguous.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            Database _db = CPUtilities.CreateDatabase();

            StringBuilder statement = new StringBuilder();
            // NOLOCK lets the read skip locks, so it can see uncommitted rows, which is acceptable
            // for a display-only lookup.
            statement.Append("select Code, Description from ExpenseGLACenter WITH (NOLOCK) ");              

            using (DbCommand command = CPUtilities.GetSqlStringCommand(_db, statement.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetString("Code"),
                            dr.GetString("Description")));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion
    }
}

/*
 * Loads a read-only list of report criteria operand codes with display descriptions, using a
 * localized lookup when an operand has a PCID. The factory takes no criteria, so the data portal
 * calls the parameterless DataPortal_Fetch. That method needs "Language" and "CompanyProfile" in
 * the global context and adds one pair per row in description order.
 */
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [System.Serializable]
    public class CriteriaOperandNameValueList : CPNameValueListBase<string, string>
    {
        #region " Enums "

        #endregion

        #region " Properties "

        #endregion

        #region " Factory Methods "
        public static CriteriaOperandNameValueList GetOperand()
        {
            return DataPortal.Fetch<CriteriaOperandNameValueList>();
        }
        #endregion

        #region " Data Access "

        protected void DataPortal_Fetch()
        {
            // Notifications off and list unlocked while rows are added; both are restored at the
            // end.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase myDb = CPUtilities.CreateDatabase();
            System.Text.StringBuilder myQueryStr = new System.Text.StringBuilder(512);

            // Rows with a null PCID show the stored Description; the rest are looked up by
            // language, PCID and the ITD flag. DISTINCT covers code and description together, so a
            // code repeats only if it yields more than one description.
            myQueryStr.Append("SELECT DISTINCT RC.Code, CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetStringLookUp(@Lang, RC.PCID, @ITDFlag) END AS Description ");
            myQueryStr.Append("FROM ReportCriteriaOperand RC  WITH (NOLOCK) ");
            myQueryStr.Append("ORDER BY Description ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(myDb, myQueryStr.ToString()))
            {
                myDb.AddInParameter(dbCommand, "@lang", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());
                // The flag is true only when the profile text equals "ITD" exactly, with case
                // counted.
                myDb.AddInParameter(dbCommand, "@ITDFlag", System.Data.DbType.Boolean, (Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString() == "ITD"));
                using (CPSafeDataReader dr = new CPSafeDataReader(myDb.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // Code becomes the key and the resolved description the value.
                        this.Add(new NameValueListBase<string, string>.NameValuePair(dr.GetString("Code").ToString(), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}

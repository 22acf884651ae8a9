/*
 * Looks up opportunity probability values that match a caller-supplied LIKE pattern and returns
 * them as a read-only list. Each entry is keyed by the short value, with its decimal text as the
 * display value. The static factory wraps the pattern and row limit in a criteria object. The CSLA
 * data portal routes that object to the matching DataPortal_Fetch, which runs one query and fills
 * the list while it is temporarily writable.
 */
using System;
using System.Text;
using System.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Logging;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class OpportunityProbabilityNameValueList : CPNameValueListBase<short, string>
    {
        #region Factory Methods
        /// <summary>
        /// searchString is used as given, with '|' as the escape character. MaxRecords 5 returns up
        /// to 6 values, so a result longer than MaxRecords shows more matches exist.
        /// </summary>
        public static OpportunityProbabilityNameValueList GetProbabilityByInputLetter(string searchString, int maxRecords)
        {
            CriteriaGetProbabilityByInputLetter criteria = new CriteriaGetProbabilityByInputLetter(searchString, maxRecords);
            return DataPortal.Fetch<OpportunityProbabilityNameValueList>(criteria);
        }

        #endregion

        #region Data Access

        #region queries added for opportunity probability
        /// <summary>
        /// Called on the Data Portal to retrieve the probability list
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetProbabilityByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();

            // Probability is numeric, so LIKE compares it through its text form: the pattern '5%'
            // matches 5 and 50 but not 15.
            sb.Append("SELECT TOP (@MaxRecords + 1) Probability ");
            sb.Append("FROM        OpportunityProbability WITH (NOLOCK) ");
            sb.Append("WHERE       Probability LIKE @SearchString ESCAPE '|' ");
            sb.Append("ORDER BY    Probability ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Key and display text come from the same column, so the value 25 becomes
                        // key 25 with text "25".
                        this.Add(new NameValuePair(dr.GetInt16("Probability"), dr.GetInt16("Probability").ToString()));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion
        #endregion

        #region Criteria

        /// <summary>
        /// Serializable so it can cross the data portal; its type selects the fetch overload above.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProbabilityByInputLetter : CPCriteriaBase<CriteriaGetProbabilityByInputLetter>
        {
            #region Properties

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Factory Methods
            internal CriteriaGetProbabilityByInputLetter() { }

            internal CriteriaGetProbabilityByInputLetter(string searchString, int maxRecords)
            {
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
            #endregion
        }
        #endregion
    }
}

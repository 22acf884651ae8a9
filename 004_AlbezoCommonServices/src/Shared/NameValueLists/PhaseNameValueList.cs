using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Provides a NameValueList of task phases where the
    /// value is the phase id and the name is the phase description
    /// </summary>
    [Serializable]
    public class PhaseNameValueList : CPNameValueListBase<System.Guid, System.String>
    {
        /// <summary>
        /// Cached like the invoice lookup list. Every caller shares the same read-only instance
        /// until the cache drops it.
        /// </summary>
        public static PhaseNameValueList GetTaskPhases()
        {
            var itemList = MemCache<PhaseNameValueList>.CacheGet(CacheKeys.PhaseNameValueList);
            if (itemList == null)
            {
                itemList = DataPortal.Fetch<PhaseNameValueList>();
                itemList.CachePut(CacheKeys.PhaseNameValueList);
            }

            return itemList;
        }

        /// <summary>
        /// Not cached, because results vary with the search text and limit.
        /// </summary>
        public static PhaseNameValueList GetTaskPhasesByInputLetter(string searchString, int maxRecords)
        {
            var criteria = new CriteriaGetTaskPhasesByInputLetter(searchString, maxRecords);

            return DataPortal.Fetch<PhaseNameValueList>(criteria);
        }

        #region Data Access

        /// <summary>
        /// Class which provides behavior for CriteriaGetTaskPhasesByInputLetter.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetTaskPhasesByInputLetter : CPCriteriaBase<CriteriaGetTaskPhasesByInputLetter>
        {
            #region Business Methods.

            /// <summary>
            /// Gets or sets the SearchString value
            /// </summary>
            internal string SearchString
            {
                get { return this.ReadProperty(SearchStringProperty); }
                set { this.LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Gets or sets the MaxRecords value
            /// </summary>
            internal int MaxRecords
            {
                get { return this.ReadProperty(MaxRecordsProperty); }
                set { this.LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Constructors

            /// <summary>
            /// Constructor for this Class.
            /// </summary>
            internal CriteriaGetTaskPhasesByInputLetter() { }

            /// <summary>
            /// Constructor for this Class which is used to initialize the Requirements.
            /// </summary>
            /// <param name="searchString">The value that users entered in the Search area</param>
            /// <param name="maxRecords">The maximum number of items</param>
            internal CriteriaGetTaskPhasesByInputLetter(string searchString, int maxRecords)
            {
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }

            #endregion


            /// <summary>
            /// CSLA registered properties let the criteria serialize through the data portal.
            /// </summary>
            public static readonly PropertyInfo<string> SearchStringProperty =
                RegisterProperty<string>(c => c.SearchString);

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
        }

        /// <summary>
        /// Called by Csla.DataPortal.Fetch() to retrieve the collection from 
        /// the database.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            const string sqlCommand = "FindProjectPhase";

            using (var command = CPUtilities.GetStoredProcCommand(db, sqlCommand))
            {
                using (var dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // This procedure returns the column names in upper case, unlike
                        // PM_DDPhase, and the reader is given exactly those names.
                        this.Add(new NameValuePair(dr.GetGuid("CODE"), dr.GetString("DESCRIPTION")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Called by Csla.DataPortal.Fetch() to retrieve the collection from 
        /// the database.
        /// </summary>
        /// <param name="criteria">The criteria which is used to filter the criteria.</param>
        protected void DataPortal_Fetch(CriteriaGetTaskPhasesByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            const string sqlCommand = "PM_DDPhase";

            using (var command = CPUtilities.GetStoredProcCommand(db, sqlCommand))
            {
                // MaxRecords and the search text are passed through unchanged. How zero or empty
                // values are handled is left to PM_DDPhase.
                db.AddInParameter(command, "@MaxRecordCount", System.Data.DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(command, "@StrSearch", System.Data.DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("Code"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}

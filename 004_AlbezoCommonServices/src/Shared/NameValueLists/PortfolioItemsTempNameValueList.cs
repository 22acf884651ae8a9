/*
 * Fetches one page of a portfolio's items through a stored procedure and holds them in a read-only
 * list keyed by item id. GetList packs the portfolio id, page size and page number into a nested
 * criteria object and sends it through the CSLA data portal, which calls DataPortal_Fetch with it.
 * That method passes the three values as procedure parameters and builds a Result of nineteen
 * columns for each returned row. The columns run from row number and item type through to
 * weighting and a selection flag. The procedure decides what a page contains and how rows are
 * numbered, and the list keeps rows in the order they are read.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// PortfolioItemsTempNameValueList
    /// </summary>
    [Serializable()]
    public class PortfolioItemsTempNameValueList : CPNameValueListBase<Guid, PortfolioItemsTempNameValueList.Result>
    {
        #region Shared Methods

        /// <summary>
        /// Page size and page number are passed through unchanged. No range check is made here, so
        /// zero or negative values reach the stored procedure as given.
        /// </summary>
        public static PortfolioItemsTempNameValueList GetList(Guid portfolioId, int pageSize, int pageNo)
        {
            // A new criteria object is built for each call, so every fetch carries its own three
            // values.
            return DataPortal.Fetch<PortfolioItemsTempNameValueList>(new PortfolioItemsTempCriteria(portfolioId, pageSize, pageNo));
        }

        #endregion

        #region Criteria

        /// <summary>
        /// Criteria object carried through the data portal. It is marked serializable so it can be
        /// passed to the portal along with its three values.
        /// </summary>
        [Serializable()]
        protected internal class PortfolioItemsTempCriteria : CPCriteriaBase<PortfolioItemsTempCriteria>
        {
            #region Properties

            /// <summary>
            /// The getters use ReadProperty and the setters use LoadProperty. In CSLA these read
            /// and write the property store without running authorization or validation rules.
            /// </summary>
            public static readonly PropertyInfo<Guid> PortfolioIdProperty = RegisterProperty<Guid>(c => c.PortfolioId);
            internal Guid PortfolioId
            {
                get { return ReadProperty(PortfolioIdProperty); }
                set { LoadProperty(PortfolioIdProperty, value); }
            }

            public static readonly PropertyInfo<int> PageSizeProperty = RegisterProperty<int>(c => c.PageSize);
            internal int PageSize
            {
                get { return ReadProperty(PageSizeProperty); }
                set { LoadProperty(PageSizeProperty, value); }
            }

            public static readonly PropertyInfo<int> PageNoProperty = RegisterProperty<int>(c => c.PageNo);
            internal int PageNo
            {
                get { return ReadProperty(PageNoProperty); }
                set { LoadProperty(PageNoProperty, value); }
            }

            #endregion

            #region Factory Methods

            /// <summary>
            /// The parameterless constructor leaves the values at their defaults: Guid.Empty for
            /// the portfolio id and zero for both integers.
            /// </summary>
            internal PortfolioItemsTempCriteria() { }

            /// <summary>
            /// The first parameter, though called name, is stored as the portfolio id.
            /// </summary>
            internal PortfolioItemsTempCriteria(Guid name, int pageSize, int pageNo)
            {
                PortfolioId = name;
                PageSize = pageSize;
                PageNo = pageNo;
            }

            #endregion
        }

        #endregion

        #region Data Access

        /// <summary>
        /// The data portal invokes this overload for a PortfolioItemsTempCriteria. The list is made
        /// writable and notifications are silenced first, and both are restored after the last row
        /// is added, so callers only see the finished, read-only list.
        /// </summary>
        protected void DataPortal_Fetch(PortfolioItemsTempCriteria criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var storedProcedureName = "[dbo].[daPortfolio_GetPortfolioItemsTemp]";

            // Runs as a stored procedure command, so the inputs below are bound to the procedure's
            // parameters by name.
            using (var cmd = CPUtilities.GetStoredProcCommand(db, storedProcedureName))
            {
                // Each value is bound with a DbType matching its C# type: Guid for the portfolio
                // id and Int32 for both paging values.
                db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, criteria.PortfolioId);
                db.AddInParameter(cmd, "@PageSize", DbType.Int32, criteria.PageSize);
                db.AddInParameter(cmd, "@PageNo", DbType.Int32, criteria.PageNo);

                // Rows are consumed in the order the procedure returns them. An empty result
                // leaves the list empty but still read-only afterwards.
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // Each row becomes one pair keyed by PortfolioItemId. The constructor's
                        // argument order must match the columns read here: id, RowNo, type, three
                        // codes, three descriptions, three texts, weighting, five names, then
                        // Selected. Most neighbouring arguments share a type, so swapping two of
                        // them still compiles but stores values in the wrong properties.
                        Add(new NameValuePair(dr.GetGuid("PortfolioItemId"), new Result(dr.GetGuid("PortfolioItemId"), dr.GetInt32("RowNo"), dr.GetString("PfItemType"), dr.GetGuid("PfItemCode1"), dr.GetGuid("PfItemCode2"), dr.GetGuid("PfItemCode3"), dr.GetString("PfItemDesc1"), dr.GetString("PfItemDesc2"), dr.GetString("PfItemDesc3"), dr.GetString("PfItemText1"), dr.GetString("PfItemText2"), dr.GetString("PfItemText3"), dr.GetDecimal("Weighting"), dr.GetString("CustomerName"), dr.GetString("EngagementName"), dr.GetString("ProjectName"), dr.GetString("EngagementManager"), dr.GetString("ProjectManager"), dr.GetBoolean("Selected"))));
                    }
                }
            }

            // Reached only after the read loop ends, so the read-only flag and notifications come
            // back once the page is fully loaded.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #region Result Object

        /// <summary>
        /// Read-only row of one page. Every property is registered with CSLA and has a private
        /// setter, and in this class only the full constructor assigns them.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            /// <summary>
            /// Position of the row as reported by the procedure. It is copied from the RowNo column
            /// and not computed here.
            /// </summary>
            public static readonly PropertyInfo<int> RowNoProperty = RegisterProperty<int>(c => c.RowNo);
            public int RowNo
            {
                get { return GetProperty(RowNoProperty); }
                private set { LoadProperty(RowNoProperty, value); }
            }

            public static readonly PropertyInfo<Guid> PortfolioItemIdProperty = RegisterProperty<Guid>(c => c.PortfolioItemId);
            public Guid PortfolioItemId
            {
                get { return GetProperty(PortfolioItemIdProperty); }
                private set { LoadProperty(PortfolioItemIdProperty, value); }
            }

            /// <summary>
            /// The item type is read as a string and is not interpreted anywhere in this list.
            /// </summary>
            public static readonly PropertyInfo<string> PfItemTypeProperty = RegisterProperty<string>(c => c.PfItemType);
            public string PfItemType
            {
                get { return GetProperty(PfItemTypeProperty); }
                private set { LoadProperty(PfItemTypeProperty, value); }
            }

            /// <summary>
            /// Codes, descriptions and texts come in numbered groups of three. Each property is
            /// filled from the column with the same name and number, for example PfItemCode2 from
            /// PfItemCode2.
            /// </summary>
            public static readonly PropertyInfo<Guid> PfItemCode1Property = RegisterProperty<Guid>(c => c.PfItemCode1);
            public Guid PfItemCode1
            {
                get { return GetProperty(PfItemCode1Property); }
                private set { LoadProperty(PfItemCode1Property, value); }
            }

            public static readonly PropertyInfo<Guid> PfItemCode2Property = RegisterProperty<Guid>(c => c.PfItemCode2);
            public Guid PfItemCode2
            {
                get { return GetProperty(PfItemCode2Property); }
                private set { LoadProperty(PfItemCode2Property, value); }
            }

            public static readonly PropertyInfo<Guid> PfItemCode3Property = RegisterProperty<Guid>(c => c.PfItemCode3);
            public Guid PfItemCode3
            {
                get { return GetProperty(PfItemCode3Property); }
                private set { LoadProperty(PfItemCode3Property, value); }
            }

            public static readonly PropertyInfo<string> PfItemDesc1Property = RegisterProperty<string>(c => c.PfItemDesc1);
            public string PfItemDesc1
            {
                get { return GetProperty(PfItemDesc1Property); }
                private set { LoadProperty(PfItemDesc1Property, value); }
            }

            public static readonly PropertyInfo<string> PfItemDesc2Property = RegisterProperty<string>(c => c.PfItemDesc2);
            public string PfItemDesc2
            {
                get { return GetProperty(PfItemDesc2Property); }
                private set { LoadProperty(PfItemDesc2Property, value); }
            }

            public static readonly PropertyInfo<string> PfItemDesc3Property = RegisterProperty<string>(c => c.PfItemDesc3);
            public string PfItemDesc3
            {
                get { return GetProperty(PfItemDesc3Property); }
                private set { LoadProperty(PfItemDesc3Property, value); }
            }

            public static readonly PropertyInfo<string> PfItemText1Property = RegisterProperty<string>(c => c.PfItemText1);
            public string PfItemText1
            {
                get { return GetProperty(PfItemText1Property); }
                private set { LoadProperty(PfItemText1Property, value); }
            }

            public static readonly PropertyInfo<string> PfItemText2Property = RegisterProperty<string>(c => c.PfItemText2);
            public string PfItemText2
            {
                get { return GetProperty(PfItemText2Property); }
                private set { LoadProperty(PfItemText2Property, value); }
            }

            public static readonly PropertyInfo<string> PfItemText3Property = RegisterProperty<string>(c => c.PfItemText3);
            public string PfItemText3
            {
                get { return GetProperty(PfItemText3Property); }
                private set { LoadProperty(PfItemText3Property, value); }
            }

            /// <summary>
            /// Weighting is read with GetDecimal and kept as decimal, so the value is stored as it
            /// was read rather than converted to floating point.
            /// </summary>
            public static readonly PropertyInfo<decimal> WeightingProperty = RegisterProperty<decimal>(c => c.Weighting);
            public decimal Weighting
            {
                get { return GetProperty(WeightingProperty); }
                private set { LoadProperty(WeightingProperty, value); }
            }

            /// <summary>
            /// Five name fields follow: customer, engagement, project and the two managers. All are
            /// read as strings in that order.
            /// </summary>
            public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
            public string CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);
            public string EngagementName
            {
                get { return GetProperty(EngagementNameProperty); }
                private set { LoadProperty(EngagementNameProperty, value); }
            }

            public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);
            public string ProjectName
            {
                get { return GetProperty(ProjectNameProperty); }
                private set { LoadProperty(ProjectNameProperty, value); }
            }

            public static readonly PropertyInfo<string> EngagementManagerProperty = RegisterProperty<string>(c => c.EngagementManager);
            public string EngagementManager
            {
                get { return GetProperty(EngagementManagerProperty); }
                private set { LoadProperty(EngagementManagerProperty, value); }
            }

            public static readonly PropertyInfo<string> ProjectManagerProperty = RegisterProperty<string>(c => c.ProjectManager);
            public string ProjectManager
            {
                get { return GetProperty(ProjectManagerProperty); }
                private set { LoadProperty(ProjectManagerProperty, value); }
            }

            /// <summary>
            /// Selected is copied from the row and cannot change afterwards, because its setter is
            /// private and only the constructor uses it.
            /// </summary>
            public static readonly PropertyInfo<bool> SelectedProperty = RegisterProperty<bool>(c => c.Selected);
            public bool Selected
            {
                get { return GetProperty(SelectedProperty); }
                private set { LoadProperty(SelectedProperty, value); }
            }

            #endregion

            #region Factory Methods

            /// <summary>
            /// The empty constructor yields an instance with default property values. The fetch in
            /// this file always uses the full constructor instead.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Each argument is assigned directly to the property of the same name, with no
            /// validation or conversion.
            /// </summary>
            public Result(Guid portfolioItemId, int rowNo, string pfItemType, Guid pfItemCode1, Guid pfItemCode2, 
                Guid pfItemCode3, string pfItemDesc1, string pfItemDesc2, string pfItemDesc3, string pfItemText1,  
                string pfItemText2, string pfItemText3, decimal weighting, string customerName, string engagementName, 
                string projectName, string engagementManager, string projectManager, bool selected)
            {
                PortfolioItemId = portfolioItemId;
                RowNo = rowNo;
                PfItemType = pfItemType;
                PfItemCode1 = pfItemCode1;
                PfItemCode2 = pfItemCode2;
                PfItemCode3 = pfItemCode3;
                PfItemDesc1 = pfItemDesc1;
                PfItemDesc2 = pfItemDesc2;
                PfItemDesc3 = pfItemDesc3;
                PfItemText1 = pfItemText1;
                PfItemText2 = pfItemText2;
                PfItemText3 = pfItemText3;
                Weighting = weighting;
                CustomerName = customerName;
                EngagementName = engagementName;
                ProjectName = projectName;
                EngagementManager = engagementManager;
                ProjectManager = projectManager;
                Selected = selected;
            }

            #endregion
        }

        #endregion

    }
}

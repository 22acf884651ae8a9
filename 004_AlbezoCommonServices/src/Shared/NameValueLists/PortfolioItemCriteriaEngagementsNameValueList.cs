/*
 * Loads the engagements a resource can pick as portfolio criteria, narrowed by a customer XML
 * string, into a read-only list keyed by engagement id. GetList wraps both arguments in an
 * EngagementCriteria and hands it to the CSLA data portal, which calls the DataPortal_Fetch
 * overload taking that type. The fetch calls a table-valued database function and adds each row as
 * a Result under its own id. The list is writable only while that loop runs.
 */
using System;
using System.Linq;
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
    public class PortfolioItemCriteriaEngagementsNameValueList : CPNameValueListBase<Guid, PortfolioItemCriteriaEngagementsNameValueList.Result>
    {
        public static PortfolioItemCriteriaEngagementsNameValueList GetList(Guid resourceId, string customerXml)
        {
            // The data portal picks the DataPortal_Fetch overload whose parameter type matches
            // this argument, so the argument and the fetch method must both keep using
            // EngagementCriteria.
            return DataPortal.Fetch<PortfolioItemCriteriaEngagementsNameValueList>(new EngagementCriteria(resourceId, customerXml));
        }

        #region Data Access
        protected void DataPortal_Fetch(EngagementCriteria criteria)
        {
            // Notifications are off while rows are added, so bound controls get no event per row;
            // they are turned back on only after the list is sealed.
            this.RaiseListChangedEvents = false;
            // CSLA name-value lists refuse Add while IsReadOnly is true, so the list is opened for
            // the load and closed again below.
            this.IsReadOnly = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sql = new StringBuilder(512);
            // Rows are added in reading order, so this ORDER BY fixes the list order; which
            // engagements qualify is decided inside the database function.
            sql.Append("SELECT * FROM [dbo].[FT_PortfolioCriteria_GetEngagements](@ResourceId, @Customers) ORDER BY Name");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // The customer XML is bound as a string parameter, not concatenated into the SQL
                // text.
                db.AddInParameter(cmd, "@Customers", DbType.String, criteria.CustomerXml);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // EngagementId is read twice, once as the pair's key and once into the
                        // Result, so the key and Result.EngagementId are always equal.
                        this.Add(new NameValuePair(dr.GetGuid("EngagementId"),
                            new Result(dr.GetGuid("EngagementId"), dr.GetString("Name"), dr.GetString("AlternateName"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// Carries the fetch arguments through the data portal; the values sit in registered CSLA
        /// properties, so they travel with the serialized criteria.
        /// </summary>
        [Serializable]
        protected internal class EngagementCriteria : CPCriteriaBase<EngagementCriteria>
        {

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal string CustomerXml
            {
                get { return ReadProperty(CustomerXmlProperty); }
                set { LoadProperty(CustomerXmlProperty, value); }
            }

            #region Constructors
            internal EngagementCriteria()
            { }

            /// <summary>
            /// The first argument, whatever its parameter name, is stored as ResourceId.
            /// </summary>
            internal EngagementCriteria(Guid name,string customerXml)
            {
                ResourceId = name;
                CustomerXml = customerXml;
            }
            #endregion

            #region Business Methods

            /// <summary>
            /// Each lambda ties a field to the property of the same name; ReadProperty and
            /// LoadProperty above go through these fields without authorization checks.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> CustomerXmlProperty = RegisterProperty<string>(c => c.CustomerXml);
            #endregion
        }

        /// <summary>
        /// One engagement row; its values are set only through private setters, from the
        /// three-argument constructor.
        /// </summary>
        [Serializable]public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public Guid EngagementId
            {
                get { return GetProperty(EngagementIdProperty); }
                private set { LoadProperty(EngagementIdProperty, value); }
            }

            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }

            public string AlternateName
            {
                get { return GetProperty(AlternateNameProperty); }
                private set { LoadProperty(AlternateNameProperty, value); }
            }
            #endregion

            #region Constructors
            public Result()
            { }

            public Result(Guid engagementId, string nameField,string alternateNameField)
            {
                EngagementId = engagementId;
                Name = nameField;
                AlternateName = alternateNameField;
            }
            #endregion

            #region Business Methods
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(c => c.AlternateName);
            #endregion
        }
    
    }
}

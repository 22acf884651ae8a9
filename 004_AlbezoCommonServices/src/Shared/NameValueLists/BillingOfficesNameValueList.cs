using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// Select list of billing offices for the input resource mapped through 
	/// data rights.
	/// </summary>
	/// <remarks>
	/// Criteria:	resourceId
	/// Data Access Rights Criteria:
	///		GroupMemberData.CanRead = 1
	///		GroupRightId = 'BILLOFFCE'
	/// </remarks>
	[Serializable()]
	public class BillingOfficesNameValueList : CPNameValueListBase<Guid, string>
	{
        /// <summary>
        /// Factory method. Loads a read only collection of billing offices for this customer.
        /// Used to check the billing office when fetching customer shared costs (to avoid rules checking).
        /// </summary>
        /// <param name="customerId">Customer id</param>      
        /// <returns>Billing offices collection.</returns>
        public static BillingOfficesNameValueList GetCustomerBillingOffices(Guid customerId)
        {
            // The customer id travels as a SingleCriteria, which routes the fetch to the overload
            // that reads CustomerBillingOffice without any access check.
            return DataPortal.Fetch<BillingOfficesNameValueList>(new SingleCriteria<BillingOfficesNameValueList, Guid>(customerId));
        }

		/// <summary>
		/// Factory method. Loads a read only collection of billing offices.
		/// Is for Suggestion Box, Report Common Control (PartilaRoleChecker) and Reports on billing offices.
        /// Since we want to check access also on report level, access to report may be set different for specific billing offices: 
        /// that's why it has to be fetched by report access right.
		/// </summary>
		/// <param name="resourceId">Report's resourceId</param>
		/// <param name="searchLetter">Search letter</param>
		/// <returns>Billing offices collection.</returns>
		public static BillingOfficesNameValueList GetBillingOfficesByInputLetter(Guid resourceId, string searchLetter)
		{
			return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetBillingOfficesByInputLetter(resourceId, searchLetter));
		}
        /// <summary>
        /// Same prefix-style lookup as the access-checked version but without a resource, so every
        /// non-deleted office is a candidate. The search string is used verbatim as the LIKE
        /// pattern.
        /// </summary>
        public static BillingOfficesNameValueList GetBillingOfficesWithoutAccessCheckByInputLetter(string searchLetter)
        {
            return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetBillingOfficesWithoutAccessCheckByInputLetter(searchLetter));
        }
      
		/// <summary>
		/// Factory method. Loads a read only collection of billing offices to which this resource have role and Active.
        /// Is for Engagement billing office fields
		/// </summary>
		/// <param name="resourceId">Resource Id</param>
		/// <param name="searchLetter">Search letter</param>
		/// <returns>Billing offices collection.</returns>
		public static BillingOfficesNameValueList GetEngBillingOfficesByInputLetter(Guid resourceId, string searchLetter)
		{
			return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetEngBillingOfficesByInputLetter(resourceId, searchLetter));
        }
        
		/// <summary>
		/// Factory method. Loads a read only collection of billing offices.
        /// Is for Engagement for Resource/Role grid and resource filter
		/// </summary>
		/// <param name="engagementId">Engagement Id</param>
		/// <returns>Billing offices collection.</returns>
		public static BillingOfficesNameValueList GetEngagementBillingOffices(Guid engagementId)
		{
			return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetEngBillingOffices(engagementId));
		}

		/// <summary>
		/// Factory method. Loads a read only collection of billing offices.
		/// Is for Opportunity - Fixed Price
		/// Criteria:	@SearchString: test string entered by user
		/// </summary>
		/// <returns>Billing offices collection.</returns>
        public static BillingOfficesNameValueList GetOpportunityFPBillingOffices(string sSearch)
		{
            return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetOpportunityFPBillingOffices(sSearch));
		}

		/// <summary>
		/// Factory method. Loads a read only collection of billing offices.
		/// Is for Opportunity - Service
		/// Criteria:	resourceId:     Resource id used to do billing office access check - 
		///                             Resource has to have right to Display and Read this Billing Office
		///             salesRepId:     Resource id (can be empty) used to do billing office access check -
		///                             if not empty, SalesRep has to have right to Display and Read this Billing Office
		///             @SearchString:  text string entered by user
		/// </summary>
		/// <returns>Billing offices collection.</returns>
        public static BillingOfficesNameValueList GetOpportunityServiceBillingOffices(Guid resourceId, Guid salesRepId, string sSearch)
		{
			// Pass Guid.Empty as salesRepId to skip the sales rep access check. Only resourceId is
			// always checked.
			return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetOpportunityServiceBillingOffices(resourceId, salesRepId, sSearch));
		}

		/// <summary>
		/// Factory method. Loads a read only collection of billing offices.
		/// </summary>
		/// <returns>Billing offices collection.</returns>
		public static BillingOfficesNameValueList GetBillingOfficesById(Guid? BillingOfficeId)
		{
			// A null id loads all non-deleted offices. A value loads just that office, if it is
			// not deleted.
			return DataPortal.Fetch<BillingOfficesNameValueList>(new CriteriaGetBillingOfficesById(BillingOfficeId));
		}

        #region Off_Factory methods

        /// <summary>
	    /// Factory method. Takes a Customer id input parameter and returns a read only collection of 
	    /// billing offices for that Customer.
	    /// </summary>
        /// <param name="criteria">customerId1</param>
	    protected void DataPortal_Fetch(SingleCriteria<BillingOfficesNameValueList, Guid> criteria)
	    {
		    // List-changed events stay off while loading so that bound controls are not notified
		    // once per row. They are turned back on only after the list is filled.
		    this.RaiseListChangedEvents = false;
		    // The list must be writable for Add to succeed. It is sealed again after loading, and
		    // callers always receive it read-only.
		    this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT BO.BillingOfficeId, BO.Description ");
            sb.Append("FROM CustomerBillingOffice C WITH (NOLOCK) ");
            sb.Append("INNER JOIN BillingOffice BO WITH (NOLOCK) ON C.BillingOfficeId = BO.BillingOfficeId ");
            // There is no Deleted or Active filter on either table, so every office linked to the
            // customer is returned. This lets existing shared costs be checked against offices
            // that are no longer selectable.
            sb.Append("WHERE C.CustomerId=@CustomerId ");
            sb.Append("ORDER BY BO.Description ");

            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(selectCommand, "@CustomerId", DbType.Guid, criteria.Value);

                using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
                    }
                }
            }

		    // If the query throws, this point is never reached. The exception propagates through
		    // DataPortal and no partially filled list is returned.
		    this.IsReadOnly = true;
		    this.RaiseListChangedEvents = true;
	    }

		/// <summary>
		/// Factory method. Takes a resource id and searchLetter input parameters and returns a read only collection of 
		/// billing offices mapped for that resource id through the data rights and by switch criteria and input text.
		/// </summary>
        /// <param name="criteria">resourceId, searchLetter</param>
		protected void DataPortal_Fetch(CriteriaGetBillingOfficesByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT BillingOfficeId, Description ");
            sb.Append("FROM BillingOffice WITH (NOLOCK) ");
            // The third argument of F_AccessCheckBillingOffice is 0 in every access-checked query.
            // Offices are filtered per resource, and inactive ones are still included, unlike the
            // engagement variant.
            sb.Append("WHERE Deleted=0x0 AND dbo.F_AccessCheckBillingOffice(@ResourceId, BillingOfficeId, 0) = 0x1  ");
            // The '%' is appended in SQL, so the caller passes only the prefix. An empty string
            // matches every description, while a null search makes the concatenation NULL and
            // returns nothing.
            sb.Append("AND Description LIKE @search + '%' ");
            sb.Append("ORDER BY Description ");

            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(selectCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(selectCommand, "@search", DbType.String, criteria.SearchString);

                using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Factory method. Takes searchLetter input parameters and returns a read only collection of 
        /// billing offices
        /// </summary>
        /// <param name="criteria">searchLetter</param>
        protected void DataPortal_Fetch(CriteriaGetBillingOfficesWithoutAccessCheckByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT BillingOfficeId, Description FROM BillingOffice  WITH (NOLOCK) ");
            // Unlike the other search queries, no '%' is added here or in the criteria. The
            // caller's string is used as the full LIKE pattern and must carry its own wildcards to
            // do a prefix search.
            sb.Append("WHERE Deleted = 0 And Description LIKE @search ");
            sb.Append("ORDER BY Description");

            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(selectCommand, "@search", DbType.String, criteria.SearchString);

                using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

		/// <summary>
		/// Factory method. Takes a resource id and searchLetter input parameters and returns a read only collection of
		/// billing offices mapped for that resource id and Active through the data rights and by switch criteria and input text.
		/// </summary>
        /// <param name="criteria">resourceId, searchLetter</param>
		protected void DataPortal_Fetch(CriteriaGetEngBillingOfficesByInputLetter criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT BillingOfficeId, Description ");
            sb.Append("FROM BillingOffice WITH (NOLOCK) ");
            // Adds Active = 1 on top of the general access-checked search, so engagement fields
            // offer only active offices the resource may read.
            sb.Append("WHERE Deleted=0x0 AND Active = 0x1 AND dbo.F_AccessCheckBillingOffice(@ResourceId, BillingOfficeId, 0) = 0x1  ");
            sb.Append("AND Description LIKE @search + '%' ");
            sb.Append("ORDER BY Description ");            

			using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
			{
				database.AddInParameter(selectCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(selectCommand, "@search", DbType.String, criteria.SearchString);

				using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
				{
					while (dr.Read())
					{
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
                    }
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

        /// <summary>
        /// Factory method. Takes an engagementId input parameter and returns a read only collection of
        /// billing offices
        /// </summary>
        /// <param name="criteria">engagementId</param>
        protected void DataPortal_Fetch(CriteriaGetEngBillingOffices criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT BillingOfficeId, Description FROM BillingOffice  WITH (NOLOCK) ");
            // The scalar subquery yields at most one id for the engagement. An unknown engagement
            // or a null BillingOfficeId gives an empty list. There is no Deleted or access filter
            // here, so an engagement's deleted office is still returned.
            sb.Append("WHERE BillingOfficeId=(SELECT BillingOfficeId FROM Engagement WITH (NOLOCK) WHERE EngagementId=@engId) ");
            sb.Append("ORDER BY Description");

            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(selectCommand, "@engId", DbType.Guid, criteria.EngagementId);

                using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Factory method. Takes an inputstring parameter and returns a read only collection of
        /// active, not deleted, billing offices, which have open fiscal years, without gap
        /// </summary>
        /// <param name="criteria">description</param>
        protected void DataPortal_Fetch(CriteriaGetOpportunityFPBillingOffices criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT      BO.BillingOfficeId, BO.Description ");
            sb.Append("FROM        BillingOffice BO  WITH (NOLOCK) ");
            // The inner joins to FiscalYear and FiscalPeriod keep only offices with at least one
            // non-deleted year that has at least one non-deleted period. An office without fiscal
            // years never appears, even when the gap test would pass.
            sb.Append("INNER JOIN  FiscalYear FY  WITH (NOLOCK) ");
            sb.Append("            ON BO.BillingOfficeID = FY.BillingOfficeID ");
            sb.Append("            AND  FY.Deleted = 0 AND BO.Deleted = CAST(0 AS BIT) ");
            sb.Append("INNER JOIN FiscalPeriod FP  WITH (NOLOCK) ");
            sb.Append("ON FY.FiscalYearID = FP.FiscalYearID AND FP.Deleted = CAST(0 AS BIT) ");
            sb.Append("INNER JOIN ");
            sb.Append("      (SELECT billingofficeid, ");
            sb.Append("        CASE WHEN ");
            // Gap test per billing office: adding 23h59m to each EndDate makes a year count its
            // last day in full, so each year's length in days is rounded hours divided by 24. A
            // 2023-01-01..2023-12-31 year gives 8783 hours, or 366 days after rounding. The sum of
            // all year lengths is compared with the span from the earliest StartDate to the latest
            // EndDate.
            sb.Append("            SUM(ROUND(CAST(DATEDIFF(hh, StartDate, DATEADD(mi,59, DATEADD(hh, 23,EndDate))) AS float)/24,0)) = ");
            // If the years touch end to end, the summed lengths equal the overall span and HasGap
            // is 0. If a month is missing between two years, the span is larger than the sum. If
            // years overlap, the sum is larger than the span. In both cases HasGap is 1 and the
            // office is dropped.
            sb.Append("            ROUND(CAST(DATEDIFF(hh, MIN(StartDate), DATEADD(mi,59, DATEADD(hh, 23,max(EndDate)))) AS float)/24,0) ");
            sb.Append("        THEN 0 ELSE 1 ");
            sb.Append("        END AS HasGap ");
            sb.Append("        FROM fiscalyear where deleted = CAST(0 AS BIT) ");
            sb.Append("        GROUP BY billingofficeid) t ");
            sb.Append("ON BO.BillingOfficeId=t.BillingOfficeId and t.HasGap = CAST(0 AS BIT) ");
            sb.Append("WHERE  BO.Description LIKE @Description ");
            // The joins to FiscalYear and FiscalPeriod return one row per period. GROUP BY
            // collapses them back to one row per office, so each Guid is added to the list only
            // once.
            sb.Append("GROUP BY BO.BillingOfficeId, BO.Description ");
            sb.Append("ORDER BY Description ");

            using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
			{
				// The trailing '%' is added in C#, so the SQL compares against @Description
				// directly. A null SearchString concatenates to "%" and therefore matches every
				// office.
				database.AddInParameter(selectCommand, "@Description", DbType.String, criteria.SearchString + "%");   //input%

				using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
				{
					while (dr.Read())
					{
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Factory method. Takes string inputs from search box and resource and sales rep ids and returns a read only collection of
		/// active, not deleted, billing offices, which have at least one rate and specified user has rights for that billing office
		/// </summary>
		/// <param name="criteria">Description, ResourceId, SlaesRepId</param>
		protected void DataPortal_Fetch(CriteriaGetOpportunityServiceBillingOffices criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase database = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
			sb.Append("SELECT  BillingOfficeId, Description ");
			sb.Append("FROM    BillingOffice WITH (NOLOCK) ");
			// Only '|' is declared as the escape character. A '%' or '_' typed by the user still
			// acts as a wildcard, because SearchString is not escaped before the trailing '%' is
			// appended.
			sb.Append("WHERE   Description LIKE @Description ESCAPE '|' AND Deleted = CAST(0 AS BIT) ");
			sb.Append("        AND Active = CAST(1 AS BIT) ");
			sb.Append("        AND dbo.F_AccessCheckBillingOffice(@ResourceId, BillingOfficeId, 0) = 0x1 ");

			// The SalesRep access check is added only for a non-empty Guid, so Guid.Empty means
			// "no sales rep filter" rather than "no access". This condition must stay in step with
			// the parameter added further down. A SQL text that references @SalesRepId without the
			// parameter, or the reverse, fails at execution.
			if (criteria.SalesRepId != Guid.Empty)
			{
				sb.Append("        AND dbo.F_AccessCheckBillingOffice(@SalesRepId, BillingOfficeId, 0) = 0x1 ");
			}

			// An office is kept only if it has at least one active, non-deleted rate. Offices
			// without usable rates cannot be picked for a service opportunity.
			sb.Append("        AND     EXISTS(SELECT TOP 1 Deleted FROM BillingOfficeRate WITH (NOLOCK) ");
			sb.Append("                        WHERE   BillingOfficeRate.BillingOfficeId = BillingOffice.BillingOfficeId ");
			sb.Append("                        AND Active = CAST(1 AS BIT) AND Deleted = CAST(0 AS BIT)) ");
            sb.Append("ORDER BY Description ");

			using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
			{
				database.AddInParameter(selectCommand, "@Description", DbType.String, criteria.SearchString + "%");   //input%
				database.AddInParameter(selectCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

				// Mirrors the condition above. @SalesRepId exists in the command only when the SQL
				// text references it.
				if (criteria.SalesRepId != Guid.Empty)
				{
					database.AddInParameter(selectCommand, "@SalesRepId", DbType.Guid, criteria.SalesRepId);
				}

				using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
				{
					while (dr.Read())
					{
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Factory method. Takes a billing office id input parameter and returns a read only collection of billing offices.
		/// </summary>
        /// <param name="criteria">billingOfficeId</param>
		protected void DataPortal_Fetch(CriteriaGetBillingOfficesById criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase database = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();

			sb.Append("SELECT   BillingOfficeId, ");
			sb.Append("         Description ");
			sb.Append("FROM     BillingOffice WITH (NOLOCK) ");
			sb.Append("WHERE    Deleted = CAST(0 AS BIT) ");

            // A null id returns every non-deleted office. A value returns at most that one office,
            // and none if it is deleted. The parameter is added under the same condition below, so
            // the text and the parameters match.
            if (criteria.BillingOfficeId != null)
			{
				sb.Append("         AND billingofficeid = @BillingOfficeId ");
			}

			sb.Append("ORDER BY Description");

			using (DbCommand selectCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
			{
                if (criteria.BillingOfficeId != null)
				{
					database.AddInParameter(selectCommand, "@BillingOfficeId", DbType.Guid, criteria.BillingOfficeId);
				}

				using (BO.Data.CPSafeDataReader dr = new BO.Data.CPSafeDataReader(database.ExecuteReader(selectCommand)))
				{
					while (dr.Read())
					{
                        this.Add(new NameValuePair(dr.GetGuid("BillingOfficeId"), dr.GetString("Description")));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
        }
        #endregion
        #region Factory method criteria 

        /// <summary>
        /// Criteria for the factory method for getting billing offices by whether, resource and current control value
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBillingOfficesByInputLetter : CPCriteriaBase<CriteriaGetBillingOfficesByInputLetter>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
			internal string SearchString
			{
				get { return ReadProperty(SearchStringProperty); }
				set { LoadProperty(SearchStringProperty, value); }
			}

			#endregion
			#region Constructors

			/// <summary>
			/// The parameterless constructor is there for serialization through DataPortal. Values
			/// are set through the other constructor.
			/// </summary>
			internal CriteriaGetBillingOfficesByInputLetter() { }

			internal CriteriaGetBillingOfficesByInputLetter(Guid resourceId, string searchString)
			{
				ResourceId = resourceId;
				SearchString = searchString;
			}
			#endregion
		}
        /// <summary>
        /// Criteria for the factory method for getting billing offices by current control value or status whether
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBillingOfficesWithoutAccessCheckByInputLetter : CPCriteriaBase<CriteriaGetBillingOfficesWithoutAccessCheckByInputLetter>
        {
            #region Properties

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion
            #region Constructors

            internal CriteriaGetBillingOfficesWithoutAccessCheckByInputLetter() { }

            internal CriteriaGetBillingOfficesWithoutAccessCheckByInputLetter(string searchString)
            {
                SearchString = searchString;
            }
            #endregion
        }
        /// <summary>
        /// Criteria for the factory method for getting billing offices by resource and current control value
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngBillingOfficesByInputLetter : CPCriteriaBase<CriteriaGetEngBillingOfficesByInputLetter>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion
            #region Constructors

            internal CriteriaGetEngBillingOfficesByInputLetter() { }

            internal CriteriaGetEngBillingOfficesByInputLetter(Guid resourceId, string searchString)
            {
                ResourceId = resourceId;
                SearchString = searchString;
            }
            #endregion
        }
        /// <summary>
        /// Criteria for the factory method for getting billing offices by engagement
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngBillingOffices : CPCriteriaBase<CriteriaGetEngBillingOffices>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            #endregion
            #region Constructors

            internal CriteriaGetEngBillingOffices() { }

            internal CriteriaGetEngBillingOffices(Guid engagementId)
            {
                EngagementId = engagementId;                
            }
            #endregion
        }
        /// <summary>
        /// Criteria for the factory method for getting billing offices Fixed price
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunityFPBillingOffices : CPCriteriaBase<CriteriaGetOpportunityFPBillingOffices>
        {
            #region Properties
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion
            #region Constructors

            internal CriteriaGetOpportunityFPBillingOffices() { }

            internal CriteriaGetOpportunityFPBillingOffices(string searchString)
            {
                SearchString = searchString;
            }
            #endregion
        }

        /// <summary>
        /// Criteria for the factory method for getting billing offices By billing office id
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBillingOfficesById : CPCriteriaBase<CriteriaGetBillingOfficesById>
        {

            #region Properties
            /// <summary>
            /// Nullable so that null can mean "all offices" in the fetch. Guid.Empty is not treated
            /// as null and would match no office.
            /// </summary>
            public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(c => c.BillingOfficeId);
            internal Guid? BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }        

            #endregion
            #region Constructors

            internal CriteriaGetBillingOfficesById() { }

            internal CriteriaGetBillingOfficesById(Guid? BillingOfficeId)
            {
                this.BillingOfficeId = BillingOfficeId;
            }
            #endregion
        }
        /// <summary>
        /// Criteria for the factory method for getting billing offices Service
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunityServiceBillingOffices : CPCriteriaBase<CriteriaGetOpportunityServiceBillingOffices>
        {
            #region Properties
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			/// <summary>
			/// Guid.Empty here is the signal to omit the sales rep access check in the fetch.
			/// </summary>
			public static readonly PropertyInfo<Guid> SalesRepIdProperty = RegisterProperty<Guid>(c => c.SalesRepId);
			internal Guid SalesRepId
			{
				get { return ReadProperty(SalesRepIdProperty); }
				set { LoadProperty(SalesRepIdProperty, value); }
			}

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
			internal string SearchString
			{
				get { return ReadProperty(SearchStringProperty); }
				set { LoadProperty(SearchStringProperty, value); }
			}
			#endregion
			#region Constructors

			internal CriteriaGetOpportunityServiceBillingOffices() { }

			internal CriteriaGetOpportunityServiceBillingOffices(Guid resourceId, Guid salesRepId, string sSearch)
			{
				ResourceId = resourceId;
				SalesRepId = salesRepId;
				SearchString = sSearch;
			}
			#endregion
		}
        #endregion
    }
}

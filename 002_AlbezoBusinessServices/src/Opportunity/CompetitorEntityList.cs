/*
 * Holds the competitors linked to one opportunity and loads or saves them as a group. A list is
 * either fetched on its own by opportunity id through DataPortal_Fetch, or filled as a child from
 * a reader in Child_Fetch; both add one CompetitorEntity per row with list-change events
 * suppressed. NewItem creates children through the child data portal, and its overload with
 * explicit ids reuses an existing entry for the same competitor. DataPortal_Update saves the
 * children in one transaction and rolls back if any step throws.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;


namespace Albezo.BusinessServices.Opportunity
{
	/// <summary>
	/// Collection of <see cref="CompetitorEntity"/> objects.
	/// </summary>
	[Serializable()]
	public class CompetitorEntityList : CPBusinessListBase<CompetitorEntityList, CompetitorEntity>
	{
		#region Factory Methods

		/// <summary>
		/// Creates a new <see cref="CompetitorEntity"/> and adds it to the collection.
		/// </summary>
		/// <returns>A reference to the created <see cref="CompetitorEntity"/>.</returns>
		public CompetitorEntity NewItem()
		{
            // Parent must be an OpportunityEntity, or the cast throws; the new entity takes its
            // customer and opportunity ids from that parent.
            CompetitorEntity a = DataPortal.CreateChild<CompetitorEntity>(new SingleCriteria<CompetitorEntity, OpportunityEntity>((OpportunityEntity)Parent));
            this.Add(a);
			return a;
		}

		/// <summary>
		/// Returns the existing <see cref="CompetitorEntity"/> for the competitor, or creates and adds a new one.
		/// </summary>
		/// <returns>A reference to the <see cref="CompetitorEntity"/>.</returns>
		public CompetitorEntity NewItem(Guid customerId, Guid opportunityId, IdentityField<Guid> competitorId)
		{
            // The lookup matches on competitor id only, so a second call with the same competitor
            // returns the first entity even if the customer or opportunity id differs;
            // competitorId must not be null.
            CompetitorEntity a = this.FindCompetitor(competitorId.Id);
            if (a == null)
            {
                a = DataPortal.CreateChild<CompetitorEntity>(new CompetitorEntity.CriteriaCreateCompetitor(customerId, opportunityId, competitorId));
                this.Add(a);
            }
			return a;
		}

		/// <summary>
		/// Returns an empty list; NewItem() can only be used once Parent is an OpportunityEntity.
		/// </summary>
		internal static CompetitorEntityList NewList()
		{
            return new CompetitorEntityList();
		}

		#endregion // Factory Methods

		/// <summary>
		/// FetchChild routes the reader to Child_Fetch, which consumes every remaining row.
		/// </summary>
		internal static CompetitorEntityList GetList(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<CompetitorEntityList>(reader);
		}

		/// <summary>
		/// This root fetch passes a criteria object, so the data portal calls
		/// DataPortal_Fetch(CriteriaGetCompetitors).
		/// </summary>
		public static CompetitorEntityList GetCompetitorList(Guid opportunityId)
		{
            CriteriaGetCompetitors criteria = new CriteriaGetCompetitors();
            criteria.OpportunityId = opportunityId;

            return DataPortal.Fetch<CompetitorEntityList>(criteria);
		}

		public CompetitorEntity FindCompetitor(Guid competitorId)
		{
			// Returns the first match, or null when no entry has that competitor id.
			return this.Where(s => s.CompetitorId.Id == competitorId).FirstOrDefault();
		}

		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Events are off during the bulk add so listeners are not notified once per row, and
			// are turned back on afterwards.
			this.RaiseListChangedEvents = false;

			while (reader.Read())
				this.Add(CompetitorEntity.GetItem(reader));

			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch(CriteriaGetCompetitors criteria)
		{
			SqlDatabase database = CPUtilities.CreateDatabase();
			StringBuilder commandText = new StringBuilder();
            // The selected columns match what CompetitorEntity.Fetch reads: CompetitorId, Name,
            // CustomerId and OpportunityId. Competitors flagged Deleted are left out, and rows
            // come back ordered by name.
            commandText.Append(@"    SELECT  oc.CompetitorId, ");
            commandText.Append(@"			c.Name, ");
            commandText.Append(@"			oc.CustomerId, ");
            commandText.Append(@"			oc.OpportunityId ");
            commandText.Append(@"	FROM Competitors c WITH (NOLOCK) ");
            commandText.Append(@"	INNER JOIN OpportunityCompetitors oc WITH (NOLOCK) ON (oc.CompetitorID = c.CompetitorID) ");
            commandText.Append(@"    WHERE oc.OpportunityID = @OpportunityId ");
			commandText.Append(@"		AND c.Deleted = 0 ");
			commandText.Append(@"	ORDER BY c.Name ");
			
			using (SqlCommand command = (SqlCommand)CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
			{
				database.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                
                // Disposing the reader closes it once every row has been turned into an entity.
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
 
                    while (reader.Read())
                        this.Add(CompetitorEntity.GetItem(reader));
 
                    this.RaiseListChangedEvents = true;
                }
			}
		}

		/// <summary>
		/// All child saves share one connection and transaction; any exception rolls everything
		/// back and is rethrown unchanged.
		/// </summary>
		protected override void DataPortal_Update()
		{
			SqlDatabase database = CPUtilities.CreateDatabase();
			using (SqlConnection connection = (SqlConnection)database.CreateConnection())
			{
				connection.Open();
				DbTransaction tx = connection.BeginTransaction();
				try
				{
					// Child_Update is not declared in this class, so the inherited list version
					// runs and passes tx on to the children's Child_Insert and Child_DeleteSelf.
					this.Child_Update(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				// On an exception this line is skipped, but the using block still disposes the
				// connection.
				connection.Close();
			}
		}

        #region Business Methods
        /// <summary>
        /// Criteria used to fetch a <see cref="CompetitorEntity"/> collection.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCompetitors : CPCriteriaBase<CriteriaGetCompetitors>
        {
            #region Business Methods

            /// <summary>
            /// Maintains metadata about <see cref="OpportunityId"/> property.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);

            /// <summary>
            /// Gets or sets the Opportunity Id.
            /// </summary>
            /// <value>The Opportunity Id.</value>
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set
                {
                    LoadProperty<Guid>(OpportunityIdProperty, value);
                }
            }
            #endregion // Business Methods

            #region Constructor

            internal CriteriaGetCompetitors()
            { }

            internal CriteriaGetCompetitors(Guid opportunityId)
            {
                OpportunityId = opportunityId;
            }

            #endregion // Constructor
        }
        #endregion
	}
}

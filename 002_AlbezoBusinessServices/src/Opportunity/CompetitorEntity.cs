/*
 * Represents one competitor linked to a customer's opportunity, stored as a row of
 * OpportunityCompetitors keyed by customer, opportunity and competitor ids. Its factory paths go
 * through CSLA's child data portal. Child_Create fills the keys from either the parent opportunity
 * or an explicit criteria object. Child_Fetch reads them from a reader positioned on a row. The
 * parent list saves them through Child_Insert and Child_DeleteSelf inside its transaction. Each
 * create or fetch path ends with a rule check, using rules built from loaded metadata and page
 * content. Child_Update writes nothing, so the three key values are the only data this entity
 * persists.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using Csla;
using Csla.Core;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;


namespace Albezo.BusinessServices.Opportunity
{
	/// <summary>
	/// OpportunityCompetitors entity object.
	/// </summary>
	[Serializable()]
	public class CompetitorEntity : CPBusinessBase<CompetitorEntity>
	{
		#region Business Methods

		/// <summary>
		/// Maintains metadata about <see cref="CustomerId"/> property.
		/// </summary>
		public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);

		/// <summary>
		/// Gets or sets the Customer Id.
		/// </summary>
		/// <value>The Customer Id.</value>
		public Guid CustomerId
		{
			get { return GetProperty<Guid>(CustomerIdProperty); }

			set
			{
				SetProperty<Guid>(CustomerIdProperty, value);
			}

		}

		/// <summary>
		/// Maintains metadata about <see cref="OpportunityId"/> property.
		/// </summary>
		public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);

		/// <summary>
		/// Gets or sets the Opportunity Id.
		/// </summary>
		/// <value>The Opportunity Id.</value>
		public Guid OpportunityId
		{
			get { return GetProperty<Guid>(OpportunityIdProperty); }

			set
			{
				SetProperty<Guid>(OpportunityIdProperty, value);
			}

		}
		 
		/// <summary>
		/// Maintains metadata about <see cref="CompetitorId"/> property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CompetitorIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CompetitorId);

		/// <summary>
		/// Gets or sets the Competitor Id.
		/// </summary>
		/// <value>The Competitor Id.</value>
		public IdentityField<Guid> CompetitorId
		{
			// The value is an identity field; only its Id reaches the database, while Fetch fills
			// it from both the CompetitorId and Name columns.
			get { return GetProperty<IdentityField<Guid>>(CompetitorIdProperty); }
			set
			{
				SetProperty<IdentityField<Guid>>(CompetitorIdProperty, value);
			}

		}

		///<summary>
		/// Override this method to allow for adding custom business rules.
		/// </summary>
		protected override void AddBusinessRules()
		{
			// Base rules are registered first, and the metadata-driven rules below are appended to
			// them.
			base.AddBusinessRules();

			// Load Field Metadata to use in Business Rules
			MobileList<string> codeFilter = new MobileList<string>();
            // These two codes filter what the loader command returns; its result supplies both the
            // page content and the metadata used in AddRules.
            codeFilter.Add("99999"); 
            codeFilter.Add("99998");

            // Execute returns the finished command, whose PageContent and MetaData may each be
            // null.
            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(codeFilter, string.Empty);
			AddRules(command.PageContent, command.MetaData);
		}

		/// <summary>
		/// Each source is optional: a null metadata list or null page content adds no rules from
		/// that source, so the entity can end up with only the base rules.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{
			if (metaData != null)
			{
				// Metadata rules are bound through this object's BusinessRules and FieldManager,
				// so they attach to the properties registered on this type.
				metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager);
			}

			// Add Business Rules from PageContent, not on MetaDataEntityList
            if (pc != null)
            {
                // Each required-Guid rule takes its message text from the page content entry named
                // after its property; all three rules pass the same code and number arguments.
                BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, pc.GetPageContentValue("X-CustomerId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(CompetitorIdProperty, pc.GetPageContentValue("X-CompetitorId"), "60055", -9));
            }
		}

		#endregion // Business Methods

		#region Factory Methods

		/// <summary>
		/// Criteria used to create a new <see cref="CompetitorEntity"/> object.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCreateCompetitor : CPCriteriaBase<CriteriaCreateCompetitor>
		{
			#region Business Methods

			/// <summary>
			/// Maintains metadata about <see cref="CustomerId"/> property.
			/// </summary>
			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

			/// <summary>
			/// Gets or sets the Customer Id.
			/// </summary>
			/// <value>The Customer Id.</value>
			internal Guid CustomerId
			{
				get { return ReadProperty<Guid>(CustomerIdProperty); }
				set
				{
					LoadProperty<Guid>(CustomerIdProperty, value);
				}
			}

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

			/// <summary>
			/// Maintains metadata about <see cref="CompetitorId"/> property.
			/// </summary>
			public static readonly PropertyInfo<IdentityField<Guid>> CompetitorIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.CompetitorId);

			/// <summary>
			/// Gets or sets the Competitor Id.
			/// </summary>
			/// <value>The Competitor Id.</value>
			internal IdentityField<Guid> CompetitorId
			{
				get { return ReadProperty<IdentityField<Guid>>(CompetitorIdProperty); }
				set
				{
					LoadProperty<IdentityField<Guid>>(CompetitorIdProperty, value);
				}
			}

			#endregion // Business Methods

			#region Constructor

			internal CriteriaCreateCompetitor()
			{ }

			internal CriteriaCreateCompetitor(Guid customerId, Guid opportunityId, IdentityField<Guid> competitorId)
			{
				CustomerId = customerId;
				OpportunityId = opportunityId;
				CompetitorId = competitorId;
			}

			#endregion // Constructor
		}

		/// <summary>
		/// The data portal creates instances through this parameterless constructor before calling
		/// a Child_ method, and IEditableObject support is switched off for every instance here.
		/// </summary>
		public CompetitorEntity()
		{
			DisableIEditableObject = true;
		}

		/// <summary>
		/// Factory method. Loads a <see cref="CompetitorEntity"/> object from the given CPSafeDataReader.
		/// </summary>
		/// <returns>A reference to the create <see cref="CompetitorEntity"/> object.</returns>
		internal static CompetitorEntity GetItem( CPSafeDataReader reader)
		{
			// FetchChild creates the entity and routes the reader to Child_Fetch; the reader must
			// already sit on a row, because Fetch reads columns without calling Read.
			return DataPortal.FetchChild<CompetitorEntity>(reader);
		}

		/// <summary>
		/// Empty, since this entity has no child lists, but every create and fetch path still calls
		/// it before loading values.
		/// </summary>
		protected void InitializeLists()
		{
		}

		/// <summary>
		/// RunLocal makes the data portal run this create in the calling process, as nothing here
		/// touches the database.
		/// </summary>
		[RunLocal()]
		protected void Child_Create(SingleCriteria<CompetitorEntity, OpportunityEntity> criteria)
		{
			// This path takes both ids from the parent opportunity; the competitor id is not
			// loaded here, so it keeps whatever InitializeIdentityFields left until a caller
			// assigns one.
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty<Guid>(OpportunityIdProperty, criteria.Value.OpportunityId);
			LoadProperty<Guid>(CustomerIdProperty, criteria.Value.CustomerId.Id);
			// LoadProperty skips rule checks, so rules run once here after all values are in
			// place, and broken rules are known as soon as the entity exists.
			BusinessRules.CheckRules();
		}

		[RunLocal()]
		protected void Child_Create(CriteriaCreateCompetitor criteria)
		{
			// All three keys come from the criteria object, which the list's NewItem overload with
			// explicit ids builds.
			InitializeIdentityFields();
			InitializeLists();
			LoadProperty<Guid>(OpportunityIdProperty, criteria.OpportunityId);
			LoadProperty<Guid>(CustomerIdProperty, criteria.CustomerId);
			LoadProperty<IdentityField<Guid>>(CompetitorIdProperty, criteria.CompetitorId);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Values are loaded without rule checks, then rules run once over the loaded state.
		/// </summary>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			InitializeIdentityFields();
			InitializeLists();
			Fetch(reader);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Column names must match the list query; CompetitorId and Name together form the identity
		/// field, so a reader without a Name column cannot fill it.
		/// </summary>
		private void Fetch(CPSafeDataReader reader)
		{
			LoadProperty<Guid>(CustomerIdProperty, reader.GetGuid("CustomerId"));
			LoadProperty<Guid>(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
			LoadProperty<IdentityField<Guid>>(CompetitorIdProperty, reader.GetIdentityField("CompetitorId", "Name"));
		}

		/// <summary>
		/// The insert is skipped when an identical row already exists, so saving a competitor that
		/// is already linked adds no second row. The command joins the caller's connection and
		/// transaction, so it commits or rolls back with the rest of the save.
		/// </summary>
		protected void Child_Insert(DbTransaction tx)
		{
			if (!this.CompetitorExists(tx))
			{
				SqlDatabase database = CPUtilities.CreateDatabase();
				StringBuilder commandText = new StringBuilder();

				commandText.Append(@"INSERT INTO  [OpportunityCompetitors] (");
				commandText.Append(@"             CustomerId ");
				commandText.Append(@"            ,OpportunityId ");
				commandText.Append(@"            ,CompetitorId ");
				commandText.Append(@") VALUES (");
				commandText.Append(@"             @CustomerId ");
				commandText.Append(@"            ,@OpportunityId ");
				commandText.Append(@"            ,@CompetitorId ");
				commandText.Append(@")");

				using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
				{
					command.Connection = tx.Connection; command.Transaction = tx;
					database.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
					database.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty<Guid>(OpportunityIdProperty));
					// Only the Guid part of the identity field is stored; the competitor name is
					// not written to this table.
					database.AddInParameter(command, "@CompetitorId", DbType.Guid, ReadProperty<IdentityField<Guid>>(CompetitorIdProperty).Id);
					command.ExecuteNonQuery();
				}
			}
			// Called whether or not the insert ran.
			FieldManager.UpdateChildren(tx);
		}

		/// <summary>
		/// Returns true when at least one row matches all three ids; the query runs on the caller's
		/// transaction, and NOLOCK lets it read without taking shared locks.
		/// </summary>
		private bool CompetitorExists(DbTransaction tx)
		{
			SqlDatabase database = CPUtilities.CreateDatabase();
			StringBuilder commandText = new StringBuilder();
			commandText.Append(@"SELECT CompetitorId FROM OpportunityCompetitors WITH (NOLOCK) ");
			commandText.Append(@"WHERE CustomerId = @CustomerId ");
			commandText.Append(@"    AND OpportunityId = @OpportunityId AND CompetitorId = @CompetitorId");

			using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
			{
				command.Connection = tx.Connection; command.Transaction = tx;
				database.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
				database.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty<Guid>(OpportunityIdProperty));
				database.AddInParameter(command, "@CompetitorId", DbType.Guid, ReadProperty<IdentityField<Guid>>(CompetitorIdProperty).Id);

				// Only the existence of a first row matters; the reader is closed before
				// returning, so the shared connection is free for the insert that may follow.
				CPSafeDataReader reader = new CPSafeDataReader(command.ExecuteReader());
				bool exists = false;
				if(reader.Read())
					exists = true;
				reader.Close();
				return exists;
			}
		}

		/// <summary>
		/// Nothing is written for an existing entity, so changing a key property after a fetch is
		/// not persisted; a changed link only reaches the database as a delete of the old entity
		/// plus an insert of a new one.
		/// </summary>
		protected void Child_Update(DbTransaction tx)
		{
			//Do nothing since we don't update.
		}

		/// <summary>
		/// Removes the row matching all three current key values; if no row matches,
		/// ExecuteNonQuery affects nothing and its count is ignored.
		/// </summary>
		protected void Child_DeleteSelf(DbTransaction tx)
		{
			SqlDatabase database = CPUtilities.CreateDatabase();
			StringBuilder commandText = new StringBuilder();
			commandText.Append(@"DELETE FROM OpportunityCompetitors ");
			commandText.Append(@"WHERE  CustomerId = @CustomerId ");
			commandText.Append(@"       AND OpportunityId = @OpportunityId ");
			commandText.Append(@"       AND CompetitorId = @CompetitorId ");

			using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
			{
				command.Connection = tx.Connection; command.Transaction = tx;
				database.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty<Guid>(CustomerIdProperty));
				database.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty<Guid>(OpportunityIdProperty));
				database.AddInParameter(command, "@CompetitorId", DbType.Guid, ReadProperty<IdentityField<Guid>>(CompetitorIdProperty).Id);
				command.ExecuteNonQuery();
			}
		}
		#endregion
	}
}

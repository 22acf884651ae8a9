using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Rules;

namespace Albezo.BusinessServices.Opportunity
{
	#region Business Object

	/// <summary>
	/// OpportunityCustomerHistoryEntity (editable child object).
	/// </summary>
	/// <remarks>
	/// This class is an item of <see cref="OpportunityCustomerHistoryEntityList"/> collection.
	/// </remarks>
	[Serializable]
	public class OpportunityCustomerHistoryEntity : CPBusinessBase<OpportunityCustomerHistoryEntity>
	{
	#region Business Properties

		public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
		public System.Guid CustomerId
		{
			get { return GetProperty<System.Guid>(CustomerIdProperty); }
            set { SetProperty<System.Guid>(CustomerIdProperty, value); }
		}

		public static readonly PropertyInfo<System.Guid> HistoryIdProperty = RegisterProperty<System.Guid>(c => c.HistoryId);
		public System.Guid HistoryId
		{
			get { return GetProperty<System.Guid>(HistoryIdProperty); }
            set { SetProperty<System.Guid>(HistoryIdProperty, value); }
		}

		public static readonly PropertyInfo<System.Guid> ReferenceIdProperty = RegisterProperty<System.Guid>(c => c.ReferenceId);
		public System.Guid ReferenceId
		{
			get { return GetProperty<System.Guid>(ReferenceIdProperty); }
            set { SetProperty<System.Guid>(ReferenceIdProperty, value); }
		}

		public static readonly PropertyInfo<System.String> CustomerHistoryTypeProperty = RegisterProperty<System.String>(c => c.CustomerHistoryType);
		public System.String CustomerHistoryType
		{
			get { return GetProperty<System.String>(CustomerHistoryTypeProperty); }
            set { SetProperty<System.String>(CustomerHistoryTypeProperty, value); }
		}

		public static readonly PropertyInfo<System.String> TraceProperty = RegisterProperty<System.String>(c => c.Trace);
		public System.String Trace
		{
			get { return GetProperty<System.String>(TraceProperty); }
            set { SetProperty<System.String>(TraceProperty, value); }
		}

		public static readonly PropertyInfo<System.String> CommentsProperty = RegisterProperty<System.String>(c => c.Comments);
		public System.String Comments
		{
			get { return GetProperty<System.String>(CommentsProperty); }
            set { SetProperty<System.String>(CommentsProperty, value); }
		}

		public static readonly PropertyInfo<System.Int32> FilterProperty = RegisterProperty<System.Int32>(c => c.Filter);
		public System.Int32 Filter
		{
			get { return GetProperty<System.Int32>(FilterProperty); }
            set { SetProperty<System.Int32>(FilterProperty, value); }
		}

		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
		public SmartDate CreatedOn
		{
			get { return GetProperty<SmartDate>(CreatedOnProperty); }
            set { SetProperty<SmartDate>(CreatedOnProperty, value); }
		}

		public static readonly PropertyInfo<System.Guid> CreatedByProperty = RegisterProperty<System.Guid>(c => c.CreatedBy);
		public System.Guid CreatedBy
		{
			get { return GetProperty<System.Guid>(CreatedByProperty); }
            set { SetProperty<System.Guid>(CreatedByProperty, value); }
		}

		#endregion

		#region Constructor

        public OpportunityCustomerHistoryEntity()
		{
			/* Do not use the constructor to set default values for properties. The constructor is not called when the business object is
			 * deserialized. Instead, the data portal calls the applicable Child_Create method. */
             
			DisableIEditableObject = true;
		}

		#endregion

		#region Factory Methods

        internal static OpportunityCustomerHistoryEntity GetItem(CPSafeDataReader reader)
		{
            return DataPortal.FetchChild<OpportunityCustomerHistoryEntity>(reader);
		}

		#endregion

		#region Extensibility Method Calls
        protected void InitializeLists()
        {
        }
		#endregion

		#region Data Access

		#region Create

		/// <summary>
		/// Create by criteria.
		/// </summary>
		protected void Child_Create(SingleCriteria<OpportunityCustomerHistoryEntity, object> criteria)
		{
		    InitializeIdentityFields();
            InitializeLists();

            LoadProperty<System.Guid>(HistoryIdProperty, System.Guid.NewGuid());
            if (criteria.Value is OpportunityEntity)
            {
                OpportunityEntity opportunityEntity = criteria.Value as OpportunityEntity;
                LoadProperty<System.Guid>(CustomerIdProperty, opportunityEntity.CustomerId.Id);
                LoadProperty<System.Guid>(ReferenceIdProperty, opportunityEntity.OpportunityId);
                LoadProperty<System.String>(CustomerHistoryTypeProperty, "Opportunity");
            }

		    BusinessRules.CheckRules();
		}
        protected void Child_Create(CriteriaCreateHistory criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty<System.Guid>(HistoryIdProperty, System.Guid.NewGuid());
            LoadProperty<System.Guid>(CustomerIdProperty, criteria.CustomerId);
            LoadProperty<System.Guid>(ReferenceIdProperty, criteria.ReferenceId);
            LoadProperty<System.String>(CustomerHistoryTypeProperty, "Opportunity");

            BusinessRules.CheckRules();
        }
		#endregion

		#region Fetch

		/// <summary>
		/// Load.
		/// </summary>
		/// <param name="reader">Data Reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

			Fetch(reader);
			BusinessRules.CheckRules();
		}

		protected void Fetch(CPSafeDataReader reader)
		{
            LoadProperty<System.String>(TraceProperty, reader.GetString("Trace"));
            LoadProperty<System.String>(CommentsProperty, reader.GetString("Comments"));
            LoadProperty<SmartDate>(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
		}

		#endregion

		#region Insert

		/// <summary>
		/// Insert.
		/// </summary>
		protected void Child_Insert(DbTransaction tx)
		{
			var database = CPUtilities.CreateDatabase();
			
            var sqlStringBuilder = new System.Text.StringBuilder();
            sqlStringBuilder.Append("SELECT  TOP 1 1 ");
            sqlStringBuilder.Append("FROM    dbo.ServerSettings WITH (NOLOCK) ");
            sqlStringBuilder.Append("WHERE   CustomerHistoryTracking = 1 ");

            DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sqlStringBuilder.ToString());
            dbCommand.Connection = tx.Connection;

            using (var reader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
            {
                dbCommand.Dispose();

                if (reader.Read())
                {
                    sqlStringBuilder = new System.Text.StringBuilder();
                    sqlStringBuilder.Append("INSERT INTO CustomerHistory ");
                    sqlStringBuilder.Append("           (CustomerId, ");
                    sqlStringBuilder.Append("            HistoryId, ");
                    sqlStringBuilder.Append("            ReferenceId, ");
                    sqlStringBuilder.Append("            CustomerHistoryType, ");
                    sqlStringBuilder.Append("            Filter, ");
                    sqlStringBuilder.Append("            Trace, ");
                    sqlStringBuilder.Append("            Comments, ");
                    sqlStringBuilder.Append("            CreatedOn, ");
                    sqlStringBuilder.Append("            CreatedBy) ");
                    sqlStringBuilder.Append("VALUES     ( ");
                    sqlStringBuilder.Append("                @CustomerId, ");
                    sqlStringBuilder.Append("                @HistoryId, ");
                    sqlStringBuilder.Append("                @ReferenceId, ");
                    sqlStringBuilder.Append("                @CustomerHistoryType, ");
                    sqlStringBuilder.Append("                @Filter, ");
                    sqlStringBuilder.Append("                @Trace, ");
                    sqlStringBuilder.Append("                @Comments, ");
                    sqlStringBuilder.Append("                GETDATE(), ");
                    sqlStringBuilder.Append("                @CreatedBy ");
                    sqlStringBuilder.Append(")");

                    using (dbCommand = CPUtilities.GetSqlStringCommand(database, sqlStringBuilder.ToString()))
                    {
                        dbCommand.Connection = tx.Connection;
                        dbCommand.Transaction = tx;

                        database.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ReadProperty<System.Guid>(CustomerIdProperty));
                        database.AddInParameter(dbCommand, "@HistoryId", DbType.Guid, ReadProperty<System.Guid>(HistoryIdProperty));
                        database.AddInParameter(dbCommand, "@ReferenceId", DbType.Guid, ReadProperty<System.Guid>(ReferenceIdProperty));
                        database.AddInParameter(dbCommand, "@CustomerHistoryType", DbType.String, ReadProperty<System.String>(CustomerHistoryTypeProperty));
                        database.AddInParameter(dbCommand, "@Filter", DbType.Int32, ReadProperty<System.Int32>(FilterProperty));
                        database.AddInParameter(dbCommand, "@Trace", DbType.String, ReadProperty<System.String>(TraceProperty));
                        database.AddInParameter(dbCommand, "@Comments", DbType.String, ReadProperty<System.String>(CommentsProperty));
                        database.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty<System.Guid>(CreatedByProperty));
                        dbCommand.ExecuteNonQuery();
                    }
                }
            }
		}

		#endregion

		#region Update

		/// <summary>
		/// Update.
		/// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            FieldManager.UpdateChildren(new object[] { tx });
        }

		#endregion

		#region Cascade Delete

		protected void Child_DeleteSelf(DbTransaction tx)
		{
		}

		#endregion

		#region Delete

		protected void Child_Delete(DbTransaction tx)
		{
		}

		#endregion

		#endregion
        #region Nested DTO's
		[Serializable]
		protected internal class CriteriaCreateHistory : CPCriteriaBase<CriteriaCreateHistory>
		{
			public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
			internal System.Guid CustomerId
			{
				get { return ReadProperty<System.Guid>(CustomerIdProperty); }
				set { LoadProperty<System.Guid>(CustomerIdProperty, value); }
			}

			public static readonly PropertyInfo<System.Guid> ReferenceIdProperty = RegisterProperty<System.Guid>(c => c.ReferenceId);
			internal System.Guid ReferenceId
			{
				get { return ReadProperty<System.Guid>(ReferenceIdProperty); }
				set { LoadProperty<System.Guid>(ReferenceIdProperty, value); }
			}

			internal CriteriaCreateHistory()
			{
			}
			
            internal CriteriaCreateHistory(System.Guid customerId, System.Guid referenceId)
			{
				this.CustomerId = customerId;
                this.ReferenceId = referenceId;
			}
        }

        #endregion

    }
	#endregion
}

using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.BusinessServices.Opportunity
{
	#region Business Object

	/// <summary>
	/// OpportunityCustomerHistoryEntityList (editable child list).
	/// </summary>
	/// <remarks>
    /// The items of the collection are <see cref="OpportunityCustomerHistoryEntity"/> objects.
	/// </remarks>
	[Serializable]
	public class OpportunityCustomerHistoryEntityList : CPBusinessListBase<OpportunityCustomerHistoryEntityList, OpportunityCustomerHistoryEntity>
	{
	#region Factory Methods

        public OpportunityCustomerHistoryEntity NewItem()
        {
            var item = DataPortal.CreateChild<OpportunityCustomerHistoryEntity>(new SingleCriteria<OpportunityCustomerHistoryEntity, object>(Parent));
            this.Add(item);
            return item;
        }

        public OpportunityCustomerHistoryEntity NewItem(System.Guid customerId, System.Guid opportunityId)
        {
            var item = DataPortal.CreateChild<OpportunityCustomerHistoryEntity>(new OpportunityCustomerHistoryEntity.CriteriaCreateHistory(customerId, opportunityId));
            this.Add(item);
            return item;
        }
        internal static OpportunityCustomerHistoryEntityList NewList()
        {
            return new OpportunityCustomerHistoryEntityList();
        }

        internal static OpportunityCustomerHistoryEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<OpportunityCustomerHistoryEntityList>(reader);
        }

        public static OpportunityCustomerHistoryEntityList GetCustomerHistoryList(System.Guid referenceId, int filter)
        {
            return DataPortal.Fetch<OpportunityCustomerHistoryEntityList>(new CriteriaGetCustomerHistory(referenceId, filter));
        }
        
        [Serializable]
        protected internal class CriteriaGetCustomerHistory : CPCriteriaBase<CriteriaGetCustomerHistory>
        {
            public static readonly PropertyInfo<System.Guid> ReferenceIdProperty = RegisterProperty<System.Guid>(c => c.ReferenceId);
            internal System.Guid ReferenceId
            {
                get { return ReadProperty<System.Guid>(ReferenceIdProperty); }
                set { LoadProperty<System.Guid>(ReferenceIdProperty, value); }
            }

            public static readonly PropertyInfo<int> FilterProperty = RegisterProperty<int>(c => c.Filter);
            internal int Filter
            {
                get { return ReadProperty<int>(FilterProperty); }
                set { LoadProperty<int>(FilterProperty, value); }
            }

            internal CriteriaGetCustomerHistory()
            {
            }

            internal CriteriaGetCustomerHistory(System.Guid referenceId, int filter)
            {
                this.ReferenceId = referenceId;
                this.Filter = filter;
            }
        }
        protected void DataPortal_Fetch(CriteriaGetCustomerHistory criteria)
        {
            var database = CPUtilities.CreateDatabase();

            var sqlStringBuilder = new System.Text.StringBuilder();
            sqlStringBuilder.Append("SELECT   Trace, ");
            sqlStringBuilder.Append("         Comments, ");
            sqlStringBuilder.Append("         CreatedOn ");
            sqlStringBuilder.Append("FROM     CustomerHistory WITH (NOLOCK) ");
            sqlStringBuilder.Append("WHERE    ReferenceId = @ReferenceId ");
            sqlStringBuilder.Append("         AND Filter = @Filter ");
            sqlStringBuilder.Append("ORDER BY CreatedOn");

            using (var dbCommand = CPUtilities.GetSqlStringCommand(database, sqlStringBuilder.ToString()))
            {
                database.AddInParameter(dbCommand, "@ReferenceId", DbType.Guid, criteria.ReferenceId);
                database.AddInParameter(dbCommand, "@Filter", DbType.Int32, criteria.Filter);
                using (var reader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        this.Add(OpportunityCustomerHistoryEntity.GetItem(reader));
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }
        
		#endregion

		#region Data Access

		/// <summary>
		/// Loads a <see cref="OpportunityCustomerHistoryEntityList"/> collection.
		/// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(OpportunityCustomerHistoryEntity.GetItem(reader));
            }
            this.RaiseListChangedEvents = true;
        }

        protected override void DataPortal_Update()
		{

            using (var dbConnection = (System.Data.SqlClient.SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                dbConnection.Open();
                var tx = dbConnection.BeginTransaction();
                try
                {
                    Child_Update(tx);

                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                finally
                {
                    dbConnection.Close();
                }
            }
		}

		#endregion
	}

	#endregion
}

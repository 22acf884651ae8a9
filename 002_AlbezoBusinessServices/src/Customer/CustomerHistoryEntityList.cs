/*
 * Holds the history records of one customer or contact as a child collection. Items are fetched
 * through two criteria classes: one matches CustomerId and the other matches ReferenceId, and each
 * also requires an exact Filter value. Rows come back ordered by CreatedOn, and each is turned
 * into an item by CustomerHistoryEntity.GetHistoryEntity, which reads only Trace, Comments and
 * CreatedOn. New records are added with NewHistoryItem and inserted later when the parent saves.
 */
using System;
using System.Data;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Customer
{
    #region CustomerHistoryEntityList

    [Serializable()]
    public class CustomerHistoryEntityList : CPBusinessListBase<CustomerHistoryEntityList 
		, CustomerHistoryEntity>, IMetadata
    {
        #region Collection Methods

        /// <summary>
        /// Creates a child with a new HistoryId bound to customerId and adds it so that it is
        /// inserted when the list is saved; the caller fills the remaining fields through the
        /// returned item.
        /// </summary>
        public CustomerHistoryEntity NewHistoryItem(Guid customerId)
        {
			CustomerHistoryEntity item = DataPortal.CreateChild<CustomerHistoryEntity>(new SingleCriteria<CustomerHistoryEntity, Guid>(customerId));
            this.Add(item);
            return item;
        }
        #endregion

             

        #region Factory Methods

        public MetaDataEntityList MetaData
        {
            get
            {
                return new MetadataCache().Get("CustomerHistoryEntity");
            }
        }

        public CustomerHistoryEntityList()
		{
			MarkAsChild();
		}

		/// <summary>
		/// Returns an empty list without touching the database.
		/// </summary>
		internal static CustomerHistoryEntityList NewList()
		{
			return new CustomerHistoryEntityList();
		}


		internal static CustomerHistoryEntityList GetHistories(Guid customerId, int filter)
		{
			return DataPortal.Fetch<CustomerHistoryEntityList>(new CriteriaGetHistories(customerId, filter));
		}
		/// <summary>
		/// Looks up rows whose ReferenceId equals contactId, not rows matched by CustomerId.
		/// </summary>
		internal static CustomerHistoryEntityList GetContactHistories(Guid contactId, int filter)
		{
			return DataPortal.Fetch<CustomerHistoryEntityList>(new CriteriaGetContactHistories(contactId, filter));
		}

		internal static CustomerHistoryEntityList GetHistoryEntityList(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<CustomerHistoryEntityList>(reader);
		}

		/// <summary>
		/// Reads the supplied reader to its end, adding one item per row; list change events are
		/// off during the load so bound controls are not notified once per Add.
		/// </summary>
		protected void Child_Fetch(Albezo.CommonServices.BO.Data.CPSafeDataReader reader)
		{
			this.RaiseListChangedEvents = false;

			while (reader.Read())
			{
				this.Add(CustomerHistoryEntity.GetHistoryEntity(reader));
			}

			this.RaiseListChangedEvents = true;
		}

		/// <summary>
		/// Filter must match exactly; for example, a customer with filter 2 gets only that
		/// customer's rows stored with Filter 2, oldest first.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetHistories criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
			
			sb.Append("SELECT   Trace, ");
			sb.Append("         Comments, ");
			sb.Append("         CreatedOn ");
			sb.Append("FROM     CustomerHistory WITH (NOLOCK) ");
			sb.Append("WHERE    CustomerId = @CustomerId ");
			sb.Append("         AND Filter = @Filter ");
			sb.Append("ORDER BY CreatedOn");

			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
				db.AddInParameter(dbCommand, "@Filter", DbType.Int32, criteria.Filter);

				using (Albezo.CommonServices.BO.Data.CPSafeDataReader reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					this.RaiseListChangedEvents = false;

					while (reader.Read())
					{
						this.Add(CustomerHistoryEntity.GetHistoryEntity(reader));
					}

					this.RaiseListChangedEvents = true;
				}
			}
		}

		protected void DataPortal_Fetch(CriteriaGetContactHistories criteria)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

			sb.Append("SELECT   Trace, ");
			sb.Append("         Comments, ");
			sb.Append("         CreatedOn ");
			sb.Append("FROM     CustomerHistory WITH (NOLOCK) ");
			sb.Append("WHERE    ReferenceId = @ReferenceId ");
			sb.Append("         AND Filter = @Filter ");
			sb.Append("ORDER BY CreatedOn");

			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
			{
				db.AddInParameter(dbCommand, "@ReferenceId", DbType.Guid, criteria.ContactId);
				db.AddInParameter(dbCommand, "@Filter", DbType.Int32, criteria.Filter);

				using (Albezo.CommonServices.BO.Data.CPSafeDataReader reader = new Albezo.CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					this.RaiseListChangedEvents = false;

					while (reader.Read())
					{
						this.Add(CustomerHistoryEntity.GetHistoryEntity(reader));
					}

					this.RaiseListChangedEvents = true;
				}
			}
		}

		/// <summary>
		/// The criteria class is serializable so it can travel through the data portal; values are
		/// stored with LoadProperty, which skips rule checks.
		/// </summary>
		[Serializable]
		protected internal class CriteriaGetHistories : CPCriteriaBase<CriteriaGetHistories>
		{

			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
			internal Guid CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}
			public static readonly PropertyInfo<int> FilterProperty = RegisterProperty<int>(c => c.Filter);
			internal int Filter
			{
				get { return ReadProperty(FilterProperty); }
				set { LoadProperty(FilterProperty, value); }
			}

            internal CriteriaGetHistories() { }

            internal CriteriaGetHistories(Guid customerId, int filter)
            {
				CustomerId = customerId;
				Filter = filter;
            }
		}

		[Serializable]
		protected internal class CriteriaGetContactHistories : CPCriteriaBase<CriteriaGetContactHistories>
		{

			public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(c => c.ContactId);
			internal Guid ContactId
			{
				get { return ReadProperty(ContactIdProperty); }
				set { LoadProperty(ContactIdProperty, value); }
			}
			public static readonly PropertyInfo<int> FilterProperty = RegisterProperty<int>(c => c.Filter);
			internal int Filter
			{
				get { return ReadProperty(FilterProperty); }
				set { LoadProperty(FilterProperty, value); }
			}

			internal CriteriaGetContactHistories() { }

			internal CriteriaGetContactHistories(Guid contactId, int filter)
			{
				ContactId = contactId;
				Filter = filter;
			}
		}
		#endregion



    }
    #endregion

}

using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Data;
using System.Data.Common;
using System.Text;


namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// Provides a NameValueList of all Contact email addresses for a given Customer
	/// </summary>
	/// <remarks></remarks>
	[Serializable()]
	public class ContactEmailsNameValueList : CPNameValueListBase<Guid, string>
	{
		/// <summary>
		/// Gets a list of Contact emails Name/Value pairs
		/// </summary>
		/// <returns></returns>
		/// <remarks></remarks>
		public static ContactEmailsNameValueList GetContactEmails(Guid customerId)
		{
			// This list has no cache, so each call queries the database again.
			return DataPortal.Fetch<ContactEmailsNameValueList>(new SingleCriteria<ContactEmailsNameValueList, System.Guid>(customerId));
		}

		/// <summary>
		/// If no cache value was present then go fetch the data from the database.
		/// </summary>
		/// <param name="criteria"></param>
		/// <remarks></remarks>
		protected void DataPortal_Fetch(SingleCriteria<ContactEmailsNameValueList, Guid> criteria)
		{
			RaiseListChangedEvents = false;
			IsReadOnly = false;
			SqlDatabase contactsDB = CPUtilities.CreateDatabase();
			StringBuilder sb = new StringBuilder();

			sb.Append("SELECT ContactId, Email1 ");
			sb.Append("FROM Contact WITH (NOLOCK) ");
			// Only contacts that are not deleted and have an e-mail address are listed, so a
			// customer with none of those gives an empty list and not an error.
			sb.Append("WHERE CustomerId=@CustomerId AND Deleted = 0x0 AND Email1 IS NOT NULL ");
			sb.Append("ORDER BY Email1 ");
			using (DbCommand out_cmd = CPUtilities.GetSqlStringCommand(contactsDB, sb.ToString()))
			{
				// Build statement
				contactsDB.AddInParameter(out_cmd, "@CustomerId", DbType.Guid, criteria.Value);

				//// Get results set
				using (var dataReader = new CPSafeDataReader(contactsDB.ExecuteReader(out_cmd)))
				{
					while (dataReader.Read())
					{
						// The contact id is the key and the e-mail is the value; the rows come
						// sorted by address, so the list comes out in that order.
						this.Add(new NameValuePair(dataReader.GetGuid("ContactId"), dataReader.GetString("Email1")));
					}
				}
			}

			// Set readonly and fire off the list changed events.
			IsReadOnly = true;
			RaiseListChangedEvents = true;
		}
	}
}

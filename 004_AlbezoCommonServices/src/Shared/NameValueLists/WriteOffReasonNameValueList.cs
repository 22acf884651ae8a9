/*
 * Loads the write-off reasons for one billing office as a read-only list of id/description pairs,
 * in the language held in the CSLA global context. GetBOWriteOffReasons wraps the office id in a
 * SingleCriteria. The data portal passes it to DataPortal_Fetch, which runs a stored procedure and
 * adds one pair per returned row.
 */
namespace Albezo.CommonServices.Shared.NameValueLists;

using System;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

/// <summary>
/// ReadOnly NameValueListBase
/// Returns a list for WriteOffReasons.
/// </summary>
[Serializable()]
public class WriteOffReasonNameValueList : CPNameValueListBase<Guid, string>
{
	#region Factory Methods

	#region	GetBOWriteOffReasons
    public static WriteOffReasonNameValueList GetBOWriteOffReasons(System.Guid billingOfficeId)
	{
        return Csla.DataPortal.Fetch<WriteOffReasonNameValueList>(new Csla.SingleCriteria<WriteOffReasonNameValueList,System.Guid>(billingOfficeId));
	}
	#endregion
	#endregion

	#region Data Access


	/// <summary>
	/// Called when [fetch].
	/// </summary>
    protected void DataPortal_Fetch(Csla.SingleCriteria<WriteOffReasonNameValueList,System.Guid> criteria)
	{

		this.RaiseListChangedEvents = false;
		this.IsReadOnly = false;
		SqlDatabase oDB = CPUtilities.CreateDatabase();

		using (System.Data.Common.DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDB, "Invoice_loadWOReason"))
		{
			oDB.AddInParameter(oCommand, "@BillingOfficeId", System.Data.DbType.Guid, criteria.Value);
			// Precondition: GlobalContext must hold a "Language" entry before the fetch, since
			// ToString is called on it directly.
			oDB.AddInParameter(oCommand, "@Language", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString());

			using (CPSafeDataReader dr = new CPSafeDataReader(oDB.ExecuteReader(oCommand)))
			{
				while (dr.Read())
				{
					// The key is ReasonId and the value is the Description text; each row read
					// becomes exactly one entry.
					this.Add(new NameValuePair(dr.GetGuid("ReasonId"), dr.GetString("Description")));
				}
			}
		}
		this.IsReadOnly = true;
		this.RaiseListChangedEvents = true;
	}
	#endregion

}

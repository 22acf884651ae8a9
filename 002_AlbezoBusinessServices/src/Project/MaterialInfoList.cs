/*
 * Builds the read-only list of a project's non-deleted materials. GetItems wraps the project id in
 * a SingleCriteria, and the child data portal picks the Child_Fetch overload by argument type. The
 * criteria overload queries the database itself, while GetItem passes an existing reader to the
 * other overload. Both loops add one MaterialInfo per row until Read returns false.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.Sql;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Project
{	
	[Serializable()]
	public class MaterialInfoList : CPReadOnlyListBase<MaterialInfoList, MaterialInfo>
	{
		#region "Authorization Rules"
		#endregion
		
		#region "Factory Methods"

		/// <summary>
		/// Returns an empty list without touching the data portal or the database.
		/// </summary>
		internal static MaterialInfoList NewList()
		{
			return new MaterialInfoList();
		}
		
		public static MaterialInfoList GetItems(Guid projectId)
		{
			return DataPortal.FetchChild<MaterialInfoList>(new SingleCriteria<MaterialInfoList, Guid>(projectId));
		}

        internal static MaterialInfoList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<MaterialInfoList>(reader);
        }


		protected void Child_Fetch(CPSafeDataReader reader)
		{
            // Change notifications stay off during the load so that no Add raises an event.
            // IsReadOnly is lifted because a CSLA read-only list rejects Add, and both settings
            // are restored after the last row.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                this.Add(MaterialInfo.GetMaterialInfo(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
		}

		protected void Child_Fetch(SingleCriteria<MaterialInfoList, Guid> criteria)
		{
			SqlDatabase myDB = CPUtilities.CreateDatabase();
			// The inner joins drop materials whose product or project row is missing, while the
			// left join keeps materials that have no matching creator. Deleted = 0x0 skips
			// soft-deleted rows, and NOLOCK reads without taking shared locks.
			var sqlStatement = @"SELECT M.ProjectId,
                           p.Name as ProjectName,
                           Pr.ProductId,
                           Pr.ProductName,
                           M.MaterialDate,
                           M.Quantity
                             * M.NegotiatedCost AS Amount,
                           M.NegotiatedCur,
                           M.MaterialID,
                           M.CreatedBy,
                           CreatedBy.Name CreatedByName
                    FROM   Materials M WITH (NOLOCK)
                           INNER JOIN Product pr WITH (NOLOCK)
                             ON Pr.ProductId = M.ProductId
                           LEFT OUTER JOIN Resources createdBy WITH (NOLOCK)
                             ON M.createdBy = createdBy.ResourceId
                           INNER JOIN Project p WITH (NOLOCK)
                             ON p.ProjectId = M.ProjectId
                    WHERE  M.ProjectId = @ProjectId
                           AND M.Deleted = 0x0";

			using (DbCommand myCommand = CPUtilities.GetSqlStringCommand(myDB, sqlStatement.ToString()))
			{	
				myDB.AddInParameter(myCommand, "@ProjectId", DbType.Guid, criteria.Value);				
				using (var reader = new CPSafeDataReader(myDB.ExecuteReader(myCommand)))
                {
                  RaiseListChangedEvents = false;
                  IsReadOnly = false;
	
	              while (reader.Read())
	              {
	                 this.Add(MaterialInfo.GetMaterialInfo(reader));
	              }
                  IsReadOnly = true;
                  RaiseListChangedEvents = true;
                }
            }
		}
		#endregion
	}
}

/*
 * Lists the portfolios that contain a given project and that the logged-in user may access.
 * GetItems passes the project id as a SingleCriteria, and the child data portal routes it to the
 * Child_Fetch overload that runs the query. GetItem instead hands an open reader to the overload
 * that only reads rows. Either way, each row becomes one PortfolioMemberInfo, added while the list
 * is briefly writable.
 */
using System.Data.Sql;
using System.Data;
using System.Data.Common;

using Csla;

using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Project
{	
	[Serializable()]
	public class PortfolioMemberInfoList : CPReadOnlyListBase<PortfolioMemberInfoList, PortfolioMemberInfo>
	{
		#region "Authorization Rules"
		#endregion
		
		#region "Factory Methods"

		internal static PortfolioMemberInfoList NewList()
		{
			return new PortfolioMemberInfoList();
		}
		
		/// <summary>
		/// The parameter is matched against portfolioitems.portfolioitemid, so a project id selects
		/// the portfolios holding that project, sorted by portfolio name.
		/// </summary>
		public static PortfolioMemberInfoList GetItems(Guid projectId)
		{
			return DataPortal.FetchChild<PortfolioMemberInfoList>(new SingleCriteria<PortfolioMemberInfoList, Guid>(projectId));
		}

        internal static PortfolioMemberInfoList GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<PortfolioMemberInfoList>(reader);
        }


		protected void Child_Fetch(CPSafeDataReader reader)
		{
            // Adds every remaining row of the caller's reader. Events are suppressed and the
            // read-only lock is lifted only for the duration of the loop.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            while (reader.Read())
            {
                this.Add(PortfolioMemberInfo.GetPortfolioMemberInfo(reader));
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
		}

		protected void Child_Fetch(SingleCriteria<PortfolioMemberInfoList, Guid> criteria)
		{
			SqlDatabase myDB = CPUtilities.CreateDatabase();

			// Rows survive only if the item and its portfolio are not deleted, and the portfolio's
			// creator, category and project rows exist. AccessCheck_Portfolio must also mark the
			// portfolio accessible for the current resource.
			var sqlStatement =
			@"
            SELECT   i.portfolioitemid, 
                     p.portfolioid, 
                     p.name, 
                     p.DESCRIPTION, 
                     r.ResourceId as CreatedById,
                     r.Name as CreatedByName,
                     r.ResourceId as ManagerId,
                     r.Name AS ManagerName, 
                     p.portfoliocategoryid,
                     pc.Name as PortfolioCategoryName,
                     prj.ProjectId,
                     prj.Name as ProjectName
            FROM     portfolioitems i WITH (NOLOCK) 
                     INNER JOIN portfolio p WITH (NOLOCK) 
                       ON p.portfolioid = i.portfolioid 
                          AND p.deleted = 0x0 
                     INNER JOIN resources r WITH (NOLOCK) 
                       ON p.createdby = r.resourceid 
                     INNER JOIN PortfolioCategory pc WITH (NOLOCK)
                       ON pc.PortfolioCategoryId = p.PortfolioCategoryId
                     INNER JOIN Project prj WITH (NOLOCK)
                       ON prj.ProjectId = i.PortfolioItemId
                     INNER JOIN AccessCheck_Portfolio acp
                       ON acp.PortfolioId = p.PortfolioId
            WHERE    i.deleted = 0x0 
                     AND i.portfolioitemid = @ProjectId 
                     AND acp.ResourceID = @ResourceId
                     AND acp.Accessible = 0x01
            ORDER BY p.name";

			using (DbCommand myCommand = CPUtilities.GetSqlStringCommand(myDB, sqlStatement))
			{	
				myDB.AddInParameter(myCommand, "@ProjectId", DbType.Guid, criteria.Value);	
				// The current user's id is taken from CSLA's GlobalContext under LoggedInUser and
				// parsed with new Guid, so it must be set before the call. A missing entry makes
				// ToString throw NullReferenceException, and text that is not a Guid throws
				// FormatException.
				myDB.AddInParameter(myCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));				
				using (var reader = new CPSafeDataReader(myDB.ExecuteReader(myCommand)))
                {
                  RaiseListChangedEvents = false;
                  IsReadOnly = false;
	
	              while (reader.Read())
	              {
	                 this.Add(PortfolioMemberInfo.GetPortfolioMemberInfo(reader));
	              }
                  IsReadOnly = true;
                  RaiseListChangedEvents = true;
                }
            }
		}
		#endregion
	}
}

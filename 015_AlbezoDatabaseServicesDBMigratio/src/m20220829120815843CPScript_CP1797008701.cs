/*
 * Rewrites the stored Joins text of the Request provider row in RSWDataProviders, replacing the
 * whole FROM clause kept for it.
 */
using System;
using FluentMigrator;
using System.Data.SqlClient;

namespace Albezo.DatabaseServices.DBMigrations
{
    /// <summary>
    /// Executes SQL Script as a Migration
    /// </summary>	
    [Tags("CPScript")]
    [Migration(20220829120815843)]
    public class m20220829120815843CPScript_CP1797008701 : Migration
    {
        public override void Down()
        {
            throw new System.NotImplementedException();
        }

        public override void Up()
        {
            // The value is SQL saved as text and not run here, so @DemandType is bound by whatever
            // later runs it. The inner joins to Customer, Engagement and RequestType drop requests
            // that lack a match there. The outer joins keep the request and yield nulls. The Queue
            // join uses ResourceId when it is set and QueueId otherwise: a request with ResourceId
            // NULL and QueueId Q joins queue Q. Rows where Entity and Provider are not both
            // Request stay unchanged.
            Execute.Sql(@"     
UPDATE RSWDataProviders
  SET 
      [Joins] = 'FROM [~ResourceDemandItems] rdi WITH (NOLOCK)  
   INNER JOIN Request r WITH (NOLOCK) ON rdi.Entity_Name_Id=r.RequestId             
   AND rdi.EntityType = @DemandType  
   INNER JOIN Customer c WITH (NOLOCK) ON r.CustomerId=c.CustomerId  
   INNER JOIN Engagement e WITH (NOLOCK) ON r.EngagementId=e.EngagementId  
   INNER JOIN RequestType rt WITH (NOLOCK) ON r.RequestType=rt.Code  
   LEFT OUTER JOIN HelpDesk hd WITH (NOLOCK) ON r.HelpDeskId=hd.HelpDeskId  
   LEFT OUTER JOIN Resources a1 WITH (NOLOCK) ON r.ResourceId=a1.ResourceId     
   LEFT OUTER JOIN [Queue] q WITH (NOLOCK) ON ISNULL(r.ResourceId, r.QueueId)=q.QueueId  
   LEFT OUTER JOIN SC_RequestResources i1 WITH (NOLOCK) ON r.Initiator = i1.ResourceId  
   LEFT OUTER JOIN Request r2 WITH (NOLOCK) ON r.ParentRequestId = r2.RequestId  
   LEFT OUTER JOIN RequestPriority rp WITH (NOLOCK) ON r.RequestPriority=rp.Code  
   LEFT OUTER JOIN Product p WITH (NOLOCK) ON r.Product=p.ProductId  
   LEFT OUTER JOIN RequestCategory rc WITH (NOLOCK) ON r.RequestCategory=rc.Code  
   LEFT OUTER JOIN RequestStatus rs WITH (NOLOCK) ON r.RequestStatus=rs.Code  
   LEFT OUTER JOIN RequestSubCategory rsc WITH (NOLOCK) ON r.RequestSubCategory=rsc.Code  
   LEFT OUTER JOIN Resources rr WITH (NOLOCK) ON r.Responsible=rr.ResourceId  
   LEFT OUTER JOIN Resources cr WITH (NOLOCK) ON r.CreatedBy=cr.ResourceId  
   LEFT OUTER JOIN Resources ur WITH (NOLOCK) ON r.UpdatedBy=ur.ResourceId;'
WHERE Entity = 'Request'
      AND [Provider] = 'Request';
");
        }
    }
}

/*
 * Builds a workgroup-and-member tree for a resource manager in one SQL batch and returns it as
 * flat WorkgroupResourceDTO rows ordered by OBS. Each row carries its parent id, its own id, an
 * OBS sort key and a type flag: 'w' for a workgroup, 'r' for a resource.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Resources;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Class WorkgroupResourceRepository.
    /// </summary>
    public class WorkgroupResourceRepository: IWorkgroupResourceRepository
    {
        /// <summary>
        /// Workgroups come from FT_GetResManagersWorkGroups, minus deleted ones. A workgroup's
        /// parent is the row whose OBS equals its own OBS without the last six characters; if no
        /// such row exists, ParentId stays NULL. Members (non-historical, non-deleted) get the
        /// workgroup's OBS plus '.99999', so they sort after it. A resource in two workgroups
        /// appears twice.
        /// </summary>
        private const string query =
                "DECLARE @Workgroup TABLE\r\n(ParentId UNIQUEIDENTIFIER, \r\n ID       UNIQUEIDENTIFIER, \r\n OBS      VARCHAR(255)\r\n);\r\nINSERT INTO @Workgroup\r\n(ID, \r\n OBS\r\n)\r\n       SELECT tt.WorkgroupId, \r\n              tt.OBS\r\n       FROM FT_GetResManagersWorkGroups(@ResourceId) tt\r\n            INNER JOIN WorkGroup wg WITH(NOLOCK) ON tt.WorkgroupId = wg.WorkgroupId\r\n                                                    AND wg.Deleted = 0x0\r\n       ORDER BY LEN(tt.OBS), \r\n                tt.OBS, \r\n                wg.Name;\r\nUPDATE @Workgroup\r\n  SET \r\n      ParentId = tt.ID\r\nFROM @Workgroup wg1\r\n     CROSS APPLY\r\n(\r\n    SELECT wg2.ID\r\n    FROM @Workgroup wg2\r\n    WHERE wg2.OBS = LEFT(wg1.OBS, LEN(wg1.OBS) - 6)\r\n) tt;\r\nSELECT w.ParentId, \r\n       w.Id, \r\n       w.OBS, \r\n       'w' CPtype\r\nFROM @Workgroup w\r\nUNION ALL\r\nSELECT w.ID ParentId, \r\n       r.ResourceId Id, \r\n       w.OBS + '.99999', \r\n       'r' CPtype\r\nFROM Resources r WITH(NOLOCK)\r\n     INNER JOIN Workgroupmember wm WITH(NOLOCK) ON wm.ResourceId = r.ResourceId\r\n                                                   AND wm.Historical = 0x0\r\n                                                   AND r.Deleted = 0x0\r\n     INNER JOIN @Workgroup w ON w.Id = wm.WorkgroupId\r\nORDER BY OBS;";


        /// <summary>
        /// Gets the workgroup resource tree.
        /// </summary>
        /// <param name="resourceId">The resource identifier.</param>
        /// <returns>IEnumerable&lt;WorkgroupResourceDTO&gt;.</returns>
        public IEnumerable<WorkgroupResourceDTO> GetWorkgroupResourceTree(Guid resourceId)
        {

            using (var databaseConnection = ConnectionFactory.GetConnection())
            {
                var param = new
                {
                    ResourceId = resourceId,
                };

                // The anonymous object binds @ResourceId, and commandTimeout 0 lifts the time
                // limit under SqlClient. Columns map to DTO properties by name.
                var resourceForTimeGridDto = databaseConnection.Query<WorkgroupResourceDTO>(
                      query, param, commandTimeout: 0, commandType: CommandType.Text).ToList();
                return resourceForTimeGridDto;
            }
        }
    }
}

/*
 * Reads, deletes and writes rows of the cookies table keyed by resource id plus two object ids,
 * each call opening and disposing its own connection from ConnectionFactory. Reads use Dapper with
 * an inline query mapped to ServerCookieDTO, and deletes run an inline statement. Inserts and
 * updates both call one stored procedure and return the timestamp it hands back in an output
 * parameter.
 */
using System;
using System.Data;
using System.Linq;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.CommonServices.ServerCookie
{
    [Serializable]
    public class ServerCookieRepository : IServerCookieRepository
    {
        #region SQL Statements

        /// <summary>
        /// NOLOCK lets this read see uncommitted rows instead of waiting on writers' locks.
        /// </summary>
        private const string RetrievalQuery = @"
            SELECT c.rid, 
                   c.[ObjId], 
                   c.[ObjId2], 
                   c.xmlstr, 
                   c.updatedon 
            FROM   cookies c WITH (nolock) 
            WHERE  c.rid = @ResourceId 
                   AND c.[ObjId] = @ObjId 
                   AND c.[ObjId2] = @ObjId2 
        ";

        private const string DeleteServerCookieSql =
            @"
            DELETE   dbo.Cookies WITH (ROWLOCK) 
            WHERE   Rid = @ResourceId 
            AND     ObjId = @ObjId 
            AND     ObjId2 = @ObjId2
        ";

        /// <summary>
        /// Insert and Update call this procedure with identical parameters, so whether a row is
        /// added or changed is decided inside it.
        /// </summary>
        private const string InsertUpdateServerCookieSql = "daServerCookie_Create";
        #endregion


        public ServerCookieDTO Get(Guid resourceId, string objId, string objId2)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var criteria = new { ResourceId = resourceId, ObjId = objId, ObjId2 = objId2 };

                // SingleOrDefault throws if the key matches more than one row and yields null when
                // none match.
                var result = connection.Query<ServerCookieDTO>(RetrievalQuery, criteria)
                    .SingleOrDefault();

                if (result == null) return null;
                // Rid is set to the key the caller asked for rather than left to the column
                // mapping.
                result.Rid = resourceId;
                return result;
            }
        }

        public void Delete(Guid resourceId, string objId, string objId2)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var criteria = new { ResourceId = resourceId, ObjId = objId, ObjId2 = objId2 };
                // Matching no row is not an error here; Execute just affects zero rows.
                connection.Execute(DeleteServerCookieSql, criteria);
            }
        }

        public DateTime Insert(Guid resourceId, string objId, string objId2, string xmlStr)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var criteria = new DynamicParameters();
                criteria.Add("@Rid", resourceId);
                criteria.Add("@ObjId", objId);
                criteria.Add("@ObjId2", objId2);
                criteria.Add("@XmlStr", xmlStr);
                // DateTime.Today only seeds the output parameter; the value returned is whatever
                // the procedure writes back into it.
                criteria.Add("@UpdatedOn", DateTime.Today, null, ParameterDirection.Output);

                connection.Execute(InsertUpdateServerCookieSql, criteria, commandType: CommandType.StoredProcedure);
                return criteria.Get<DateTime>("@UpdatedOn");
            }

        }

        public DateTime Update(Guid resourceId, string objId, string objId2, string xmlStr)
        {
            using (var connection = ConnectionFactory.GetConnection())
            {
                var criteria = new DynamicParameters();
                criteria.Add("@Rid", resourceId);
                criteria.Add("@ObjId", objId);
                criteria.Add("@ObjId2", objId2);
                criteria.Add("@XmlStr", xmlStr);
                criteria.Add("@UpdatedOn", DateTime.Today, null, ParameterDirection.Output);

                connection.Execute(InsertUpdateServerCookieSql, criteria, commandType: CommandType.StoredProcedure);
                return criteria.Get<DateTime>("@UpdatedOn");
            }
        }
    }
}

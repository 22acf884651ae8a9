/*
 * Plain row shape that Dapper fills by column name in the repository's Get; fetch copies it into
 * the entity.
 */
using System;

namespace Albezo.CommonServices.ServerCookie
{
    public class ServerCookieDTO
    {
        public Guid Rid { get; set; }
        public string  ObjId { get; set; }
        public string ObjId2 { get; set; }
        public string XMLStr { get; set; }
        public DateTime UpdatedOn { get; set; }

        public ServerCookieDTO()
        {

        }
    }
}

/*
 * Wire contract for cookies sent through the service. IsNew tells saving whether to insert or
 * update, and the service fills the fields from the entity by matching property names.
 */
using System;
using System.Runtime.Serialization;

namespace Albezo.CommonServices.ServerCookie.WCF.DataContracts
{
	[DataContract]
	public class ServerCookieData
	{
		[DataMember]
		public Guid Rid { get; set; }

		[DataMember]
		public string ObjId { get; set; }

		[DataMember]
		public string ObjId2 { get; set; }

		[DataMember]
		public string XMLStr { get; set; }

		[DataMember]
		public DateTime UpdatedOn { get; set; }

		[DataMember]
		public bool IsNew { get; set; }

		[DataMember]
		public IServerCookieRepository Repository { get; set; }
	}
}

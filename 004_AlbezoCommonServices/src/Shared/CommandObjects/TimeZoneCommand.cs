using System;
using System.Data;
using Csla;
using Csla.Core;
using Csla.Serialization;
using Csla.Serialization.Mobile;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

namespace Albezo.CommonServices.Shared.CommandObjects {
	#region TimeZoneCommand

	/// <summary>
	/// Gets the time zone information
	/// </summary>
	[Serializable()]
	public class TimeZoneCommand : CPCommandBase<TimeZoneCommand> {

		#region Fields

		private string code = string.Empty;
		private bool found = false;
		private decimal utcOffset = 0;
		private int observeDS = 0;
		private int activeDS = 0;
		private string startDS = string.Empty;
		private string endDS = string.Empty;
		private string exchDescription = string.Empty;

		#endregion

		#region Factory Methods

		/// <summary>
		/// Gets the time zone info.
		/// </summary>
		/// <param name="timezoneCode">Time zone code to look up</param>
		public static TimeZoneCommand GetCode(string timezoneCode) {
			TimeZoneCommand cmds = new TimeZoneCommand();
			cmds.code = timezoneCode;
			cmds.DataPortal_Execute();
			return cmds;
		}

		#endregion

		#region Command Properties

		/// <summary>
		/// Gets the 'found' flag
		/// </summary>
		public bool Found {
			get { return this.found; }
		}
		/// <summary>
		/// Get the Code
		/// </summary>
		public string Code {
			get { return this.code; }
		}
		/// <summary>
		/// Gets the utcOffset
		/// </summary>
		public decimal UTCOffset {
			get { return utcOffset; }
		}
		/// <summary>
		/// Get the observeDS
		/// </summary>
		public int ObserveDS {
			get { return this.observeDS; }
		}
		/// <summary>
		/// Gets the activeDS
		/// </summary>
		public int DSActive {
			get { return this.activeDS; }
		}
		/// <summary>
		/// Gets the Start Day Saving
		/// </summary>
		public string DSStart {
			get { return this.startDS; }
		}
		/// <summary>
		/// Gets the End Day Saving
		/// </summary>
		public string DSEnd {
			get { return this.endDS; }
		}
		/// <summary>
		/// Gets the exchange description
		/// </summary>
		public string ExchDescription {
			get { return this.exchDescription; }
		}
		#endregion

		#region Serialization

		protected override void OnGetState(SerializationInfo info, StateMode mode) {
			base.OnGetState(info, mode);
			info.AddValue("found", this.found);
			info.AddValue("code", this.code);
			info.AddValue("utcOffset", this.utcOffset);
			info.AddValue("observeDS", this.observeDS);
			info.AddValue("activeDS", this.activeDS);
			info.AddValue("startDS", this.startDS);
			info.AddValue("endDS", this.endDS);
			info.AddValue("exchDescription", this.exchDescription);
		}

		protected override void OnSetState(SerializationInfo info, StateMode mode) {
			found = info.GetValue<bool>("found");
			code = info.GetValue<string>("code");
			utcOffset = info.GetValue<decimal>("utcOffset");
			observeDS = info.GetValue<int>("observeDS");
			activeDS = info.GetValue<int>("activeDS");
			startDS = info.GetValue<string>("startDS");
			endDS = info.GetValue<string>("endDS");
			exchDescription = info.GetValue<string>("exchDescription");
			base.OnSetState(info, mode);
		}

		#endregion

		#region Data Access

		/// <summary>
		/// Gets the time zone info from database within a specific time zone code as the search criteria
		/// </summary>
		protected override void DataPortal_Execute() {
			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder strSql = new StringBuilder();

			strSql.Append("SELECT * from TimeZone WITH (NOLOCK) WHERE Code = @Code");

			using (DbCommand comm = CPUtilities.GetSqlStringCommand(db, strSql.ToString())) {
				db.AddInParameter(comm, "@Code", DbType.String, this.code);
				using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(comm))) {
					if (dataReader.Read()) {
						found = true;
						code = dataReader.GetString("code");
						utcOffset = dataReader.GetDecimal("UTCOffset");
						observeDS = dataReader.GetByte("ObserveDS");
						activeDS = dataReader.GetByte("DSActive");
						startDS = dataReader.GetString("DSStart");
						endDS = dataReader.GetString("DSEnd");
						exchDescription = dataReader.GetString("ExchDescription");
					}
				}
			}
		}
		#endregion
	}
	#endregion
}

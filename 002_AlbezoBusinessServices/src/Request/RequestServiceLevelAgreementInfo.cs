/*
 * Loads read-only service level figures for one combination of customer, engagement, product,
 * priority and request type. GetSLA wraps the five values in a CriteriaGetSLA and hands it to the
 * CSLA data portal, which passes it to DataPortal_Fetch. The fetch runs two stored procedures in
 * turn on one Database object. GetServiceLevel fills Response, Resolution, Escalation and
 * SLADescription, then CheckInSLA fills IsInSLA and TimeLeave. The public properties have getters
 * only, so values come solely from this fetch.
 */
using System;
using System.Data;		 
using System.Data.SqlClient;
using System.Data.Common;
using Csla;
using Csla.Data;
using System.Transactions;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Request
{
	[Serializable]
	public class RequestServiceLevelAgreementInfo : CPReadOnlyBase<RequestServiceLevelAgreementInfo>
	{
		#region Business Methods

		/// <summary>
		/// Nullable so that a NULL column read by GetNullableDecimal stays null instead of becoming
		/// zero; Resolution and Escalation follow the same rule.
		/// </summary>
		public static readonly PropertyInfo<decimal?> ResponseProperty = RegisterProperty<decimal?>(typeof(RequestServiceLevelAgreementInfo), new PropertyInfo<decimal?>("Response"));
		public decimal? Response
		{
			get { return GetProperty(ResponseProperty); }
		}

		public static readonly PropertyInfo<decimal?> ResolutionProperty = RegisterProperty<decimal?>(typeof(RequestServiceLevelAgreementInfo), new PropertyInfo<decimal?>("Resolution"));
		public decimal? Resolution
		{
			get { return GetProperty(ResolutionProperty); }
		}

		public static readonly PropertyInfo<decimal?> EscalationProperty = RegisterProperty<decimal?>(typeof(RequestServiceLevelAgreementInfo), new PropertyInfo<decimal?>("Escalation"));
		public decimal? Escalation
		{
			get { return GetProperty(EscalationProperty); }
		}

		public static readonly PropertyInfo<string> SLADescriptionProperty = RegisterProperty<string>(typeof(RequestServiceLevelAgreementInfo), new PropertyInfo<string>("SLADescription"));
		public string SLADescription
		{
			get { return GetProperty(SLADescriptionProperty); }
		}

		public static readonly PropertyInfo<Int16> IsInSLAProperty = RegisterProperty<Int16>(typeof(RequestServiceLevelAgreementInfo), new PropertyInfo<Int16>("IsInSLA"));
		public Int16 IsInSLA
		{
			get { return GetProperty(IsInSLAProperty); }
		}

		public static readonly PropertyInfo<Int16> TimeLeaveProperty = RegisterProperty<Int16>(typeof(RequestServiceLevelAgreementInfo), new PropertyInfo<Int16>("TimeLeave"));
		public Int16 TimeLeave
		{
			get { return GetProperty(TimeLeaveProperty); }
		}

		/// <summary>
		/// Gets a service level agreement object for the request.
		/// </summary>
		/// <param name="customerId">The customer id.</param>
		/// <param name="engagementId">The engagement id.</param>
		/// <param name="productId">The product id</param>
		/// <param name="priority">The request priority.</param>
		/// <param name="requestType">The request type.</param>
		/// <returns></returns>
		public static RequestServiceLevelAgreementInfo GetSLA(Guid customerId, Guid engagementId, Guid productId, Guid priority, string requestType)
		{
			// The data portal matches this criteria type to the DataPortal_Fetch overload below,
			// so both the database work and any exception it raises reach the caller through this
			// call.
			return DataPortal.Fetch<RequestServiceLevelAgreementInfo>(new CriteriaGetSLA(customerId, engagementId, productId, priority, requestType));
		}
		#endregion

		#region Data Access

		#region Criteria

		/// <summary>
		/// Used by various Data Methods
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetSLA : CPCriteriaBase<CriteriaGetSLA>
		{
			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
			internal Guid CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}

			public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
			internal Guid EngagementId
			{
				get { return ReadProperty(EngagementIdProperty); }
				set { LoadProperty(EngagementIdProperty, value); }
			}

			public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(c => c.ProductId);
			internal Guid ProductId
			{
				get { return ReadProperty(ProductIdProperty); }
				set { LoadProperty(ProductIdProperty, value); }
			}

			public static readonly PropertyInfo<Guid> PriorityProperty = RegisterProperty<Guid>(c => c.Priority);
			internal Guid Priority
			{
				get { return ReadProperty(PriorityProperty); }
				set { LoadProperty(PriorityProperty, value); }
			}

			public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);
			internal string RequestType
			{
				get { return ReadProperty(RequestTypeProperty); }
				set { LoadProperty(RequestTypeProperty, value); }
			}

			internal CriteriaGetSLA()
			{ }

			/// <summary>
			/// Copies the arguments as given without any checks, so an empty Guid or a null request
			/// type is passed straight to both stored procedures.
			/// </summary>
			internal CriteriaGetSLA(Guid customerId, Guid engagementId, Guid productId, Guid priority, string requestType)
			{
				this.CustomerId = customerId;
				this.EngagementId = engagementId;
				this.ProductId = productId;
				this.Priority = priority;
				this.RequestType = requestType;
			}
		}

		#endregion

		#region Fetch

		protected void DataPortal_Fetch(CriteriaGetSLA criteria)
		{
			Database db = CPUtilities.CreateDatabase();
			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetServiceLevel"))
			{
				db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				db.AddInParameter(cmd, "@ProductId", DbType.Guid, criteria.ProductId);
				db.AddInParameter(cmd, "@Priority", DbType.Guid, criteria.Priority);
				db.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);
				// The procedure returns the description through this output parameter, which holds
				// up to 100 characters, rather than as a column of the result set.
				db.AddOutParameter(cmd, "@ServiceLevel", DbType.String, 100);

				using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					// Only the first row is read, and any further rows are ignored.
					if (reader.Read())
					{
						LoadProperty(ResponseProperty, reader.GetNullableDecimal("Response"));
						LoadProperty(ResolutionProperty, reader.GetNullableDecimal("Resolution"));
						LoadProperty(EscalationProperty, reader.GetNullableDecimal("Escalation"));
					}
					else
					{
						// With no row the fetch stops here, so CheckInSLA never runs and no object
						// is returned to GetSLA.
						throw new RecordNotFoundException();
					}
				}

				// Read after the reader's using block ends, because with SqlClient a command's
				// output parameters are set only once its data reader is closed.
				LoadProperty(SLADescriptionProperty, db.GetParameterValue(cmd, "@ServiceLevel").ToString());
			}

			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "CheckInSLA"))
			{
				db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
				db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
				db.AddInParameter(cmd, "@ProductId", DbType.Guid, criteria.ProductId);
				// CheckInSLA takes the priority under the name @PriorityId, unlike @Priority in
				// GetServiceLevel, so this name must match that procedure's own signature.
				db.AddInParameter(cmd, "@PriorityId", DbType.Guid, criteria.Priority);
				db.AddInParameter(cmd, "@RequestType", DbType.String, criteria.RequestType);

				db.AddOutParameter(cmd, "@InSLA", DbType.Int16, 100);
				db.AddOutParameter(cmd, "@TimeLeave", DbType.Int16, 100);
				// Run as a non-query because this procedure's results are read only from its two
				// output parameters.
				db.ExecuteNonQuery(cmd);
				// Convert.ToInt16 throws on DBNull, so a NULL in either output makes the whole
				// fetch fail rather than defaulting to zero.
				LoadProperty(IsInSLAProperty, System.Convert.ToInt16(db.GetParameterValue(cmd, "@InSLA")));
				LoadProperty(TimeLeaveProperty, System.Convert.ToInt16(db.GetParameterValue(cmd, "@TimeLeave")));
			}
			db = null;
		}

		#endregion

		#endregion
	}
}

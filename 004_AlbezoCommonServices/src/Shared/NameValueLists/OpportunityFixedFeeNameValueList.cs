/*
 * Loads read-only lists of the fixed-fee rows for one opportunity from OpportunityWrkFixedFees,
 * each keyed by its fee id, with a Result as the value. Each of the two static factories passes
 * its own criteria type to DataPortal.Fetch, and CSLA runs the DataPortal_Fetch overload that
 * takes that criteria type. The first query returns fee id, deliverable, amount and date. The
 * second also joins Opportunity and Customer to add their ids and names, and can cap the row
 * count. Both fetches unlock the list and mute change events while adding rows, then lock it
 * again.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
namespace Albezo.CommonServices.Shared.NameValueLists
{
	[Serializable()]
	public class OpportunityFixedFeeNameValueList
		: CPNameValueListBase<Guid, OpportunityFixedFeeNameValueList.Result>
	{
		public static OpportunityFixedFeeNameValueList GetList(Guid opportunityId)
		{
			 // Returns every fixed-fee row for the opportunity that is not marked with RowNum -1,
			 // ordered by deliverable text, with only the four fee fields filled in each Result.
			 return DataPortal.Fetch<OpportunityFixedFeeNameValueList>(new CriteriaGetFixedFee(opportunityId));
		}
		
		/// <summary>
		/// A maxRecords of zero or less means no limit, because the fetch adds a TOP clause only
		/// for positive values.
		/// </summary>
		public static OpportunityFixedFeeNameValueList GetFixedFeeList(Guid opportunityId, Int16 maxRecords)
		{
			return DataPortal.Fetch<OpportunityFixedFeeNameValueList>(new CriteriaGetFixedFeeMaxRecords(opportunityId, maxRecords));
		}

		#region Query Methods
		protected void DataPortal_Fetch(CriteriaGetFixedFee criteria)
		{
			// The list is read-only once fetched, so it must be unlocked before Add is called and
			// relocked at the end; muting events keeps bound views from reacting to every single
			// row added.
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;
			SqlDatabase cmdDatabase = CPUtilities.CreateDatabase();
			StringBuilder sb = new StringBuilder();
			// ISNULL makes a missing description come back as an empty string and a missing amount
			// as zero, so the reader gets those values rather than a database null.
			sb.Append("SELECT OpportunityFixedFeeId, ISNULL(Description,'') AS Deliverable, ISNULL(FixedFeeAmount,0) AS FixedFeeAmount, ");
			sb.Append("FixedFeeDate FROM OpportunityWrkFixedFees WITH (NOLOCK) ");
			// ORDER BY can use the Deliverable alias here because SQL Server evaluates ORDER BY
			// after the select list.
			sb.Append("WHERE OpportunityId = @OpportunityId AND RowNum <> -1 ORDER BY Deliverable");
			using(DbCommand cmd = CPUtilities.GetSqlStringCommand(cmdDatabase, sb.ToString()))
			{
				cmdDatabase.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
				using (CPSafeDataReader dr = new CPSafeDataReader(cmdDatabase.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// The fee id serves both as the list key and as the first field of the
						// Result, so a lookup by key and the value's own id agree.
						this.Add(new NameValuePair(dr.GetGuid("OpportunityFixedFeeId"), new Result(
							dr.GetGuid("OpportunityFixedFeeId"),
							dr.GetString("Deliverable"),
							dr.GetDecimal("FixedFeeAmount"),
							dr.GetDateTime("FixedFeeDate"))
						));
					}
				}
			}	
			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}
		
		protected void DataPortal_Fetch(CriteriaGetFixedFeeMaxRecords criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;
			SqlDatabase cmdDatabase = CPUtilities.CreateDatabase();
			StringBuilder sb = new StringBuilder();
			// This test and the one before adding @MaxRecords must match: with MaxRecords 5 the
			// SQL becomes SELECT top (@MaxRecords) and the parameter is bound to 5, while with 0
			// neither the clause nor the parameter appears.
			if (criteria.MaxRecords > 0)
			{
				sb.Append("SELECT top (@MaxRecords) oppff.OpportunityFixedFeeId, ");
			}
			else
			{
				sb.Append("SELECT oppff.OpportunityFixedFeeId, ");
			}
			sb.Append("ISNULL(oppff.Description,'') AS Deliverable, ISNULL(oppff.FixedFeeAmount,0) AS FixedFeeAmount, ");
			sb.Append("oppff.FixedFeeDate, oppff.OpportunityId, o.FullName AS OpportunityName, o.CustomerId, c.FullName AS CustomerName FROM OpportunityWrkFixedFees oppff WITH (NOLOCK) ");
			// Both joins are inner joins, so a fee whose opportunity or customer row cannot be
			// matched is left out of the result.
			sb.Append("INNER JOIN Opportunity o WITH (NOLOCK) ON oppff.OpportunityId = o.OpportunityId ");
			sb.Append("INNER JOIN Customer c WITH (NOLOCK) ON o.CustomerId = c.CustomerId ");
			sb.Append("WHERE oppff.OpportunityId = @OpportunityId AND oppff.RowNum <> -1 ORDER BY Deliverable");
			using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cmdDatabase, sb.ToString()))
			{
				if (criteria.MaxRecords > 0)
				{
					cmdDatabase.AddInParameter(cmd, "@MaxRecords", DbType.Int16, criteria.MaxRecords);
				}
				cmdDatabase.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
				using (CPSafeDataReader dr = new CPSafeDataReader(cmdDatabase.ExecuteReader(cmd)))
				{
					while (dr.Read())
					{
						// The eight-argument Result constructor is used here so the opportunity
						// and customer fields from the joins are filled in as well.
						this.Add(new NameValuePair(dr.GetGuid("OpportunityFixedFeeId"), new Result(
							dr.GetGuid("OpportunityFixedFeeId"),
							dr.GetString("Deliverable"),
							dr.GetDecimal("FixedFeeAmount"),
							dr.GetDateTime("FixedFeeDate"),
							dr.GetGuid("OpportunityId"),
							dr.GetString("OpportunityName"),
							dr.GetGuid("CustomerId"),
							dr.GetString("CustomerName"))
						));
					}
				}
			}
			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}
		#endregion

		#region Criteria
		/// <summary>
		/// Criteria for GetList; it carries only the opportunity id through the data portal, so it
		/// is marked serializable.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetFixedFee
		: CPCriteriaBase<CriteriaGetFixedFee>
		{
			public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
			internal Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }
			}

			internal CriteriaGetFixedFee() { }

			internal CriteriaGetFixedFee(Guid opportunityId)
			{
				this.OpportunityId = opportunityId;
			}
		}
		
		/// <summary>
		/// Criteria for GetFixedFeeList; MaxRecords is an Int16, so the largest cap is 32767 rows.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetFixedFeeMaxRecords
		: CPCriteriaBase<CriteriaGetFixedFeeMaxRecords>
		{
			public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
			internal Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }
			}
			
			public static readonly PropertyInfo<Int16> MaxRecordsProperty = RegisterProperty<Int16>(c => c.MaxRecords);
			internal Int16 MaxRecords
			{
				get { return ReadProperty(MaxRecordsProperty); }
				set { LoadProperty(MaxRecordsProperty, value); }
			}

			internal CriteriaGetFixedFeeMaxRecords() { }

			internal CriteriaGetFixedFeeMaxRecords(Guid opportunityId, Int16 maxRecords)
			{
				this.OpportunityId = opportunityId;
				this.MaxRecords = maxRecords;
			}
		}
		#endregion

		#region Nested Classes

		/// <summary>
		/// One fixed-fee row; only the two amount and date properties have public setters, and the
		/// rest are set once through the constructors.
		/// </summary>
		[Serializable()]
		public class Result
		: CPReadOnlyBase<Result>
		{
			public static readonly PropertyInfo<Guid> OpportunityFixedFeeIdProperty = RegisterProperty<Guid>(c => c.OpportunityFixedFeeId);
			public Guid OpportunityFixedFeeId
			{
				get { return GetProperty(OpportunityFixedFeeIdProperty); }
				private set { LoadProperty(OpportunityFixedFeeIdProperty, value); }
			}

			public static readonly PropertyInfo<string> DeliverableProperty = RegisterProperty<string>(c => c.Deliverable);
			public string Deliverable
			{
				get { return GetProperty(DeliverableProperty); }
				private set { LoadProperty(DeliverableProperty, value); }
			}

			public static readonly PropertyInfo<decimal> FixedFeeAmountProperty = RegisterProperty<decimal>(c => c.FixedFeeAmount);
			public decimal FixedFeeAmount
			{
				// This property is read with ReadProperty, which skips the CSLA property
				// authorization check that GetProperty applies to the other properties.
				get { return ReadProperty(FixedFeeAmountProperty); }
				set { LoadProperty(FixedFeeAmountProperty, value); }
			}

			public static readonly PropertyInfo<SmartDate> FixedFeeDateProperty = RegisterProperty<SmartDate>(c => c.FixedFeeDate);
			/// <summary>
			/// The date is held as a CSLA SmartDate, filled from the reader's DateTime value.
			/// </summary>
			public SmartDate FixedFeeDate
			{
				get { return ReadProperty(FixedFeeDateProperty); }
				set { LoadProperty(FixedFeeDateProperty, value); }
			}

			public static readonly PropertyInfo<Guid> OpportunityProperty = RegisterProperty<Guid>(c => c.OpportunityId);
			public Guid OpportunityId
			{
				get { return GetProperty(OpportunityProperty); }
				private set { LoadProperty(OpportunityProperty, value); }
			}
			
			public static readonly PropertyInfo<string> OpportunityNameProperty = RegisterProperty<string>(c => c.OpportunityName);
			public string OpportunityName
			{
				get { return GetProperty(OpportunityNameProperty); }
				private set { LoadProperty(OpportunityNameProperty, value); }
			}

			public static readonly PropertyInfo<Guid> CustomerProperty = RegisterProperty<Guid>(c => c.CustomerId);
			public Guid CustomerId
			{
				get { return GetProperty(CustomerProperty); }
				private set { LoadProperty(CustomerProperty, value); }
			}
			
			public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
			public string CustomerName
			{
				get { return GetProperty(CustomerNameProperty); }
				private set { LoadProperty(CustomerNameProperty, value); }
			}

			/// <summary>
			/// The parameterless constructor leaves every property at its registered default.
			/// </summary>
			public Result()
				: base() { }

			/// <summary>
			/// Used by the plain fetch; the opportunity and customer properties stay at their
			/// defaults.
			/// </summary>
			public Result(Guid opportunityFixedFeeId, string deliverable, decimal fixedFeeAmount, SmartDate fixedFeeDate)
			{
				this.OpportunityFixedFeeId = opportunityFixedFeeId;
				this.Deliverable = deliverable;
				this.FixedFeeAmount = fixedFeeAmount;
				this.FixedFeeDate = fixedFeeDate;
			}

			/// <summary>
			/// Used by the fetch with the joins; it sets all eight properties from one joined row.
			/// </summary>
			public Result(Guid opportunityFixedFeeId, string deliverable, decimal fixedFeeAmount, SmartDate fixedFeeDate, 
				Guid opportunityId, string opportunityName, Guid customerId, string customerName)
			{
				this.OpportunityFixedFeeId = opportunityFixedFeeId;
				this.Deliverable = deliverable;
				this.FixedFeeAmount = fixedFeeAmount;
				this.FixedFeeDate = fixedFeeDate;
				this.OpportunityId = opportunityId;
				this.OpportunityName = opportunityName;
				this.CustomerId = customerId;
				this.CustomerName = customerName;
			}
		}
		#endregion
	}
}

using System;
using System.Collections.Generic;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Security.Principal;

namespace Albezo.BusinessServices.Portfolio
{
	/// <summary>
	/// Command PortfolioItemMetricActionCommand (Command Pattern).
	/// This is a command that insert or updates portfolio item metrics.
	/// Uses a temp table to insert and update the records later in a separate process so this
	/// is summer friendly. (Added for Optimisation edits in Summer 2014)
	/// </summary>
	/// <remarks>This is a generated base class of <see cref="PortfolioItemMetricActionCommand"/> business object.
	/// This class is an command, which means it inherits from <c>CommandBase</c> which implements the 
	/// command pattern.  
	/// </remarks>
	[Serializable]
	public class PortfolioItemMetricActionCommand : CPCommandBase<PortfolioItemMetricActionCommand>
	{
		#region Command Properties
		public static readonly PropertyInfo<PortfolioItemMetricActionCommandType> CommandTypeProperty = RegisterProperty<PortfolioItemMetricActionCommandType>(c => c.CommandType);
		///<summary>
		/// Gets or sets the command type.
		///</summary>
		///
		public PortfolioItemMetricActionCommandType CommandType
		{
			// LoadProperty sets the value without running rules or authorization checks.
			get { return ReadProperty(CommandTypeProperty); }
			set { LoadProperty(CommandTypeProperty, value); }
		}
		///<summary>
		/// Checks whether or not the user is authorised for the command operation
		///</summary>
		public new static Boolean CanExecuteCommand()
		{
			//The command can be used by all
			return true;
		}
		#endregion
		#region PortfolioId
		/// <summary>
		/// Portfolio Identifier	
		/// </summary>
		public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
		/// <summary>
		/// Portfolio Identifier	
		/// </summary>
		public Guid PortfolioId
		{
			get { return ReadProperty(PortfolioIdProperty); }
			set { LoadProperty(PortfolioIdProperty, value); }
		}
		#endregion

		#region PortfolioItemId
		/// <summary>
		/// PortfolioItem Identifier	
		/// </summary>
		public static readonly PropertyInfo<System.Guid> PortfolioItemIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioItemId);
		/// <summary>
		/// PortfolioItem Identifier	
		/// </summary>
		public Guid PortfolioItemId
		{
			get { return ReadProperty(PortfolioItemIdProperty); }
			set { LoadProperty(PortfolioItemIdProperty, value); }
		}
		#endregion

		#region MetricsXml
		/// <summary>
		/// Metrics XML	
		/// </summary>
		public static readonly PropertyInfo<System.String> MetricsXmlProperty = RegisterProperty<System.String>(c => c.MetricsXml);
		/// <summary>
		/// Metrics XML	
		/// </summary>
		public String MetricsXml
		{
			get { return ReadProperty(MetricsXmlProperty); }
			set { LoadProperty(MetricsXmlProperty, value); }
		}
		#endregion
		#region ItemXml
		/// <summary>
		/// Item Details XML	
		/// </summary>
		public static readonly PropertyInfo<System.String> ItemXmlProperty = RegisterProperty<System.String>(c => c.ItemXml);
		/// <summary>
		/// Item Details XML	
		/// </summary>
		public String ItemXml
		{
			get { return ReadProperty(ItemXmlProperty); }
			set { LoadProperty(ItemXmlProperty, value); }
		}

		#endregion

		#region ExecuteResult
		/// <summary>
		/// ExecuteResult Definition	
		/// </summary>
		public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty = RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
		/// <summary>
		/// ExecuteResult Definition
		/// </summary>
		public ExecuteResultObject ExecuteResult
		{
			get { return ReadProperty(ExecuteResultProperty); }
			set { LoadProperty(ExecuteResultProperty, value); }
		}
		#endregion
		#region Factory Methods
		
		#region Inner Types
		///<summary>
		/// Enumeration of supported types of execution for PortfolioItemMetricActionCommand.
		///</summary>
		public enum PortfolioItemMetricActionCommandType 
		{    
			/// <remarks/>
			Execute,
		}
		#endregion
		#endregion

		#region Root Data Access

		#region Command Execute Factory Method
		/// <summary>
		/// Executes the Insert or Update of the PortfolioItemMetrics in the temp table for speed purposes
		/// </summary>
		/// <param name="portfolioId">PortfolioId </param>
		/// <param name="portfolioItemId">PortfolioItemId</param>
		/// <param name="metricsXml">Metrics XML</param>
        /// <param name="itemXml">Item XML</param>
        /// <returns></returns>
		public static PortfolioItemMetricActionCommand Execute(Guid portfolioId, Guid portfolioItemId, string metricsXml, string itemXml)
		{
			// CanExecuteCommand always returns true here, so this check never throws.
			if (!PortfolioItemMetricActionCommand.CanExecuteCommand())
				throw new System.Security.SecurityException("Not authorized to execute command");

			// The data portal runs DataPortal_Execute, possibly on another tier. The properties
			// set here travel with the command, and the returned instance carries ExecuteResult.
			return DataPortal.Execute<PortfolioItemMetricActionCommand>(
				new PortfolioItemMetricActionCommand() 
					{  
						CommandType = PortfolioItemMetricActionCommandType.Execute,
						PortfolioId = portfolioId,
						PortfolioItemId = portfolioItemId,
						MetricsXml = metricsXml,
						ItemXml = itemXml
					});
		}
		#endregion

		#region Command CRUD Methods
		/// <summary>
		/// CRUD Method at the Data Portal when Command Type is Execute
		/// </summary>
		protected override void DataPortal_Execute()
		{
			// Only Execute does any work. Any other value returns with ExecuteResult unset.
			switch (CommandType)
			{
				case PortfolioItemMetricActionCommandType.Execute:
					Execute_Execute();
					break;
				default:
					break;
			}
		}

		#region Private Methods
		/// <summary>
		/// Executes the SQL query to insert the record if not found else update
		/// </summary>
		private void Execute_Execute()
		{
            var sbSql = (System.Text.StringBuilder)null;
            var dbCmd = (System.Data.Common.DbCommand)null;
			var database = CPUtilities.CreateDatabase();
			// MetricsXml must be well-formed XML, or parsing throws. A root element with no
			// children runs no metric updates.
			var metricsElement = System.Xml.Linq.XElement.Parse(MetricsXml);
			var metricId = Guid.Empty;
			var recordsInserted = 0;
            sbSql = new System.Text.StringBuilder(512);
			foreach (var element in metricsElement.Elements())
			{
					// Each metric element must carry every attribute read below. A missing
					// attribute throws a NullReferenceException, and a malformed id throws a
					// FormatException.
					metricId = new Guid(element.Attribute("pi_ipimetricid").Value);
					sbSql.Clear();
					sbSql.AppendLine("UPDATE	PortfolioItemMetricsTemp ");
					//IPIWeighting = @Weighting, Not Updating at this time
					sbSql.AppendLine("SET		ThresholdOnTargetTypeId = @ThresholdOnTargetTypeId, ");
					sbSql.AppendLine("		ThresholdOnTargetStart = @ThresholdOnTargetStart, ");
					sbSql.AppendLine("		ThresholdOnProblemStart = @ThresholdOnProblemStart, ");
					sbSql.AppendLine("		TargetValue = @TargetValue, ");
					sbSql.AppendLine("		TargetDate = @TargetDate, ");
					sbSql.AppendLine("		IsThresholdAbsolute = @IsThresholdAbsolute, ");
					// An empty Action becomes 'E' (edit). Any other code already set on the
					// staging row is kept, so the later process still applies it.
					sbSql.AppendLine("		Action = CASE Action WHEN '' THEN 'E' ELSE Action END "); //E (edit) to UPDATE record
					// If no staging row matches, the UPDATE changes nothing but is still counted.
					sbSql.AppendLine("WHERE	PortfolioId = @PortfolioId ");
					sbSql.AppendLine("		AND PortfolioItemId = @PortfolioItemId ");
					sbSql.AppendLine("		AND MetricId = @MetricId ");
					// Each metric gets its own command object, which is disposed after it runs.
					dbCmd = CPUtilities.GetSqlStringCommand(database, sbSql.ToString());
					database.AddInParameter(dbCmd, "@PortfolioId", DbType.Guid, this.PortfolioId);
					database.AddInParameter(dbCmd, "@PortfolioItemId", DbType.Guid, this.PortfolioItemId);
					database.AddInParameter(dbCmd, "@MetricId", DbType.Guid, metricId);
					database.AddInParameter(dbCmd, "@ThresholdOnTargetTypeId", DbType.Guid, new Guid(element.Attribute("pi_ipithresholdtargettypeid").Value));
					// Convert.ToDecimal and Convert.ToBoolean parse with the current culture's
					// format.
					database.AddInParameter(dbCmd, "@ThresholdOnTargetStart", DbType.Decimal, Convert.ToDecimal(element.Attribute("pi_ipigreen").Value));
					database.AddInParameter(dbCmd, "@ThresholdOnProblemStart", DbType.Decimal, Convert.ToDecimal(element.Attribute("pi_ipired").Value));
					// An empty target value is stored as 0.
					database.AddInParameter(dbCmd, "@TargetValue", DbType.Decimal, Convert.ToDecimal((element.Attribute("pi_ipitargetvalue").Value.Equals(string.Empty)) ? "0" : element.Attribute("pi_ipitargetvalue").Value));
					// An empty target date is stored as today's date on the server that runs the
					// command.
					database.AddInParameter(dbCmd, "@TargetDate", DbType.DateTime, ((element.Attribute("pi_ipitargetdate").Value.Equals(string.Empty)) ? DateTime.Now.Date : new SmartDate(element.Attribute("pi_ipitargetdate").Value).DBValue));
					database.AddInParameter(dbCmd, "@IsThresholdAbsolute", DbType.Boolean, Convert.ToBoolean(element.Attribute("pi_ipiabsolute").Value));
					database.ExecuteNonQuery(dbCmd);
					dbCmd.Dispose();
					// This counts statements run, not rows actually changed in the database.
					recordsInserted++;
			}
			//Update the Portfolio Items
			var itemElement = System.Xml.Linq.XElement.Parse(this.ItemXml);
			//Update Portfolio Item only if it has attributes, otherwise no updates/inserts required
			if (itemElement.HasAttributes)
			{
				// The statement is built only for item attributes that are present. Absent
				// attributes leave their columns untouched.
				sbSql.Clear();
				sbSql.Append("UPDATE	PortfolioItemsTemp ");
				sbSql.Append("SET ");
				// Action is always set, so the SET list is never empty and the trailing-comma trim
				// below always has a clause to trim.
				sbSql.Append(" Action = CASE Action WHEN '' THEN 'E' ELSE Action END, "); //E (edit) to UPDATE record
				//Code1 - pic_pf1id
				if (itemElement.Attribute("code1") != null) { sbSql.Append("PfItemCode1 = @Code1, "); sbSql.Append("PfItemDesc1 = @Desc1, "); }
				//Code2 - pic_pf2id
				if (itemElement.Attribute("code2") != null) { sbSql.Append("PfItemCode2 = @Code2, "); sbSql.Append("PfItemDesc2 = @Desc2, "); }
				//Code3 - pic_pf3id
				if (itemElement.Attribute("code3") != null) { sbSql.Append("PfItemCode3 = @Code3, "); sbSql.Append("PfItemDesc3 = @Desc3, "); }
				//Text1 - pic_pftextcode1
				if (itemElement.Attribute("text1") != null) { sbSql.Append("PfItemText1 = @Text1, "); }
				//Text2 - pic_pftextcode2
				if (itemElement.Attribute("text2") != null) { sbSql.Append("PfItemText2 = @Text2, "); }
				//Text3 - pic_pftextcode3
				if (itemElement.Attribute("text3") != null) { sbSql.Append("PfItemText3 = @Text3, "); }
				//Remove last comma
				sbSql.Remove(sbSql.Length - 2, 2);
				// At this point the last ", " has been removed, so WHERE follows the last
				// assignment directly.
				sbSql.Append(" WHERE	PortfolioId = @PortfolioId ");
				sbSql.Append(" AND PortfolioItemId = @PortfolioItemId ");
				dbCmd = CPUtilities.GetSqlStringCommand(database, sbSql.ToString());
				database.AddInParameter(dbCmd, "@PortfolioId", DbType.Guid, this.PortfolioId);
				database.AddInParameter(dbCmd, "@PortfolioItemId", DbType.Guid, this.PortfolioItemId);
				//Code1
				if (itemElement.Attribute("code1") != null)
				{
					// An empty code is stored as Guid.Empty. A present code attribute requires its
					// matching desc attribute, or reading the description throws.
					database.AddInParameter(dbCmd, "@Code1", DbType.Guid, (itemElement.Attribute("code1").Value.Equals(string.Empty)) ? Guid.Empty : new Guid(itemElement.Attribute("code1").Value));
					database.AddInParameter(dbCmd, "@Desc1", DbType.String, itemElement.Attribute("desc1").Value);
				}
				//Code2
				if (itemElement.Attribute("code2") != null)
				{
					database.AddInParameter(dbCmd, "@Code2", DbType.Guid, (itemElement.Attribute("code2").Value.Equals(string.Empty)) ? Guid.Empty : new Guid(itemElement.Attribute("code2").Value));
					database.AddInParameter(dbCmd, "@Desc2", DbType.String, itemElement.Attribute("desc2").Value);
				}
				//Code3
				if (itemElement.Attribute("code3") != null)
				{
					database.AddInParameter(dbCmd, "@Code3", DbType.Guid, (itemElement.Attribute("code3").Value.Equals(string.Empty)) ? Guid.Empty : new Guid(itemElement.Attribute("code3").Value));
					database.AddInParameter(dbCmd, "@Desc3", DbType.String, itemElement.Attribute("desc3").Value);
				}
				//Text1
				if (itemElement.Attribute("text1") != null)
				{
					// A present but empty text attribute writes an empty string rather than
					// leaving the column unchanged.
					database.AddInParameter(dbCmd, "@Text1", DbType.String, itemElement.Attribute("text1").Value);
				}
				//Text2
				if (itemElement.Attribute("text2") != null)
				{
					database.AddInParameter(dbCmd, "@Text2", DbType.String, itemElement.Attribute("text2").Value);
				}
				//Text3
				if (itemElement.Attribute("text3") != null)
				{
					database.AddInParameter(dbCmd, "@Text3", DbType.String, itemElement.Attribute("text3").Value);
				}
				database.ExecuteNonQuery(dbCmd);
				dbCmd.Dispose();
				recordsInserted++;
			}
			// RecordsAffected is the number of metric elements plus one if the item was updated.
			// For example, 3 metrics and an item with attributes give 4.
			ExecuteResult = new ExecuteResultObject(this.PortfolioId, this.PortfolioItemId, recordsInserted);
		}
		#endregion

		#endregion

		#endregion

		#region Execute Result Class
		/// <summary>
		/// Return Result as after finishing of the Insert or Update operation
		/// </summary>
		[Serializable]
		public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
		{
			#region Business Properties
			#region PortfolioId
			/// <summary>
			/// Portfolio ID
			/// </summary>
			public static readonly PropertyInfo<System.Guid> PortfolioIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioId);
			/// <summary>
			/// Portfolio ID
			/// </summary>
			public Guid PortfolioId
			{
				get { return GetProperty(PortfolioIdProperty); }
				private set { LoadProperty(PortfolioIdProperty, value); }
			}
			#endregion
			#region PortfolioItemId
			/// <summary>
			/// PortfolioItem ID
			/// </summary>
			public static readonly PropertyInfo<System.Guid> PortfolioItemIdProperty = RegisterProperty<System.Guid>(c => c.PortfolioItemId);
			/// <summary>
			/// PortfolioItem ID
			/// </summary>
			public Guid PortfolioItemId
			{
				get { return GetProperty(PortfolioItemIdProperty); }
				private set { LoadProperty(PortfolioItemIdProperty, value); }
			}
			#endregion
			#endregion
			#region RecordsAffected
			/// <summary>
			/// Number of records affected	
			/// </summary> 
			public static readonly PropertyInfo<System.Int32> RecordsAffectedProperty = RegisterProperty<System.Int32>(c => c.RecordsAffected);
			/// <summary>
			/// Number of records affected	
			/// </summary> 
			public Int32 RecordsAffected
			{
				get { return GetProperty(RecordsAffectedProperty); }
				private set { LoadProperty(RecordsAffectedProperty, value); }
			}
			#endregion
			/// <summary>
			/// Empty constructor - required for Xml Serialization
			/// </summary>
			public ExecuteResultObject() { }
			/// <summary>
			/// Constructor with parameters 
			/// </summary>
			/// <param name="portfolioId">PortfolioId</param>
			/// <param name="portfolioItemId">PortfolioItemId</param>
			/// <param name="recordsAffected">Number of records impacted</param>
			public ExecuteResultObject(Guid portfolioId, Guid portfolioItemId, int recordsAffected)
			{
				// The setters are private, so these values are set only through this constructor.
				this.PortfolioId = portfolioId;
				this.PortfolioItemId = portfolioItemId;
				this.RecordsAffected = recordsAffected;
			}
		}
		#endregion
	}
}

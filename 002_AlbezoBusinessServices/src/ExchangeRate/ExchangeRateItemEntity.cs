/*
 * Holds one dated exchange-rate row as a CSLA child object. The row sits in an
 * ExchangeRateItemEntityList whose parent is an ExchangeRateEntity, which supplies the currency
 * pair and a record count. Rows are loaded from a data reader, checked by three private rules plus
 * a dependency that re-runs the date check when EndDate changes, and saved inside the caller's
 * transaction. Status "D" marks a row for removal: the date and rate rules skip it, insert writes
 * nothing for it, and update deletes its database row. Changing a date or the status makes the
 * grandparent entity recheck its collection rules.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.ExchangeRate
{
	[global::System.Serializable()]
	public class ExchangeRateItemEntity : CPBusinessBase<ExchangeRateItemEntity>
	{
		/// <summary>
		/// Compared only with "D" in this class; any other value, including the empty string set on
		/// create and fetch, counts as a live row.
		/// </summary>
		public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(c => c.Status);
		public string Status
		{
			get { return GetProperty(StatusProperty); }
			set { SetProperty(StatusProperty, value); }
		}
		
		public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);
		public decimal ExchangeRate
		{
			get { return GetProperty(ExchangeRateProperty); }
			set { SetProperty(ExchangeRateProperty, value); }
		}
		
		public static readonly PropertyInfo<System.Guid> ExchangeRateIdProperty = RegisterProperty<System.Guid>(c => c.ExchangeRateId);
		public System.Guid ExchangeRateId
		{
			get { return GetProperty(ExchangeRateIdProperty); }
			set { SetProperty(ExchangeRateIdProperty, value); }
		}
		
		public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
		public SmartDate StartDate
		{
			get { return GetProperty(StartDateProperty); }
			set { SetProperty(StartDateProperty, value); }
		}
		
		public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
		public SmartDate EndDate
		{
			get { return GetProperty(EndDateProperty); }
			set { SetProperty(EndDateProperty, value); }
		}
		
		/// <summary>
		/// Not read from the database; create and fetch set it to -1. The date rule compares it
		/// with 0 and with the grandparent's TotalRecordsAffected to spot the first and last rows.
		/// </summary>
		public static readonly PropertyInfo<int> RowNumberProperty = RegisterProperty<int>(c => c.RowNumber);
		public int RowNumber
		{
			get { return GetProperty(RowNumberProperty); }
			set { SetProperty(RowNumberProperty, value); }
		}
		
		/// <summary>
		/// Created rows default to true; fetched rows take the value from the reader. When it is
		/// false, setting Status to "D" is a rule error.
		/// </summary>
		public static readonly PropertyInfo<bool> AllowDeleteProperty = RegisterProperty<bool>(c => c.AllowDelete);
		public bool AllowDelete
		{
			get { return GetProperty(AllowDeleteProperty); }
			set { SetProperty(AllowDeleteProperty, value); }			
		}

		/// <summary>
		/// Needs the item to sit in a list owned by an ExchangeRateEntity. If it does not, the cast
		/// throws, or a detached item's null Parent gives a NullReferenceException.
		/// </summary>
		protected override void PropertyHasChanged(IPropertyInfo property)
		{
			base.PropertyHasChanged(property);
			var itemEntity = this;
			if (itemEntity == null)
			{
				return;
			}

			switch (property.Name)
			{
				case "StartDate":
				case "EndDate":
				case "Status":
					var element = (ExchangeRateEntity)((ExchangeRateItemEntityList)itemEntity.Parent).Parent;
					element.CheckCollectionRules();
					break;
			}
		}

		/// <summary>
		/// Rule loading runs the loader command with two fixed keys; its page content and metadata
		/// are passed on, but the rules added below do not use them.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
			var holidayLanguages = new MobileList<string>(){"99999","99998"};
			var command = BusinessRulesLoaderCommand.Execute(holidayLanguages);
			AddRules(command.PageContent, command.MetaData);
		}

		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			BusinessRules.AddRule(new ExchangeRateStartEndDateRangeRule(StartDateProperty));
			// When EndDate changes, the rules on StartDate run again, so the range check sees both
			// dates.
			BusinessRules.AddRule(new Dependency(EndDateProperty, StartDateProperty));
			BusinessRules.AddRule(new ExchangeRateRule(ExchangeRateProperty));
			BusinessRules.AddRule(new ExchangeRateDeleteRule(StatusProperty));
		}

		/// <summary>
		/// Fails only for a row marked "D" whose AllowDelete is false; the message comes from the
		/// page-content key "71562".
		/// </summary>
		private class ExchangeRateDeleteRule: CPBusinessRule
		{
			public ExchangeRateDeleteRule(IPropertyInfo primaryProperty): base(primaryProperty, string.Empty, string.Empty)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (ExchangeRateItemEntity) context.Target;
				if (target.Status != "D" || target.AllowDelete)
					return;
				var pageContent = PageContentNameValueList.GetStrings(new[] { "71562" });
				context.AddErrorResult(StatusProperty, pageContent.GetItemByKey("71562").Value);
			}
		}

		/// <summary>
		/// Checks the rate of live rows: zero or below is an error, and so is anything above
		/// maxValue.
		/// </summary>
		private class ExchangeRateRule : CPBusinessRule
		{
			public ExchangeRateRule(IPropertyInfo primaryProperty) : base(primaryProperty, string.Empty, string.Empty)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (ExchangeRateItemEntity)context.Target;
				if(target.Status == "D")
					return;
				var maxValue = 99999999.99999999999m;
				if (target.Status == "D")
					return;

				// The non-positive error is attached to StatusProperty, not ExchangeRateProperty;
				// a rate of 0 gives this error.
				if (target.ExchangeRate <= 0)
				{
					var pageContent = PageContentNameValueList.GetStrings(new[] { "71559" });
					context.AddErrorResult(StatusProperty, pageContent.GetItemByKey("71559").Value);
				}
				// For example, 100000000 is above maxValue and adds an error whose message has
				// maxValue put in through the page-content format.
				if (target.ExchangeRate.CompareTo(maxValue) > 0)
				{
					var pc = PageContentNameValueList.GetStrings(new[] { "97872" });
					context.AddErrorResult(ExchangeRateProperty, pc.GetPageContentValue("97872", new[] { maxValue.ToString() }));
				}
			}
		}

		/// <summary>
		/// Runs on StartDate and, through the dependency, on EndDate changes too; it uses the
		/// grandparent's record count to tell which row is last.
		/// </summary>
		private class ExchangeRateStartEndDateRangeRule : CPBusinessRule
		{
			public ExchangeRateStartEndDateRangeRule(IPropertyInfo primaryProperty)
				: base(primaryProperty, string.Empty, string.Empty)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (ExchangeRateItemEntity) context.Target;
				var exchangeRateEntity = (ExchangeRateEntity) ((ExchangeRateItemEntityList) target.Parent).Parent;
				var pc = PageContentNameValueList.GetStrings(new[] {"71560", "71561", "64535"});
				if (target.Status == "D")
					return;

				// A missing start date is allowed only when RowNumber is 0 or -1, so the first
				// row, or a row never given a number, may be open at the start.
				if (target.StartDate.IsEmpty && target.RowNumber > 0)
				{
					context.AddErrorResult(StartDateProperty, pc.GetItemByKey("71560").Value);
				}
				// A missing end date is allowed only when RowNumber equals TotalRecordsAffected.
				// For example, with 3 records, row 3 may be open-ended but rows 1 and 2 may not.
				if (target.EndDate.IsEmpty && exchangeRateEntity.TotalRecordsAffected != target.RowNumber)
				{
					context.AddErrorResult(EndDateProperty, pc.GetItemByKey("71561").Value);
				}
				// Start and end are compared only when both are set; equal dates pass.
				if (!target.StartDate.IsEmpty)
				{
					if (!target.EndDate.IsEmpty && target.StartDate > target.EndDate)
					{
						context.AddErrorResult(StartDateProperty, pc.GetItemByKey("64535").Value);
					}
				}
			}
		}

		/// <summary>
		/// A new row gets a fresh id, a zero rate, empty dates, RowNumber -1 and AllowDelete true,
		/// so it may be removed at once.
		/// </summary>
		protected void Child_Create(SingleCriteria<ExchangeRateItemEntity, ExchangeRateEntity> criteria)
		{
			LoadProperty(ExchangeRateIdProperty, Guid.NewGuid());
			LoadProperty(ExchangeRateProperty, decimal.Zero);
			LoadProperty<SmartDate>(StartDateProperty, null);
			LoadProperty<SmartDate>(EndDateProperty, null);
			LoadProperty(RowNumberProperty, -1);
			LoadProperty(StatusProperty, string.Empty);
			LoadProperty(AllowDeleteProperty, true);
		}
		
		/// <summary>
		/// Marking the object as a child means it is saved through its parent list, not on its own.
		/// </summary>
		public ExchangeRateItemEntity()
		{
			MarkAsChild();
			DisableIEditableObject = true;
		}
		
		public static ExchangeRateItemEntity GetExchangeRateItemEntity(CPSafeDataReader reader)
		{
			return DataPortal.FetchChild<ExchangeRateItemEntity>(reader);
		}
		
		/// <summary>
		/// Reads the current reader row without moving it; the list's fetch loop calls Read before
		/// each item.
		/// </summary>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			LoadProperty(StatusProperty, string.Empty);
			LoadProperty(RowNumberProperty, -1);
			LoadProperty(ExchangeRateIdProperty, reader.GetGuid("ExchangeRateID"));
			LoadProperty(ExchangeRateProperty, reader.GetDecimal("Rate"));
			LoadProperty(StartDateProperty, reader.GetSmartDate("StartDate"));
			LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
			LoadProperty(AllowDeleteProperty, reader.GetBoolean("AllowDelete"));

		}
		
		/// <summary>
		/// Writes a new row in the caller's transaction, taking the currency pair from the
		/// grandparent ExchangeRateEntity.
		/// </summary>
		protected void Child_Insert(System.Data.Common.DbTransaction tx)
		{
			// A row added and then marked "D" before saving has no database row, so nothing is
			// written for it.
			if (ReadProperty(StatusProperty) == "D")
				return;
			var db = CPUtilities.CreateDatabase();
			var er = (ExchangeRateEntity) ((ExchangeRateItemEntityList) Parent).Parent;
			
			
			// GlobalContext must hold "LoggedInUser" as a Guid string; new Guid below throws
			// FormatException otherwise.
			string loggedInUser = ApplicationContext.GlobalContext["LoggedInUser"].ToString();
			var sb = new System.Text.StringBuilder(512);
			
			#region SQL Statement
			sb.Append("INSERT Into ExchangeRates (BaseCurr, ToCurr, ExchangeRateID, Rate,StartDate,EndDate,UpdatedOn, UpdatedBy)");
			sb.Append(" VALUES(@BaseCurr, @ToCurr, @ExchangeRateID,@Rate,@StartDate,@EndDate, GetDate(), @UpdatedBy)");
			#endregion
			using (var cmd = CPUtilities.GetSqlStringCommand(db,sb.ToString()))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@BaseCurr", System.Data.DbType.String, er.BaseCurrency);
				db.AddInParameter(cmd, "@ToCurr", System.Data.DbType.String, er.ToCurrency);
				db.AddInParameter(cmd, "@ExchangeRateID", System.Data.DbType.Guid, ReadProperty(ExchangeRateIdProperty));
				db.AddInParameter(cmd, "@Rate", System.Data.DbType.Decimal, ReadProperty(ExchangeRateProperty));
				
				//StartDate
				if (ReadProperty(StartDateProperty).IsEmpty)
				{
					// An empty SmartDate is sent as DBNull, so open-ended dates are stored as
					// NULL.
					db.AddInParameter(cmd, "@StartDate", System.Data.DbType.Date, DBNull.Value);
				} else {
					db.AddInParameter(cmd, "@StartDate", System.Data.DbType.Date, ReadProperty(StartDateProperty));
				}
				
				//EndDate
				if (ReadProperty(EndDateProperty).IsEmpty)
				{
					db.AddInParameter(cmd, "@EndDate", System.Data.DbType.Date, DBNull.Value);
				} else {
					db.AddInParameter(cmd, "@EndDate", System.Data.DbType.Date, ReadProperty(EndDateProperty));
				}
				
				
				db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, new Guid(loggedInUser));
				cmd.ExecuteNonQuery();
				
			}
		}
		
		/// <summary>
		/// Saves a changed row in the caller's transaction: a row marked "D" is deleted by its id,
		/// and any other row has its rate, dates and audit fields updated.
		/// </summary>
		protected void Child_Update(System.Data.Common.DbTransaction tx)
		{
			var loggedInUser = ApplicationContext.GlobalContext["LoggedInUser"].ToString();


			var db = CPUtilities.CreateDatabase();
			var sb = new System.Text.StringBuilder(256);

			// Status "D" removes the row here, since deleted items are not taken out of the list.
			if (ReadProperty(StatusProperty) == "D")
			{
				var deleteSql = "Delete ExchangeRates where ExchangeRateID=@ExchangeRateID";
				using (var cmd = CPUtilities.GetSqlStringCommand(db, deleteSql))
				{
					cmd.Connection = tx.Connection;
					cmd.Transaction = tx;
					db.AddInParameter(cmd, "@ExchangeRateID", System.Data.DbType.Guid, ReadProperty(ExchangeRateIdProperty));
					cmd.ExecuteNonQuery();                    	
				}
			}
			else
			{
				#region SQL Statement
				// BaseCurr and ToCurr are left unchanged; only the rate, dates and audit columns
				// are set.
				sb.Append("UPDATE ExchangeRates ");
				sb.Append("SET Rate = @Rate, ");
				sb.Append("StartDate =@StartDate, ");
				sb.Append("EndDate = @EndDate, ");
				sb.Append("updatedOn = Getdate(), ");
				sb.Append("UpdatedBy =@UpdatedBy ");
				sb.Append("WHERE ExchangeRateId =@ExchangeRateId");
				#endregion
				using (var cmd = CPUtilities.GetSqlStringCommand(db,sb.ToString()))
				{
					cmd.Connection = tx.Connection;
					cmd.Transaction = tx;
					db.AddInParameter(cmd, "@Rate", System.Data.DbType.Decimal, ReadProperty(ExchangeRateProperty));
					
					//startdate
					if (ReadProperty(StartDateProperty).IsEmpty)
					{
						db.AddInParameter(cmd, "@StartDate", System.Data.DbType.Date, System.DBNull.Value);
					} else {
						db.AddInParameter(cmd, "@StartDate", System.Data.DbType.Date, ReadProperty(StartDateProperty));
					}
					
					//EndDate
					if (ReadProperty(EndDateProperty).IsEmpty)
					{
						db.AddInParameter(cmd, "@EndDate", System.Data.DbType.Date, System.DBNull.Value);
					} else {
						db.AddInParameter(cmd, "@EndDate", System.Data.DbType.Date, ReadProperty(EndDateProperty));
					}
					
					
					db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, new Guid(loggedInUser));
					
					db.AddInParameter(cmd, "@ExchangeRateId", System.Data.DbType.Guid, ReadProperty(ExchangeRateIdProperty));
					cmd.ExecuteNonQuery();
				}
				
			}

		}
		
		protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
		{
		}
	}
}

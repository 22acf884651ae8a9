/*
 * Defines the child business object for one metric row attached to a portfolio item, and the list
 * that holds these rows for one portfolio item. Loading runs from the list's Child_Fetch, which
 * walks a data reader row by row and builds each item through GetItem, Child_Fetch and Fetch.
 * Saving runs Child_Insert, Child_Update or Child_DeleteSelf inside a transaction supplied by the
 * caller. Each save climbs the parent chain (metric, metric list, portfolio item, item list,
 * portfolio) to get PortfolioItemId and PortfolioId, which together with MetricId identify the
 * database row. When Weighting or MetricId changes, or the list's contents change, the owning
 * portfolio item is asked to recheck the rules on its Metrics property.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;

namespace Albezo.BusinessServices.Portfolio
{
	/// <summary>
	/// Represents a metric of a portfolio item
	/// </summary>
	[Serializable]
	public class PortfolioItemMetricEntity : CPBusinessBase<PortfolioItemMetricEntity>
	{
		#region Private Fields

		#region Property Definitions

		#region MetricId

		/// <summary>
		/// MetricId is one of the three key columns that update and delete match on, and the setter
		/// is internal. Changing it on a fetched object makes the next update or delete target the
		/// row with the new id.
		/// </summary>
		public static readonly PropertyInfo<Guid> MetricIdProperty = RegisterProperty<Guid>(p => p.MetricId);

		public Guid MetricId
		{
			get { return GetProperty(MetricIdProperty); }
			internal set { SetProperty(MetricIdProperty, value); }
		}

		#endregion

		#region Weighting

		/// <summary>
		/// A change to Weighting makes the owning portfolio item recheck its Metrics rules (see the
		/// PropertyChanged handler).
		/// </summary>
		public static readonly PropertyInfo<Decimal> WeightingProperty =
			RegisterProperty<Decimal>(p => p.Weighting);

		public Decimal Weighting
		{
			get { return GetProperty(WeightingProperty); }
			set { SetProperty(WeightingProperty, value); }
		}

		#endregion

		#region ThresholdOnTargetTypeId

		/// <summary>
		/// Written to the database through its DBValue, and checked by a required rule added in
		/// AddRules.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ThresholdOnTargetTypeIdProperty =
			RegisterProperty<IdentityField<Guid>>(p => p.ThresholdOnTargetTypeId);

		public IdentityField<Guid> ThresholdOnTargetTypeId
		{
			get { return GetProperty(ThresholdOnTargetTypeIdProperty); }
			set { SetProperty(ThresholdOnTargetTypeIdProperty, value); }
		}

		#endregion

		#region ThresholdOnTargetStart

		public static readonly PropertyInfo<Decimal> ThresholdOnTargetStartProperty =
			RegisterProperty<Decimal>(p => p.ThresholdOnTargetStart);

		public Decimal ThresholdOnTargetStart
		{
			get { return GetProperty(ThresholdOnTargetStartProperty); }
			set { SetProperty(ThresholdOnTargetStartProperty, value); }
		}

		#endregion

		#region ThresholdOnProblemStart

		public static readonly PropertyInfo<Decimal> ThresholdOnProblemStartProperty =
			RegisterProperty<Decimal>(p => p.ThresholdOnProblemStart);

		public Decimal ThresholdOnProblemStart
		{
			get { return GetProperty(ThresholdOnProblemStartProperty); }
			set { SetProperty(ThresholdOnProblemStartProperty, value); }
		}

		#endregion

		#region TargetValue

		public static readonly PropertyInfo<Decimal> TargetValueProperty =
			RegisterProperty<Decimal>(p => p.TargetValue);

		public Decimal TargetValue
		{
			get { return GetProperty(TargetValueProperty); }
			set { SetProperty(TargetValueProperty, value); }
		}

		#endregion
		
		#region TargetDate

		/// <summary>
		/// Written through DBValue on both insert and update.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> TargetDateProperty =
			RegisterProperty<SmartDate>(p => p.TargetDate);

		public SmartDate TargetDate
		{
			get { return GetProperty(TargetDateProperty); }
			set { SetProperty(TargetDateProperty, value); }
		}

		#endregion
		
		#region CreatedOn

		/// <summary>
		/// Filled only by Fetch; insert and update write GetDate() on the database server instead,
		/// so this value is never sent and is not refreshed after a save.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);

		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
			set { SetProperty(CreatedOnProperty, value); }
		}

		#endregion

		#region CreatedBy

		/// <summary>
		/// Overwritten on insert with the logged-in user, so a value set by a caller is not
		/// persisted.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty =
			RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);

		public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
			set { SetProperty(CreatedByProperty, value); }
		}

		#endregion

		#region UpdatedOn

		/// <summary>
		/// Like CreatedOn, the database sets this with GetDate() and the in-memory value is not
		/// written back.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);

		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
			set { SetProperty(UpdatedOnProperty, value); }
		}

		#endregion

		#region UpdatedBy

		/// <summary>
		/// Overwritten with the logged-in user on both insert and update.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> UpdatedByProperty =
			RegisterProperty<IdentityField<Guid>>(p => p.UpdatedBy);

		public IdentityField<Guid> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
			set { SetProperty(UpdatedByProperty, value); }
		}

		#endregion
		
		#region IsThresholdAbsolute

		public static readonly PropertyInfo<bool> IsThresholdAbsoluteProperty = RegisterProperty<bool>(p => p.IsThresholdAbsolute);

		public bool IsThresholdAbsolute
		{
			get { return GetProperty(IsThresholdAbsoluteProperty); }
			set { SetProperty(IsThresholdAbsoluteProperty, value); }
		}

		#endregion

		#endregion

		#endregion

		#region Util

		/// <summary>
		/// Pipe-delimited record of the property names changed since construction; it starts as "|"
		/// and each name is appended followed by "|". For example, after Weighting and then
		/// MetricId change it reads "|Weighting|MetricId|".
		/// </summary>
		string touchedProperties = "|";

		/// <summary>
		/// Searches for the name wrapped in pipes, so only whole names match: "Target" does not
		/// match inside "|TargetValue|".
		/// </summary>
		public bool IsPropertyTouched(string propertyName)
		{
			return touchedProperties.IndexOf("|" + propertyName + "|") > -1;
		}

		/// <summary>
		/// Sets the 'Dirty' flag on this object
		/// </summary>
		internal void ForceDirty()
		{
			// In CSLA, passing true to MarkDirty suppresses the property-changed notification, so
			// the PropertyChanged handler does not run and nothing is added to touchedProperties.
			this.MarkDirty(true);
		}

		/// <summary>
		/// Adds business rules to this object
		/// </summary>
		protected override void AddBusinessRules()
		{
			// The base rules are added first, then the rules that depend on page content fetched
			// by the loader command.
			base.AddBusinessRules();

			// Page ids whose content and metadata the loader command fetches.
			MobileList<string> NumbersRules = new MobileList<string> {BTSUi.PageIdCommon, BTSUi.PageIdGlobal};

			// Runs synchronously and returns the loaded page content and metadata.
			var loaderCmd = BusinessRulesLoaderCommand.Execute(NumbersRules);

			AddRules(loaderCmd.PageContent, loaderCmd.MetaData);
		}

		/// <summary>
		/// Adds no rules when the page content is null, so in that case MetricId and
		/// ThresholdOnTargetTypeId are not required.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
		{

			if (pc != null)
			{

				#region MetricId

				// Both required rules pass the same message key and numeric argument, each with
				// its own property name.
				BusinessRules.AddRule(new GuidRequiredRule(MetricIdProperty, MetricIdProperty.Name, "60055", -9));

				#endregion

				#region ThresholdOnTargetTypeId

				BusinessRules.AddRule(new GuidRequiredRule(ThresholdOnTargetTypeIdProperty, ThresholdOnTargetTypeIdProperty.Name, "60055", -9));

				#endregion
			}
		}

		#endregion

		#region Event Handlers

		/// <summary>
		/// Runs on every property change raised through the CSLA setters; LoadProperty calls in
		/// Fetch and the save methods do not raise it.
		/// </summary>
		private void PortfolioItemMetricEntity_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			string prop = e.PropertyName;

			#region No Comments

			// Changes raised while the object is busy are ignored. An empty name, which by
			// convention signals that all properties changed, is skipped so that "" is never
			// recorded.
			if (this.IsBusy || prop.Length == 0)
				return;

			#endregion

			#region Mark touched properties

			// The pipe-wrapped lookup keeps each name in the list only once, however often it
			// changes.
			if (touchedProperties.IndexOf("|" + prop + "|") == -1)
				touchedProperties += prop + "|";

			#endregion

			#region Others

			switch (e.PropertyName)
			{
				// Both properties feed the portfolio item's Metrics rules. This branch requires
				// the item to sit in a PortfolioItemMetricEntityList whose Parent is a
				// PortfolioItemEntity; otherwise the casts or the member access throw.
				case "Weighting":
				case "MetricId":
					PortfolioItemEntity portfolioItem = (PortfolioItemEntity)((PortfolioItemMetricEntityList)Parent).Parent;
					portfolioItem.CheckRulesFromOutside(PortfolioItemEntity.MetricsProperty);
					break;
			}

			#endregion

		}

		#endregion

		#region Constructors

		public PortfolioItemMetricEntity()
		{
			// Turns off CSLA's IEditableObject begin/cancel/end edit handling for this child; the
			// handler subscription below lasts for the object's lifetime.
			DisableIEditableObject = true;
			PropertyChanged += PortfolioItemMetricEntity_PropertyChanged;
		}

		#endregion

		#region Factory Methods

		/// <summary>
		/// The caller must have positioned the reader on a row already; this reads that row and
		/// does not advance it.
		/// </summary>
		internal static PortfolioItemMetricEntity GetItem(CPSafeDataReader reader)
		{
			return Csla.DataPortal.FetchChild<PortfolioItemMetricEntity>(reader);
		}

		#endregion

		#region DataPortal

		protected void InitializeLists()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PortfolioItemMetricEntity"/> class
		/// </summary>
		/// <param name="criteria">Criteria holding the parent metric list</param>
		protected void Child_Create(SingleCriteria<PortfolioItemMetricEntity, PortfolioItemMetricEntityList> criteria)
		{
			// Criteria.Value is the list that requested the new item (see NewItem).
			InitializeIdentityFields();
			InitializeLists();
			// The chain of casts requires the list to belong to a portfolio item inside a
			// PortfolioItemEntityList owned by a PortfolioEntity; otherwise an
			// InvalidCastException is thrown.
			PortfolioEntity parentPortfolio = (PortfolioEntity)((PortfolioItemEntityList)((PortfolioItemEntity)criteria.Value.Parent).Parent).Parent;

			// Runs the rules right away, so the new object's broken-rule state reflects its
			// default values before any property is set.
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads a PortfolioItemMetricEntity object from the data reader
		/// </summary>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			InitializeIdentityFields();
			InitializeLists();
			// Values are loaded with LoadProperty, so no PropertyChanged fires and the loaded
			// object starts with nothing in touchedProperties.
			Fetch(reader);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads the properties from the data reader
		/// </summary>
		protected void Fetch(CPSafeDataReader reader)
		{
			// Column names must match the result set the list is fetched from; CreatedBy and
			// UpdatedBy each read an id column plus name and alternate-name columns.
			LoadProperty(MetricIdProperty, reader.GetGuid("MetricId"));
			LoadProperty(WeightingProperty, reader.GetDecimal("Weighting"));
			LoadProperty(ThresholdOnTargetTypeIdProperty, reader.GetIdentityField("ThresholdOnTargetTypeId"));
			LoadProperty(ThresholdOnTargetStartProperty, reader.GetDecimal("ThresholdOnTargetStart"));
			LoadProperty(ThresholdOnProblemStartProperty, reader.GetDecimal("ThresholdOnProblemStart"));
			LoadProperty(TargetValueProperty, reader.GetDecimal("TargetValue"));
			LoadProperty(TargetDateProperty, reader.GetSmartDate("TargetDate"));
			LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty(UpdatedByProperty, reader.GetIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty(IsThresholdAbsoluteProperty, reader.GetBoolean("IsThresholdAbsolute"));
		}


		/// <summary>
		/// Inserts a new portfolio item metric into the database
		/// </summary>
		protected void Child_Insert(System.Data.Common.DbTransaction tx)
		{

			// GlobalContext["LoggedInUser"] must hold a Guid string. A missing entry throws
			// NullReferenceException on ToString, and a malformed one throws FormatException
			// before any SQL runs.
			LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));


			// Parent ids are read at save time, so a metric always saves under its current
			// portfolio item and portfolio.
			PortfolioItemEntity parentPortfolioItem = ((PortfolioItemMetricEntityList)Parent).Parent as
				PortfolioItemEntity;
			PortfolioEntity parentPortfolio = ((PortfolioItemEntityList)parentPortfolioItem.Parent).Parent as PortfolioEntity;

			var db = CPUtilities.CreateDatabase();

			// The statement is fixed text; every value goes in as a parameter. CreatedOn and
			// UpdatedOn come from GetDate() on the database server.
			System.Text.StringBuilder sbcommand = new System.Text.StringBuilder();
			sbcommand.Append("INSERT INTO  [PortfolioItemMetrics] (");
			sbcommand.Append("             PortfolioItemId ");
			sbcommand.Append("            ,PortfolioId ");
			sbcommand.Append("            ,PortfolioCategoryId ");
			sbcommand.Append("            ,MetricId ");
			sbcommand.Append("            ,Weighting ");
			sbcommand.Append("            ,ThresholdOnTargetTypeId ");
			sbcommand.Append("            ,ThresholdOnTargetStart ");
			sbcommand.Append("            ,ThresholdOnProblemStart ");
			sbcommand.Append("            ,TargetValue ");
			sbcommand.Append("            ,TargetDate ");
			sbcommand.Append("            ,CreatedOn ");
			sbcommand.Append("            ,CreatedBy ");
			sbcommand.Append("            ,UpdatedOn ");
			sbcommand.Append("            ,UpdatedBy ");
			sbcommand.Append("            ,IsThresholdAbsolute ");
			sbcommand.Append(") VALUES (");
			sbcommand.Append("             @PortfolioItemId ");
			sbcommand.Append("            ,@PortfolioId ");
			sbcommand.Append("            ,@PortfolioCategoryId ");
			sbcommand.Append("            ,@MetricId ");
			sbcommand.Append("            ,@Weighting ");
			sbcommand.Append("            ,@ThresholdOnTargetTypeId ");
			sbcommand.Append("            ,@ThresholdOnTargetStart ");
			sbcommand.Append("            ,@ThresholdOnProblemStart ");
			sbcommand.Append("            ,@TargetValue ");
			sbcommand.Append("            ,@TargetDate ");
			sbcommand.Append("            ,GetDate() ");
			sbcommand.Append("            ,@CreatedBy ");
			sbcommand.Append("            ,GetDate() ");
			sbcommand.Append("            ,@UpdatedBy ");
			sbcommand.Append("            ,@IsThresholdAbsolute ");
			sbcommand.Append(")");

			using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sbcommand.ToString()))
			{
				// Enlisting on the caller's connection and transaction makes this insert commit or
				// roll back together with the rest of the save.
				command.Connection = tx.Connection;
				command.Transaction = tx;

				db.AddInParameter(command, "@PortfolioItemId", System.Data.DbType.Guid, parentPortfolioItem.PortfolioItemId);
				db.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, parentPortfolio.PortfolioId);
				// The category is copied from the owning portfolio onto each metric row; DBValue
				// lets an empty category be stored as its database value.
				db.AddInParameter(command, "@PortfolioCategoryId", System.Data.DbType.Guid, parentPortfolio.PortfolioCategoryId.DBValue);
				db.AddInParameter(command, "@MetricId", System.Data.DbType.Guid, ReadProperty(MetricIdProperty));
				db.AddInParameter(command, "@Weighting", System.Data.DbType.Decimal, ReadProperty(WeightingProperty));
				db.AddInParameter(command, "@ThresholdOnTargetTypeId", System.Data.DbType.Guid, ReadProperty(ThresholdOnTargetTypeIdProperty).DBValue);
				db.AddInParameter(command, "@ThresholdOnTargetStart", System.Data.DbType.Decimal, ReadProperty(ThresholdOnTargetStartProperty));
				db.AddInParameter(command, "@ThresholdOnProblemStart", System.Data.DbType.Decimal, ReadProperty(ThresholdOnProblemStartProperty));
				db.AddInParameter(command, "@TargetValue", System.Data.DbType.Decimal, ReadProperty(TargetValueProperty));
				// An empty target date is stored as its DBValue (NULL), as update does.
				db.AddInParameter(command, "@TargetDate", System.Data.DbType.DateTime, ReadProperty(TargetDateProperty).DBValue);
				db.AddInParameter(command, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
				db.AddInParameter(command, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
				db.AddInParameter(command, "@IsThresholdAbsolute", System.Data.DbType.Boolean, ReadProperty(IsThresholdAbsoluteProperty));

				// One row is inserted; a duplicate key or constraint failure surfaces as an
				// exception from here and fails the enclosing transaction.
				command.ExecuteNonQuery();
			}

			//update child objects
			FieldManager.UpdateChildren(tx);
		}

		/// <summary>
		/// Updates the portfolio item metric
		/// </summary>
		protected void Child_Update(System.Data.Common.DbTransaction tx)
		{
			// Only UpdatedBy is restamped; CreatedBy stays as loaded and is not in the SET list.
			LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

			PortfolioItemEntity parentPortfolioItem = ((PortfolioItemMetricEntityList)Parent).Parent as
				PortfolioItemEntity;
			PortfolioEntity parentPortfolio = ((PortfolioItemEntityList)parentPortfolioItem.Parent).Parent as PortfolioEntity;

			var db = CPUtilities.CreateDatabase();

			System.Text.StringBuilder sbcommand = new System.Text.StringBuilder();
			// MetricId, CreatedOn and CreatedBy are not in the SET list. The row is found by
			// PortfolioItemId, PortfolioId and MetricId, and PortfolioCategoryId is rewritten from
			// the current portfolio.
			sbcommand.Append("UPDATE  [PortfolioItemMetrics] ");
			sbcommand.Append("SET     Weighting = @Weighting ");
			sbcommand.Append("       ,PortfolioCategoryId = @PortfolioCategoryId ");
			sbcommand.Append("       ,ThresholdOnTargetTypeId = @ThresholdOnTargetTypeId ");
			sbcommand.Append("       ,ThresholdOnTargetStart = @ThresholdOnTargetStart ");
			sbcommand.Append("       ,ThresholdOnProblemStart = @ThresholdOnProblemStart ");
			sbcommand.Append("       ,TargetValue = @TargetValue ");
			sbcommand.Append("       ,TargetDate = @TargetDate ");
			sbcommand.Append("       ,UpdatedOn = GetDate() ");
			sbcommand.Append("       ,UpdatedBy = @UpdatedBy ");
			sbcommand.Append("       ,IsThresholdAbsolute = @IsThresholdAbsolute ");
			sbcommand.Append("WHERE   PortfolioItemId = @PortfolioItemId ");
			sbcommand.Append("AND     PortfolioId = @PortfolioId ");
			sbcommand.Append("AND     MetricId = @MetricId ");

			using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sbcommand.ToString()))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;

				db.AddInParameter(command, "@PortfolioItemId", System.Data.DbType.Guid, parentPortfolioItem.PortfolioItemId);
				db.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, parentPortfolio.PortfolioId);
				db.AddInParameter(command, "@PortfolioCategoryId", System.Data.DbType.Guid, parentPortfolio.PortfolioCategoryId.DBValue);
				db.AddInParameter(command, "@MetricId", System.Data.DbType.Guid, ReadProperty(MetricIdProperty));
				db.AddInParameter(command, "@Weighting", System.Data.DbType.Decimal, ReadProperty(WeightingProperty));
				db.AddInParameter(command, "@ThresholdOnTargetTypeId", System.Data.DbType.Guid, ReadProperty(ThresholdOnTargetTypeIdProperty).DBValue);
				db.AddInParameter(command, "@ThresholdOnTargetStart", System.Data.DbType.Decimal, ReadProperty(ThresholdOnTargetStartProperty));
				db.AddInParameter(command, "@ThresholdOnProblemStart", System.Data.DbType.Decimal, ReadProperty(ThresholdOnProblemStartProperty));
				db.AddInParameter(command, "@TargetValue", System.Data.DbType.Decimal, ReadProperty(TargetValueProperty));
				db.AddInParameter(command, "@TargetDate", System.Data.DbType.DateTime, ReadProperty(TargetDateProperty).DBValue);
				db.AddInParameter(command, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
				db.AddInParameter(command, "@IsThresholdAbsolute", System.Data.DbType.Boolean, ReadProperty(IsThresholdAbsoluteProperty));

				// If no row matches the three keys, zero rows are affected and no error is raised
				// here.
				command.ExecuteNonQuery();
			}

			//update child objects
			FieldManager.UpdateChildren(tx);
		}

		/// <summary>
		/// Self deletion of the Portfolio Item Metric record
		/// </summary>
		protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
		{
			// Keys come from the parent chain just as they do in insert and update, so the item
			// must still be attached to its list when the delete runs.
			PortfolioItemEntity parentPortfolioItem = ((PortfolioItemMetricEntityList)Parent).Parent as PortfolioItemEntity;
			PortfolioEntity parentPortfolio = ((PortfolioItemEntityList)parentPortfolioItem.Parent).Parent as PortfolioEntity;

			var db = CPUtilities.CreateDatabase();

			System.Text.StringBuilder sbcommand = new System.Text.StringBuilder();
			// Deletes at most the one row identified by the same three keys used by update.
			sbcommand.Append("DELETE FROM PortfolioItemMetrics ");
			sbcommand.Append("WHERE  PortfolioItemId = @PortfolioItemId ");
			sbcommand.Append("       AND PortfolioId = @PortfolioId ");
			sbcommand.Append("       AND MetricId = @MetricId ");
			using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sbcommand.ToString()))
			{
				command.Connection = tx.Connection;
				command.Transaction = tx;
				db.AddInParameter(command, "@PortfolioItemId", System.Data.DbType.Guid, parentPortfolioItem.PortfolioItemId);
				db.AddInParameter(command, "@PortfolioId", System.Data.DbType.Guid, parentPortfolio.PortfolioId);
				db.AddInParameter(command, "@MetricId", System.Data.DbType.Guid, ReadProperty(MetricIdProperty));

				command.ExecuteNonQuery();
			}
		}

		#endregion
	}


	/// <summary>
	/// Represents a list of portfolio item metrics
	/// </summary>
	[Serializable]
	public class PortfolioItemMetricEntityList : CPBusinessListBase<PortfolioItemMetricEntityList, PortfolioItemMetricEntity>
	{
		#region Behaviors

		/// <summary>
		/// CreateChild runs the item's Child_Create with this list as criteria; Add then raises
		/// OnCollectionChanged, which asks the portfolio item to recheck its metrics.
		/// </summary>
		internal PortfolioItemMetricEntity NewItem()
		{
			PortfolioItemMetricEntityList parent = this;
			PortfolioItemMetricEntity item = DataPortal.CreateChild<PortfolioItemMetricEntity>(new SingleCriteria<PortfolioItemMetricEntity, PortfolioItemMetricEntityList>(parent));
			Add(item);
			return item;
		}

		/// <summary>
		/// Sets the 'Dirty' flag on every child object
		/// </summary>
		internal void MakeAllChildrenDirty()
		{
			// Child_Update rewrites PortfolioCategoryId from the owning portfolio, so marking
			// every child dirty makes the next save update each existing row, including that
			// column.
			foreach (PortfolioItemMetricEntity subObject in this)
				subObject.ForceDirty();
		}

		#endregion

		#region Factory Methods

		internal static PortfolioItemMetricEntityList NewList()
		{
			// Created directly rather than through the data portal, so the result is an empty list
			// with no rows loaded.
			return new PortfolioItemMetricEntityList();
		}

		internal static PortfolioItemMetricEntityList GetList(CPSafeDataReader reader)
		{
			// The reader is consumed to its end by Child_Fetch below.
			return DataPortal.FetchChild<PortfolioItemMetricEntityList>(reader);
		}

		#endregion

		/// <summary>
		/// The base handler runs first. The recheck is skipped while the list is busy or has no
		/// parent, for example during construction before it is attached to a portfolio item.
		/// </summary>
		protected override void OnCollectionChanged(System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
		{
			base.OnCollectionChanged(e);
			var portfolioItem = Parent as PortfolioItemEntity;

			if (IsBusy || Parent == null)
				return;

			portfolioItem.CheckRulesFromOutside(PortfolioItemEntity.MetricsProperty);
		}

		#region Data Access

		/// <summary>
		/// Loads all PortfolioItemMetric objects.
		/// </summary>
		protected void Child_Fetch(CPSafeDataReader reader)
		{
			// Notifications are switched off while rows are added and switched back on once the
			// reader is exhausted.
			RaiseListChangedEvents = false;
			// Each Read moves to the next row, and GetItem reads that row; an empty result set
			// leaves the list empty.
			while (reader.Read())
			{
				this.Add(PortfolioItemMetricEntity.GetItem(reader));
			}
			RaiseListChangedEvents = true;
		}

		#endregion
	}

}

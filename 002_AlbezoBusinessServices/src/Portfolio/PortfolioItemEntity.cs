/*
 * Defines one editable child row of a portfolio, stored in the PortfolioItems table, that sits in
 * a PortfolioItemEntityList whose parent is a PortfolioEntity. Objects come either from
 * Child_Create (new, with rules checked at once) or from GetItem through the data portal into
 * Child_Fetch and Fetch, which load columns from a reader. SetupPropertyTracking then snapshots
 * the id so the read-only rule can detect later changes. Validation rules check the item's metric
 * list against the parent portfolio, and a Weighting change asks the portfolio to re-check its
 * Items rules. Saves run inside the caller's transaction: insert revives a soft-deleted row when
 * one exists, update rewrites the row, delete only flags it, and metric children are saved
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;

using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Serialization;
using Csla.Rules;
using System.ComponentModel;
using Csla.Rules.CommonRules;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.MetaDataV2;

using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Portfolio
{
#line hidden
    /// <summary>
    /// Serializable so the object graph can be passed through the CSLA data portal and cloned.
    /// </summary>
    [Serializable()]
    public class PortfolioItemEntity : CPBusinessBase<PortfolioItemEntity>, IPropertyTracking
    {

        #region [ Business Methods ]

        /// <summary>
        /// Key of the item; every SQL statement below pairs it with the parent portfolio's
        /// PortfolioId, and ReadonlyPropertyRule reports an error if it changes on an object that
        /// is not new.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> PortfolioItemIdProperty = RegisterProperty<System.Guid>(p => p.PortfolioItemId);
        public System.Guid PortfolioItemId
        {
            get
            {
                return GetProperty(PortfolioItemIdProperty);
            }
            set
            {
                SetProperty(PortfolioItemIdProperty, value);
            }
        }

        /// <summary>
        /// Fetch fills this from the pfitemcode1 and pfitemdesc1 columns; on save a null Id is
        /// written as Guid.Empty rather than a database null. Codes 2 and 3 follow the same
        /// pattern.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> PfItemCode1Property = RegisterProperty<IdentityField<Guid?>>(p => p.PfItemCode1);
        public IdentityField<Guid?> PfItemCode1
        {
            get { return GetProperty(PfItemCode1Property); }
            set { SetProperty(PfItemCode1Property, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> PfItemCode2Property = RegisterProperty<IdentityField<Guid?>>(p => p.PfItemCode2);
        public IdentityField<Guid?> PfItemCode2
        {
            get { return GetProperty(PfItemCode2Property); }
            set { SetProperty(PfItemCode2Property, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> PfItemCode3Property = RegisterProperty<IdentityField<Guid?>>(p => p.PfItemCode3);
        public IdentityField<Guid?> PfItemCode3
        {
            get { return GetProperty(PfItemCode3Property); }
            set { SetProperty(PfItemCode3Property, value); }
        }

        /// <summary>
        /// Limited to 255 characters by a rule in AddRules; the same holds for PfItemText2 and
        /// PfItemText3.
        /// </summary>
        public static readonly PropertyInfo<string> PfItemText1Property = RegisterProperty<string>(p => p.PfItemText1);
        public string PfItemText1
        {
            get { return GetProperty(PfItemText1Property); }
            set { SetProperty(PfItemText1Property, value); }
        }

        public static readonly PropertyInfo<string> PfItemText2Property = RegisterProperty<string>(p => p.PfItemText2);
        public string PfItemText2
        {
            get { return GetProperty(PfItemText2Property); }
            set { SetProperty(PfItemText2Property, value); }
        }

        public static readonly PropertyInfo<string> PfItemText3Property = RegisterProperty<string>(p => p.PfItemText3);
        public string PfItemText3
        {
            get { return GetProperty(PfItemText3Property); }
            set { SetProperty(PfItemText3Property, value); }
        }

        /// <summary>
        /// Saved as a decimal column; setting it raises PropertyChanged, which the handler below
        /// uses to re-check the parent portfolio's rules.
        /// </summary>
        public static readonly PropertyInfo<decimal> WeightingProperty = RegisterProperty<decimal>(p => p.Weighting);
        public decimal Weighting
        {
            get { return GetProperty(WeightingProperty); }
            set { SetProperty(WeightingProperty, value); }
        }

        /// <summary>
        /// Loaded by Fetch but never written back; insert and update stamp the dates on the server
        /// with GetDate(), so the in-memory value is not refreshed by a save.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// Child_Insert overwrites this with the id in GlobalContext["LoggedInUser"] before saving.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid>> UpdatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.UpdatedBy);
        public IdentityField<Guid> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        /// <summary>
        /// Display-only values, filled only by Fetch and never saved; they have no setter. The two
        /// manager names come from the EngagementManager and ProjectManager columns.
        /// </summary>
        public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
        public string CustomerName
        {
            get
            {
                return GetProperty(CustomerNameProperty);
            }
        }

        public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);
        public string EngagementName
        {
            get
            {
                return GetProperty(EngagementNameProperty);
            }
        }

        public static readonly PropertyInfo<string> ProjectNameProperty = RegisterProperty<string>(c => c.ProjectName);
        public string ProjectName
        {
            get
            {
                return GetProperty(ProjectNameProperty);
            }
        }

        public static readonly PropertyInfo<string> EngagementManagerNameProperty = RegisterProperty<string>(c => c.EngagementManagerName);
        public string EngagementManagerName
        {
            get
            {
                return GetProperty(EngagementManagerNameProperty);
            }
        }

        public static readonly PropertyInfo<string> ProjectManagerNameProperty = RegisterProperty<string>(c => c.ProjectManagerName);
        public string ProjectManagerName
        {
            get
            {
                return GetProperty(ProjectManagerNameProperty);
            }
        }

        /// <summary>
        /// Child list created empty by InitializeLists (Fetch does not fill it) and saved by
        /// FieldManager.UpdateChildren after the item's own row is written.
        /// </summary>
        public static readonly PropertyInfo<PortfolioItemMetricEntityList> MetricsProperty = RegisterProperty<PortfolioItemMetricEntityList>(c => c.Metrics);
        public PortfolioItemMetricEntityList Metrics
        {
            get
            {
                return GetProperty(MetricsProperty);
            }
        }

        #endregion

        #region IPropertyTracking Members

        /// <summary>
        /// Snapshot of values at load or create time, keyed by property name; ReadonlyPropertyRule
        /// reads it.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Must run after the id is loaded, so Child_Fetch calls it after Fetch and Child_Create
        /// calls it before CheckRules; only the PortfolioItemId entry is recorded.
        /// </summary>
        public void SetupPropertyTracking()
        {
            this.OriginalValues = new MobileDictionary<string, IDataField> {
                {PortfolioItemIdProperty.Name, new DataField<Guid>(ReadProperty(PortfolioItemIdProperty))}
            };
        }

        #endregion

        #region Validation Rules
        /// <summary>
        /// CSLA calls this when it builds the rule set for the type, so the rules below are shared
        /// by all instances rather than set per object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            var metaDataColumnNames = new Csla.Core.MobileList<string>() { "99999", "99998" };
            // Loads page content and metadata for two column keys; the result decides whether any
            // rules are added.
            var ruleRequest = BusinessRulesLoaderCommand.Execute(metaDataColumnNames);

            AddRules(ruleRequest.PageContent, ruleRequest.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData )
        {
            // When no page content comes back, none of the rules below are registered and the
            // object validates with the base rules only.
            if (pc != null)
            {
                BusinessRules.AddRule(new GuidRequiredRule(PortfolioItemIdProperty, PortfolioItemIdProperty.Name, "60055", -9));

                BusinessRules.AddRule(new StringMaxLengthRule(PfItemText3Property, PfItemText3Property.Name, 255));

                BusinessRules.AddRule(new StringMaxLengthRule(PfItemText2Property, PfItemText2Property.Name, 255));

                BusinessRules.AddRule(new StringMaxLengthRule(PfItemText1Property, PfItemText1Property.Name, 255));

                // Attached to Metrics, so it re-runs when the metric list property is checked, not
                // when an individual item's Weighting changes.
                BusinessRules.AddRule(new HundredPercentPortfolioItemMetricsWeightingRule(MetricsProperty, MetricsProperty.Name, string.Empty, -1));

                BusinessRules.AddRule(new ReadonlyPropertyRule(PortfolioItemIdProperty, PortfolioItemIdProperty.Name, string.Empty, -1));

                BusinessRules.AddRule(new MetricsPropertyCountRule(MetricsProperty, MetricsProperty.Name, string.Empty, -1));
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Marks this item and all its metric children dirty so the next save writes every row; the
        /// true argument suppresses the change notification.
        /// </summary>
        internal void ForceDirty()
        {
            MarkDirty(true);
            Metrics.MakeAllChildrenDirty();
        }

        /// <summary>
        /// Lets other classes in the assembly re-run this object's rules, since BusinessRules is
        /// not public.
        /// </summary>
        internal void CheckRulesFromOutside()
        {
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Re-runs only the rules tied to the given property and its dependents.
        /// </summary>
        internal void CheckRulesFromOutside(IPropertyInfo property)
        {
            BusinessRules.CheckRules(property);
        }

        #endregion

        #region Event handling

        /// <summary>
        /// Handling the event PropertyChanged
        /// </summary>
        void PortfolioItemEntity_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Skips the work while the object is busy, while it is not yet attached to a list, or
            // when it has no metrics.
            if (IsBusy || this.Parent == null
                || Metrics.Count == 0)
            {
                return;
            }

            // Matches the property by its literal name, so renaming Weighting requires changing
            // this string too.
            if (e.PropertyName.Equals("Weighting"))
            {
                // Walks list to portfolio; if the list's parent is not a PortfolioEntity this cast
                // throws InvalidCastException.
                var portfolioEntity = (PortfolioEntity)((PortfolioItemEntityList)Parent).Parent;
                portfolioEntity.CheckRulesFromOutside(PortfolioEntity.ItemsProperty);
            }
        }

        #endregion

        public PortfolioItemEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data binding does not begin or cancel
            // edits on this object.
            DisableIEditableObject = true;
            // The handler is attached per instance here, so every object built through this
            // constructor reacts to Weighting changes.
            PropertyChanged += new PropertyChangedEventHandler(PortfolioItemEntity_PropertyChanged);
        }

        /// <summary>
        /// Sets up the PortfolioItem object to be a part of a BusinessListBase<PortfolioItemEntityList, PortfolioItemEntity> list and fetches the object based off of a SafeDataReader object filled by Portfolio stored procedures.
        /// </summary>
        /// <param name="reader">A SafeDataReader with all the required fields to create a PortfolioItem.</param>
        /// <returns>A updated(hydrated) PortfolioItem.</returns>
        internal static PortfolioItemEntity GetItem(CPSafeDataReader reader)
        {
            // The data portal creates the object, calls Child_Fetch with this reader and marks it
            // as an existing child.
            return DataPortal.FetchChild<PortfolioItemEntity>(reader);
        }

        protected void InitializeLists()
        {
            // LoadProperty sets the list without running rules or marking the object dirty.
            LoadProperty(MetricsProperty, PortfolioItemMetricEntityList.NewList());
        }

        /// <summary>
        /// criteria.Value is the owning list; it is set as parent first because
        /// MetricsPropertyCountRule walks Parent to the portfolio when CheckRules runs at the end.
        /// </summary>
        protected void Child_Create(SingleCriteria<PortfolioItemEntity, PortfolioItemEntityList> criteria)
        {
            SetParent(criteria.Value);
            InitializeIdentityFields();
            InitializeLists();

            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Unlike Child_Create, no rules are checked here; the snapshot is taken after Fetch so it
        /// holds the loaded id.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            SetupPropertyTracking();
        }

        /// <summary>
        /// Column names are case-sensitive lookups in the reader; each property is loaded without
        /// rules or dirty marking.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(PortfolioItemIdProperty, reader.GetGuid("PortfolioItemId"));
            LoadProperty(PfItemCode1Property, reader.GetNullableIdentityField("pfitemcode1", "pfitemdesc1"));
            LoadProperty(PfItemCode2Property, reader.GetNullableIdentityField("pfitemcode2", "pfitemdesc2"));
            LoadProperty(PfItemCode3Property, reader.GetNullableIdentityField("pfitemcode3", "pfitemdesc3"));
            LoadProperty(PfItemText1Property, reader.GetString("PfItemText1"));
            LoadProperty(PfItemText2Property, reader.GetString("PfItemText2"));
            LoadProperty(PfItemText3Property, reader.GetString("PfItemText3"));
            LoadProperty(WeightingProperty, reader.GetDecimal("Weighting"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // The audit fields combine an id with name and alternate-name columns.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));

            LoadProperty(CustomerNameProperty, reader.GetString("CustomerName"));
            LoadProperty(EngagementNameProperty, reader.GetString("EngagementName"));
            LoadProperty(ProjectNameProperty, reader.GetString("ProjectName"));
            LoadProperty(EngagementManagerNameProperty, reader.GetString("EngagementManager"));
            LoadProperty(ProjectManagerNameProperty, reader.GetString("ProjectManager"));
        }

        /// <summary>
        /// Both audit ids come from GlobalContext["LoggedInUser"]; a missing key throws
        /// NullReferenceException and a value that is not a Guid string throws FormatException,
        /// aborting the save.
        /// </summary>
        protected void Child_Insert(DbTransaction tx)
        {
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // The portfolio supplies PortfolioId, the category and the item type used in the SQL
            // below.
            PortfolioEntity parentPortfolio = ((PortfolioEntity)((PortfolioItemEntityList)Parent).Parent);

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            bool portfolioItemExists = false;
            // Looks for a soft-deleted row with the same item and portfolio ids, so an item that
            // was removed and then added back with the same id reuses its existing row.
            sb.Append("SELECT 1 FROM PortfolioItems WHERE PortfolioId = @PortfolioId AND PortfolioItemId = @PortfolioItemId AND Deleted = 1");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // Commands are bound to the caller's connection and transaction, so the item row
                // and its metrics commit or roll back together.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, ReadProperty(PortfolioItemIdProperty));
                db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, parentPortfolio.PortfolioId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd, tx)))
                {
                    // True when at least one matching deleted row exists.
                    portfolioItemExists = reader.Read();
                }
            }

            // The same builder is reused for the write statement.
            sb.Clear();

            if (portfolioItemExists)
            {
                // Revives the deleted row by setting Deleted back to 0; CreatedOn and CreatedBy
                // are left as stored, so the CreatedBy loaded above is not written in this branch.
                sb.AppendLine("UPDATE      [PortfolioItems] ");
                sb.AppendLine("SET         PortfolioCategoryId = @PortfolioCategoryId, ");
                sb.AppendLine("            PfItemType = @PfItemType, ");
                sb.AppendLine("            PfItemCode1 = @PfItemCode1, ");
                sb.AppendLine("            PfItemCode2 = @PfItemCode2, ");
                sb.AppendLine("            PfItemCode3 = @PfItemCode3, ");
                sb.AppendLine("            PfItemText1 = @PfItemText1, ");
                sb.AppendLine("            PfItemText2 = @PfItemText2, ");
                sb.AppendLine("            PfItemText3 = @PfItemText3, ");
                sb.AppendLine("            Weighting = @Weighting, ");
                sb.AppendLine("            UpdatedOn = GetDate(), ");
                sb.AppendLine("            UpdatedBy = @UpdatedBy, ");
                sb.AppendLine("            Deleted = 0 ");
                sb.AppendLine("WHERE       PortfolioId = @PortfolioId ");
                sb.AppendLine("            AND PortfolioItemId = @PortfolioItemId ");
                sb.AppendLine("            AND Deleted = 1");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    db.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, ReadProperty(PortfolioItemIdProperty));
                    db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, parentPortfolio.PortfolioId);
                    db.AddInParameter(cmd, "@PortfolioCategoryId", DbType.Guid, parentPortfolio.PortfolioCategoryId.DBValue);
                    // Items of a roll-up portfolio are typed POR, others PRJ; the value is taken
                    // from the parent at save time.
                    db.AddInParameter(cmd, "@PfItemType", DbType.String, parentPortfolio.RollUpPortfolio ? "POR" : "PRJ");
                    // A null code is stored as Guid.Empty; for example an item with no third code
                    // writes an all-zero Guid to PfItemCode3.
                    db.AddInParameter(cmd, "@PfItemCode1", DbType.Guid, ReadProperty(PfItemCode1Property).Id ?? Guid.Empty);
                    db.AddInParameter(cmd, "@PfItemCode2", DbType.Guid, ReadProperty(PfItemCode2Property).Id ?? Guid.Empty);
                    db.AddInParameter(cmd, "@PfItemCode3", DbType.Guid, ReadProperty(PfItemCode3Property).Id ?? Guid.Empty);
                    db.AddInParameter(cmd, "@PfItemText1", DbType.String, ReadProperty(PfItemText1Property));
                    db.AddInParameter(cmd, "@PfItemText2", DbType.String, ReadProperty(PfItemText2Property));
                    db.AddInParameter(cmd, "@PfItemText3", DbType.String, ReadProperty(PfItemText3Property));
                    db.AddInParameter(cmd, "@Weighting", DbType.Decimal, ReadProperty(WeightingProperty));
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    cmd.ExecuteNonQuery();
                }
            }
            else
            {
                // Column and value lists match position by position, and values are bound by
                // parameter name, so the order in which the parameters are added does not matter.
                sb.Append("INSERT INTO  [PortfolioItems] (");
                sb.Append("             PortfolioItemId ");
                sb.Append("            ,PortfolioId ");
                sb.Append("            ,PortfolioCategoryId ");
                sb.Append("            ,PfItemType ");
                sb.Append("            ,PfItemCode1 ");
                sb.Append("            ,PfItemText3 ");
                sb.Append("            ,PfItemText2 ");
                sb.Append("            ,PfItemText1 ");
                sb.Append("            ,PfItemCode3 ");
                sb.Append("            ,PfItemCode2 ");
                sb.Append("            ,Weighting ");
                sb.Append("            ,CreatedOn ");
                sb.Append("            ,CreatedBy ");
                sb.Append("            ,UpdatedOn ");
                sb.Append("            ,UpdatedBy ");
                sb.Append(") VALUES (");
                sb.Append("             @PortfolioItemId ");
                sb.Append("            ,@PortfolioId ");
                sb.Append("            ,@PortfolioCategoryId ");
                sb.Append("            ,@PfItemType ");
                sb.Append("            ,@PfItemCode1 ");
                sb.Append("            ,@PfItemText3 ");
                sb.Append("            ,@PfItemText2 ");
                sb.Append("            ,@PfItemText1 ");
                sb.Append("            ,@PfItemCode3 ");
                sb.Append("            ,@PfItemCode2 ");
                sb.Append("            ,@Weighting ");
                // CreatedOn and UpdatedOn both take the database server's time.
                sb.Append("            ,GetDate() ");
                sb.Append("            ,@CreatedBy ");
                sb.Append("            ,GetDate() ");
                sb.Append("            ,@UpdatedBy ");
                sb.Append(")");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;
                    db.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, ReadProperty(PortfolioItemIdProperty));
                    db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, parentPortfolio.PortfolioId);
                    db.AddInParameter(cmd, "@PortfolioCategoryId", DbType.Guid, parentPortfolio.PortfolioCategoryId.DBValue);
                    db.AddInParameter(cmd, "@PfItemType", DbType.String, parentPortfolio.RollUpPortfolio ? "POR" : "PRJ");
                    db.AddInParameter(cmd, "@PfItemCode1", DbType.Guid, ReadProperty(PfItemCode1Property).Id ?? Guid.Empty);
                    db.AddInParameter(cmd, "@PfItemCode2", DbType.Guid, ReadProperty(PfItemCode2Property).Id ?? Guid.Empty);
                    db.AddInParameter(cmd, "@PfItemCode3", DbType.Guid, ReadProperty(PfItemCode3Property).Id ?? Guid.Empty);
                    db.AddInParameter(cmd, "@PfItemText1", DbType.String, ReadProperty(PfItemText1Property));
                    db.AddInParameter(cmd, "@PfItemText2", DbType.String, ReadProperty(PfItemText2Property));
                    db.AddInParameter(cmd, "@PfItemText3", DbType.String, ReadProperty(PfItemText3Property));
                    db.AddInParameter(cmd, "@Weighting", DbType.Decimal, ReadProperty(WeightingProperty));
                    db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                    db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    cmd.ExecuteNonQuery();
                }
            }

            // Saves the metric children in the same transaction after the item row exists.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Only UpdatedBy is refreshed from the logged-in user; CreatedBy and CreatedOn are not
        /// written.
        /// </summary>
        protected void Child_Update(DbTransaction tx)
        {
            LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            PortfolioEntity parentPortfolio = ((PortfolioEntity)((PortfolioItemEntityList)Parent).Parent);

            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            sb.Append("UPDATE  [PortfolioItems] ");
            sb.Append("SET     PortfolioCategoryId = @PortfolioCategoryId ");
            sb.Append("       ,PfItemType = @PfItemType ");
            sb.Append("       ,PfItemCode1 = @PfItemCode1 ");
            sb.Append("       ,PfItemText3 = @PfItemText3 ");
            sb.Append("       ,PfItemText2 = @PfItemText2 ");
            sb.Append("       ,PfItemText1 = @PfItemText1 ");
            sb.Append("       ,PfItemCode3 = @PfItemCode3 ");
            sb.Append("       ,PfItemCode2 = @PfItemCode2 ");
            sb.Append("       ,Weighting = @Weighting ");
            sb.Append("       ,UpdatedOn = GetDate() ");
            sb.Append("       ,UpdatedBy = @UpdatedBy ");
            // Matches on item and portfolio ids with no Deleted filter, so a soft-deleted row with
            // these ids would also be updated.
            sb.Append("WHERE   PortfolioItemId = @PortfolioItemId ");
            sb.Append("AND     PortfolioId = @PortfolioId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, parentPortfolio.PortfolioId);
                db.AddInParameter(cmd, "@PortfolioCategoryId", DbType.Guid, parentPortfolio.PortfolioCategoryId.DBValue);
                db.AddInParameter(cmd, "@PfItemType", DbType.String, parentPortfolio.RollUpPortfolio ? "POR" : "PRJ");
                db.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, ReadProperty(PortfolioItemIdProperty));
                db.AddInParameter(cmd, "@PfItemCode1", DbType.Guid, ReadProperty(PfItemCode1Property).Id ?? Guid.Empty);
                db.AddInParameter(cmd, "@PfItemCode2", DbType.Guid, ReadProperty(PfItemCode2Property).Id ?? Guid.Empty);
                db.AddInParameter(cmd, "@PfItemCode3", DbType.Guid, ReadProperty(PfItemCode3Property).Id ?? Guid.Empty);
                db.AddInParameter(cmd, "@PfItemText1", DbType.String, ReadProperty(PfItemText1Property));
                db.AddInParameter(cmd, "@PfItemText2", DbType.String, ReadProperty(PfItemText2Property));
                db.AddInParameter(cmd, "@PfItemText3", DbType.String, ReadProperty(PfItemText3Property));
                db.AddInParameter(cmd, "@Weighting", DbType.Decimal, ReadProperty(WeightingProperty));
                db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                cmd.ExecuteNonQuery();
            }

            // Metric children are saved after the item row, within the same transaction.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Soft-deletes the item row, then removes its metric rows outright; the metric child
        /// objects' own save logic is not invoked, and Child_Insert can later revive the item row.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            //Deleted only gets set to 1.
            PortfolioEntity parentPortfolio = ((PortfolioEntity)((PortfolioItemEntityList)Parent).Parent);


            SqlDatabase db = CPUtilities.CreateDatabase();
            string commandString = "UPDATE PortfolioItems SET Deleted = 1 WHERE PortfolioItemId = @PortfolioItemId AND PortfolioId = @PortfolioId";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, commandString))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, ReadProperty(PortfolioItemIdProperty));
                db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, parentPortfolio.PortfolioId);
                cmd.ExecuteNonQuery();
            }

            // Metrics are removed by item and portfolio ids regardless of what the in-memory
            // Metrics list holds.
            commandString = "DELETE PortfolioItemMetrics WHERE PortfolioItemId = @PortfolioItemId AND PortfolioId = @PortfolioId";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, commandString))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioItemId", DbType.Guid, ReadProperty(PortfolioItemIdProperty));
                db.AddInParameter(cmd, "@PortfolioId", DbType.Guid, parentPortfolio.PortfolioId);
                cmd.ExecuteNonQuery();
            }
        }

        #region Rules

        /// <summary>
        /// Reports an error when an existing object's primary property no longer equals the value
        /// recorded by SetupPropertyTracking; for example an item fetched with id A and set to B
        /// fails, and setting it back to A clears the error.
        /// </summary>
        private class ReadonlyPropertyRule : CPBusinessRule
        {
            public ReadonlyPropertyRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// New and busy objects are exempt; the comparison uses the snapshot entry under the
            /// property's name.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var target = (PortfolioItemEntity)context.Target;
                if (!target.IsBusy && !target.IsNew && !target.OriginalValues[this.PrimaryProperty.Name].Value.Equals(ReadProperty(target, this.PrimaryProperty)))
                {
                    var pageContentList = PageContentNameValueList.GetStrings("62582");
                    context.AddErrorResult(this.PrimaryProperty, pageContentList.GetPageContentValue("62582", this.FieldCaption, this.PrimaryProperty.Name));
                }
            }
        }

        /// <summary>
        /// Requires the item to carry one metric per portfolio metric, matched by metric id.
        /// </summary>
        private class MetricsPropertyCountRule : CPBusinessRule
        {
            public MetricsPropertyCountRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// With 3 portfolio metrics and 2 item metrics the count check adds one error and
            /// returns without checking ids; while the object is busy the count check is skipped
            /// but the id loop still runs.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var target = (PortfolioItemEntity)context.Target;
                // Requires the item to be attached to a list under a portfolio; rules run before
                // SetParent would fail here.
                var parentPortfolio = (PortfolioEntity)((PortfolioItemEntityList)target.Parent).Parent;
                if (!target.IsBusy && target.Metrics.Count != parentPortfolio.Metrics.Count)
                {
                    var pageContentList = PageContentNameValueList.GetStrings("62589");
                    context.AddErrorResult(this.PrimaryProperty, pageContentList.GetItemByKey("62589").Value);
                    return;
                }

                foreach (PortfolioItemMetricEntity itemMetric in target.Metrics)
                {
                    // Adds a separate error for each item metric whose MetricId matches no
                    // portfolio metric's IPIMetric.Id.
                    if (parentPortfolio.Metrics.FirstOrDefault(portfolioMetric => portfolioMetric.IPIMetric.Id.Equals(itemMetric.MetricId)) == null)
                    {
                        var pageContentList = PageContentNameValueList.GetStrings("62590");
                        context.AddErrorResult(this.PrimaryProperty, pageContentList.GetPageContentValue("62590", itemMetric.MetricId.ToString()));
                    }
                }
            }
        }

        /// <summary>
        /// Requires the Weighting values of the item's metrics to sum to exactly 100.
        /// </summary>
        private class HundredPercentPortfolioItemMetricsWeightingRule : CPBusinessRule
        {
            public HundredPercentPortfolioItemMetricsWeightingRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                // The decimal sum is compared exactly: 33.33 + 33.33 + 33.34 passes, while three
                // times 33.33 gives 99.99 and fails. An empty list sums to 0 and also fails, and
                // unlike the other rules this one does not skip busy objects.
                decimal sumOfItemWeightings = ((PortfolioItemEntity)context.Target).Metrics.Sum(item => item.Weighting);
                if (sumOfItemWeightings != 100)
                {
                    var pageContentList = PageContentNameValueList.GetStrings("62591");
                    context.AddErrorResult(this.PrimaryProperty, pageContentList.GetItemByKey("62591").Value);
                }
            }
        }

        #endregion
    }
}

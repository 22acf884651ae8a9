/*
 * Represents one service-level agreement of an engagement as a CSLA business object: it loads the
 * agreement from a data reader, checks its schedule, amount and date fields, and writes it to the
 * EngagementSLA table with inline SQL inside a transaction supplied by the caller. Rules are
 * registered from page content and metadata that a loader command returns, and PropertyHasChanged
 * re-checks the sibling schedule fields whenever a day, a time or the 24x7 flag changes. The
 * nested rule classes read the target entity directly. As a child, the entity takes its customer
 * and engagement keys from an EngagementEntity two parents up; the public static factories go
 * through the root data portal with a Guid criteria instead.
 */
using System;
using System.Linq;
using Csla;
using Csla.Core;
using System.Data.Common;
using System.Collections.Generic;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using System.Reflection;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data;


namespace Albezo.BusinessServices.Engagement {
  /// <summary>
  /// Serializable because CSLA copies business objects across the data portal by serialization, so
  /// every field, including the private flag below, must serialize too.
  /// </summary>
  [Serializable()]
  public class SLAEntity : CPBusinessBase<SLAEntity>, IMetadata {

    /// <summary>
    /// Starts false and becomes true only when EffectiveDate or ExpiryDate is edited through its
    /// setter. ValidateEffectiveDateRule checks nothing until then, so rows loaded by Fetch, which
    /// uses LoadProperty, are not flagged for their stored dates.
    /// </summary>
    bool changeRule_Changed = false;

    //Properties
    public static readonly Csla.PropertyInfo<IdentityField<Guid>> ProductIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProductId);
    /// <summary>
    /// Builds a new MetadataCache on each read and looks up the key "SLAEntity", which is the same
    /// name GetEntityMetadataName hands to the rules loader.
    /// </summary>
    public MetaDataEntityList MetaData { get { return (new MetadataCache()).Get("SLAEntity"); } }
    public IdentityField<Guid> ProductId { get { return GetProperty(ProductIdProperty); } set { SetProperty(ProductIdProperty, value); } }
    public static readonly Csla.PropertyInfo<Guid> EngagementSLAProperty = RegisterProperty<Guid>(p => p.EngagementSLA);
    public Guid EngagementSLA { get { return GetProperty(EngagementSLAProperty); } set { SetProperty(EngagementSLAProperty, value); } }
    public static readonly Csla.PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(p => p.EffectiveDate);
    public SmartDate EffectiveDate { get { return GetProperty(EffectiveDateProperty); } set { SetProperty(EffectiveDateProperty, value); } }
    public static readonly Csla.PropertyInfo<SmartDate> ExpiryDateProperty = RegisterProperty<SmartDate>(p => p.ExpiryDate);
    public SmartDate ExpiryDate { get { return GetProperty(ExpiryDateProperty); } set { SetProperty(ExpiryDateProperty, value); } }
    public static readonly Csla.PropertyInfo<Decimal?> ResponseProperty = RegisterProperty<Decimal?>(p => p.Response);
    public Decimal? Response { get { return GetProperty(ResponseProperty); } set { SetProperty(ResponseProperty, value); } }
    public static readonly Csla.PropertyInfo<Decimal?> ResolutionProperty = RegisterProperty<Decimal?>(p => p.Resolution);
    public Decimal? Resolution { get { return GetProperty(ResolutionProperty); } set { SetProperty(ResolutionProperty, value); } }
    public static readonly Csla.PropertyInfo<Decimal?> EscalationProperty = RegisterProperty<Decimal?>(p => p.Escalation);
    public Decimal? Escalation { get { return GetProperty(EscalationProperty); } set { SetProperty(EscalationProperty, value); } }
    public static readonly Csla.PropertyInfo<bool> OnsiteProperty = RegisterProperty<bool>(p => p.Onsite);
    public bool Onsite { get { return GetProperty(OnsiteProperty); } set { SetProperty(OnsiteProperty, value); } }
    public static readonly Csla.PropertyInfo<bool> By24x7Property = RegisterProperty<bool>(p => p.By24x7);
    public bool By24x7 { get { return GetProperty(By24x7Property); } set { SetProperty(By24x7Property, value); } }
    public static readonly Csla.PropertyInfo<Int32?> StartDayProperty = RegisterProperty<Int32?>(p => p.StartDay);
    public Int32? StartDay { get { return GetProperty(StartDayProperty); } set { SetProperty(StartDayProperty, value); } }
    public static readonly Csla.PropertyInfo<String> StartTimeProperty = RegisterProperty<String>(p => p.StartTime);
    public String StartTime { get { return GetProperty(StartTimeProperty); } set { SetProperty(StartTimeProperty, value); } }
    public static readonly Csla.PropertyInfo<Int32?> EndDayProperty = RegisterProperty<Int32?>(p => p.EndDay);
    public Int32? EndDay { get { return GetProperty(EndDayProperty); } set { SetProperty(EndDayProperty, value); } }
    public static readonly Csla.PropertyInfo<String> EndTimeProperty = RegisterProperty<String>(p => p.EndTime);
    public String EndTime { get { return GetProperty(EndTimeProperty); } set { SetProperty(EndTimeProperty, value); } }
    public static readonly Csla.PropertyInfo<String> LicenseProperty = RegisterProperty<String>(p => p.License);
    public String License { get { return GetProperty(LicenseProperty); } set { SetProperty(LicenseProperty, value); } }
    public static readonly Csla.PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
    public SmartDate CreatedOn { get { return GetProperty(CreatedOnProperty); } set { SetProperty(CreatedOnProperty, value); } }
    public static readonly Csla.PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
    public IdentityField<Guid> CreatedBy { get { return GetProperty(CreatedByProperty); } set { SetProperty(CreatedByProperty, value); } }
    public static readonly Csla.PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
    public SmartDate UpdatedOn { get { return GetProperty(UpdatedOnProperty); } set { SetProperty(UpdatedOnProperty, value); } }
    public static readonly Csla.PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
    public IdentityField<Guid?> UpdatedBy { get { return GetProperty(UpdatedByProperty); } set { SetProperty(UpdatedByProperty, value); } }
    public static readonly Csla.PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
    public bool Deleted { get { return GetProperty(DeletedProperty); } set { SetProperty(DeletedProperty, value); } }
    public static readonly Csla.PropertyInfo<IdentityField<string>> TimeZoneProperty = RegisterProperty<IdentityField<string>>(p => p.TimeZone);
    public IdentityField<string> TimeZone { get { return GetProperty(TimeZoneProperty); } set { SetProperty(TimeZoneProperty, value); } }
    public static readonly Csla.PropertyInfo<IdentityField<Guid?>> PriorityProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Priority);
    public IdentityField<Guid?> Priority { get { return GetProperty(PriorityProperty); } set { SetProperty(PriorityProperty, value); } }
    public static readonly Csla.PropertyInfo<IdentityField<string>> RequestTypeProperty = RegisterProperty<IdentityField<string>>(p => p.RequestType);
    public IdentityField<string> RequestType { get { return GetProperty(RequestTypeProperty); } set { SetProperty(RequestTypeProperty, value); } }


    //Business Rules
    protected override void AddBusinessRules() {
      // Base rules are added first, so the rules added in AddRules come after any the base class
      // registers.
      base.AddBusinessRules();
      // These keys are sent to the loader so the page content it returns contains them; three of
      // them are read back in AddRules as captions for the Response, Resolution and Escalation
      // range rules.
      List<string> promptList = new System.Collections.Generic.List<string>();
      promptList.Add("62361");
      promptList.Add("62363");
      promptList.Add("98123");
      promptList.Add("98124");
      promptList.Add("98125");
      promptList.Add("98172");

      // Runs synchronously and returns both the page content for the keys above and the metadata
      // for this entity's name. AddRules accepts either one being null.
      BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(promptList, this.GetEntityMetadataName());
      AddRules(cmd.PageContent, cmd.MetaData);
    }

    /// <summary>
    /// Metadata-driven rules and the hand-written rules are guarded separately. If the loader
    /// returns no page content, none of the rules below are added: no required Guid, no day or time
    /// range, no 24x7 or effective-date check.
    /// </summary>
    private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData) {
      if (metaData != null) {
        // Adds whatever rules the metadata defines for the field manager's properties, in
        // SmartInput mode, before the fixed rules of this class.
        metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.SmartInput);
      }

      if (pc != null) {
        // Both key fields must hold a Guid; the caption is read from page content and "60055" and
        // -9 are passed on to the rule unchanged.
        BusinessRules.AddRule(new GuidRequiredRule(ProductIdProperty, pc.GetPageContentValue("X-ProductId"), "60055", -9));
        BusinessRules.AddRule(new GuidRequiredRule(EngagementSLAProperty, pc.GetPageContentValue("X-EngagementSLA"), "60055", -9));
        // The four schedule rules pass an empty caption, because the range messages they raise are
        // fixed text built inside each rule.
        BusinessRules.AddRule(new ValidateStartDayRule(StartDayProperty, String.Empty, -9));
        BusinessRules.AddRule(new ValidateEndDayRule(EndDayProperty, String.Empty, -9));
        BusinessRules.AddRule(new ValidateStartTimeRule(StartTimeProperty, String.Empty, -9));
        BusinessRules.AddRule(new ValidateEndTimeRule(EndTimeProperty, String.Empty, -9));
        // Has no primary property, so its errors belong to the object as a whole rather than to
        // one field.
        BusinessRules.AddRule(new ValidateBy24x7Rule());
        // Each amount gets a pair of rules bounding it between 0 and 99999.99, captioned by the
        // page content key that matches that amount.
        BusinessRules.AddRule(new MinValueRule<Decimal>(ResponseProperty, pc.GetPageContentValue("62361"), 0));
        BusinessRules.AddRule(new MaxValueRule<Decimal>(ResponseProperty, pc.GetPageContentValue("62361"), 99999.99m));
        BusinessRules.AddRule(new MinValueRule<Decimal>(ResolutionProperty, pc.GetPageContentValue("98172"), 0));
        BusinessRules.AddRule(new MaxValueRule<Decimal>(ResolutionProperty, pc.GetPageContentValue("98172"), 99999.99m));
        BusinessRules.AddRule(new MinValueRule<Decimal>(EscalationProperty, pc.GetPageContentValue("62363"), 0));
        BusinessRules.AddRule(new MaxValueRule<Decimal>(EscalationProperty, pc.GetPageContentValue("62363"), 99999.99m));

        // Also registered without a primary property, so the effective and expiry dates are
        // checked together as one object-level rule.
        BusinessRules.AddRule(new ValidateEffectiveDateRule(null, String.Empty, -9));
      }
    }

    /// <summary>
    /// The base call handles the changed property itself. The cases below switch on the property's
    /// name as a string, so renaming a property without updating its case here silently stops the
    /// extra re-checks.
    /// </summary>
    protected override void PropertyHasChanged(IPropertyInfo property) {
      base.PropertyHasChanged(property);
      switch (property.Name) {
        // A change to any one schedule field re-checks the other four. For example, setting
        // StartDay re-runs the rules of By24x7, EndDay, StartTime and EndTime, so errors on fields
        // that depend on the pair clear or appear without those fields being touched.
        case "StartDay":
          BusinessRules.CheckRules(By24x7Property);
          BusinessRules.CheckRules(EndDayProperty);
          BusinessRules.CheckRules(StartTimeProperty);
          BusinessRules.CheckRules(EndTimeProperty);
          break;
        case "EndDay":
          BusinessRules.CheckRules(By24x7Property);
          BusinessRules.CheckRules(StartDayProperty);
          BusinessRules.CheckRules(StartTimeProperty);
          BusinessRules.CheckRules(EndTimeProperty);
          break;
        case "StartTime":
          BusinessRules.CheckRules(By24x7Property);
          BusinessRules.CheckRules(StartDayProperty);
          BusinessRules.CheckRules(EndDayProperty);
          BusinessRules.CheckRules(EndTimeProperty);
          break;
        case "EndTime":
          BusinessRules.CheckRules(By24x7Property);
          BusinessRules.CheckRules(StartDayProperty);
          BusinessRules.CheckRules(EndDayProperty);
          BusinessRules.CheckRules(StartTimeProperty);
          break;
        case "By24x7":
          BusinessRules.CheckRules(StartDayProperty);
          BusinessRules.CheckRules(EndDayProperty);
          BusinessRules.CheckRules(StartTimeProperty);
          BusinessRules.CheckRules(EndTimeProperty);
          break;
        // A date edit only raises the flag; the effective-date rule reads the flag when it runs.
        case "EffectiveDate":
        case "ExpiryDate":
          changeRule_Changed = true;
          break;
      }
    }

    #region Factory Methods

    /// <summary>
    /// Creates a child through the data portal. The parent engagement travels in the criteria, but
    /// Child_Create does not read it.
    /// </summary>
    internal static SLAEntity NewSLAEntity(EngagementEntity parent) {
      return DataPortal.CreateChild<SLAEntity>(new SingleCriteria<SLAEntity, EngagementEntity>(parent));
    }

    /// <summary>
    /// The metadata entity of the rules loader: the class's name, as the other entities name theirs.
    /// </summary>
    private string GetEntityMetadataName() {
      return nameof(SLAEntity);
    }

    /// <summary>
    /// Builds a child from the reader's current row through Child_Fetch; the caller positions the
    /// reader.
    /// </summary>
    internal static SLAEntity GetItem(CPSafeDataReader reader) {
      return DataPortal.FetchChild<SLAEntity>(reader);
    }

    /// <summary>
    /// Creates a root object under a freshly generated Guid; the overload below lets the caller
    /// choose the Guid.
    /// </summary>
    public static SLAEntity NewSLA() {
      return DataPortal.Create<SLAEntity>(new SingleCriteria<SLAEntity, Guid>(Guid.NewGuid()));
    }

    public static SLAEntity NewSLA(Guid newSLAEntityId) {
      return DataPortal.Create<SLAEntity>(new SingleCriteria<SLAEntity, Guid>(newSLAEntityId));
    }

    /// <summary>
    /// Fetches and deletes go through the root data portal with the id wrapped in a SingleCriteria
    /// of Guid.
    /// </summary>
    public static SLAEntity GetSLA(Guid id) {
      return DataPortal.Fetch<SLAEntity>(new SingleCriteria<SLAEntity, Guid>(id));

    }
    public static void DeleteSLA(Guid id) {
      DataPortal.Delete<SLAEntity>(new SingleCriteria<SLAEntity, Guid>(id));
    }

    #endregion Factory Methods

    #region creation methods

    protected void InitializeLists() {
      
    }

    /// <summary>
    /// RunLocal keeps creation on the client side of the data portal, since it touches no database.
    /// </summary>
    [RunLocal]
    protected void Child_Create(SingleCriteria<SLAEntity, EngagementEntity> criteria) {
      // Identity fields are initialized before the rule check so the rules see initialized values
      // rather than unset ones.
      this.InitializeIdentityFields();
      this.InitializeLists();

      // Checking every rule right away means a new object reports its broken rules, such as the
      // required Guids, before any edit.
      this.BusinessRules.CheckRules();

    }

    #endregion creation methods

    #region data implementation

    /// <summary>
    /// Fetch uses LoadProperty, which sets values without running rules, so one full rule check
    /// runs after all fields are loaded.
    /// </summary>
    protected void Child_Fetch(CPSafeDataReader reader) {
      this.InitializeIdentityFields();
      this.InitializeLists();

      this.Fetch(reader);

      this.BusinessRules.CheckRules();

    }

    /// <summary>
    /// Column names must match the reader's result set. Identity fields pair an id column with one
    /// or two display-name columns, TimeZone and RequestType are code fields keyed by a string, and
    /// UpdatedBy and Priority use the nullable variant because their columns may be empty.
    /// </summary>
    private void Fetch(CPSafeDataReader reader) {
      LoadProperty(ProductIdProperty, reader.GetIdentityField("ProductId", "ProductName"));
      LoadProperty(EngagementSLAProperty, reader.GetGuid("EngagementSLA"));
      LoadProperty(EffectiveDateProperty, reader.GetSmartDate("EffectiveDate"));
      LoadProperty(ExpiryDateProperty, reader.GetSmartDate("ExpiryDate"));
      LoadProperty(ResponseProperty, reader.GetNullableDecimal("Response"));
      LoadProperty(ResolutionProperty, reader.GetNullableDecimal("Resolution"));
      LoadProperty(EscalationProperty, reader.GetNullableDecimal("Escalation"));
      LoadProperty(OnsiteProperty, reader.GetBoolean("Onsite"));
      LoadProperty(By24x7Property, reader.GetBoolean("By24x7"));
      LoadProperty(StartDayProperty, reader.GetNullableInt32("StartDay"));
      LoadProperty(StartTimeProperty, reader.GetString("StartTime"));
      LoadProperty(EndDayProperty, reader.GetNullableInt32("EndDay"));
      LoadProperty(EndTimeProperty, reader.GetString("EndTime"));
      LoadProperty(LicenseProperty, reader.GetString("License"));
      LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
      LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
      LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
      LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
      LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
      LoadProperty(TimeZoneProperty, reader.GetCodeField("TimeZone", "TimeZoneName"));
      LoadProperty(PriorityProperty, reader.GetNullableIdentityField("Priority", "PriorityName"));
      LoadProperty(RequestTypeProperty, reader.GetCodeField("RequestType", "RequestTypeName"));
    }

    /// <summary>
    /// Stamps the audit users before building the command so the parameters below read the new
    /// values. The Guid is parsed from GlobalContext["LoggedInUser"], which throws if that entry is
    /// missing or not a Guid, and then nothing is written.
    /// </summary>
    protected void Child_Insert(DbTransaction tx) {
      //Update Property values for Audit Trail
      LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
      LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

      // The database object is used to build the command and its parameters; the statement itself
      // runs on the transaction's connection, set below.
      SqlDatabase dbPTP = CPUtilities.CreateDatabase();

      StringBuilder strCommand = new StringBuilder();
      strCommand.Append("INSERT INTO  [EngagementSLA] (");
      strCommand.Append("             CustomerId ");
      strCommand.Append("            ,EngagementId ");
      strCommand.Append("            ,ProductId ");
      strCommand.Append("            ,EngagementSLA ");
      strCommand.Append("            ,EffectiveDate ");
      strCommand.Append("            ,ExpiryDate ");
      strCommand.Append("            ,Response ");
      strCommand.Append("            ,Resolution ");
      strCommand.Append("            ,Escalation ");
      strCommand.Append("            ,Onsite ");
      strCommand.Append("            ,By24x7 ");
      strCommand.Append("            ,StartDay ");
      strCommand.Append("            ,StartTime ");
      strCommand.Append("            ,EndDay ");
      strCommand.Append("            ,EndTime ");
      strCommand.Append("            ,License ");
      strCommand.Append("            ,CreatedOn ");
      strCommand.Append("            ,CreatedBy ");
      strCommand.Append("            ,UpdatedOn ");
      strCommand.Append("            ,UpdatedBy ");
      strCommand.Append("            ,Deleted ");
      strCommand.Append("            ,TimeZone ");
      strCommand.Append("            ,Priority ");
      strCommand.Append("            ,RequestType ");
      strCommand.Append(") VALUES (");
      strCommand.Append("             @CustomerId ");
      strCommand.Append("            ,@EngagementId ");
      strCommand.Append("            ,@ProductId ");
      strCommand.Append("            ,@EngagementSLA ");
      strCommand.Append("            ,@EffectiveDate ");
      strCommand.Append("            ,@ExpiryDate ");
      strCommand.Append("            ,@Response ");
      strCommand.Append("            ,@Resolution ");
      strCommand.Append("            ,@Escalation ");
      strCommand.Append("            ,@Onsite ");
      strCommand.Append("            ,@By24x7 ");
      strCommand.Append("            ,@StartDay ");
      strCommand.Append("            ,@StartTime ");
      strCommand.Append("            ,@EndDay ");
      strCommand.Append("            ,@EndTime ");
      strCommand.Append("            ,@License ");
      // CreatedOn and UpdatedOn take the database server's clock through GetDate(), so the
      // CreatedOn and UpdatedOn held in memory are not changed by this insert.
      strCommand.Append("            ,GetDate() ");
      strCommand.Append("            ,@CreatedBy ");
      strCommand.Append("            ,GetDate() ");
      strCommand.Append("            ,@UpdatedBy ");
      strCommand.Append("            ,@Deleted ");
      strCommand.Append("            ,@TimeZone ");
      strCommand.Append("            ,@Priority ");
      strCommand.Append("            ,@RequestType ");
      strCommand.Append(")");

      using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dbPTP, strCommand.ToString())) {
        // Joining the caller's connection and transaction makes this insert commit or roll back
        // together with the rest of the save.
        dbCommand.Connection = tx.Connection;
        dbCommand.Transaction = tx;

        // Customer and engagement keys are not properties of this entity; they come from the
        // object two parents up, which must be an EngagementEntity or the cast throws.
        dbPTP.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, ((EngagementEntity)Parent.Parent).CustomerId.Id);
        dbPTP.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, ((EngagementEntity)Parent.Parent).EngagementId);
        dbPTP.AddInParameter(dbCommand, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@EngagementSLA", DbType.Guid, ReadProperty(EngagementSLAProperty));
        dbPTP.AddInParameter(dbCommand, "@EffectiveDate", DbType.DateTime, ReadProperty(EffectiveDateProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@ExpiryDate", DbType.DateTime, ReadProperty(ExpiryDateProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@Response", DbType.Decimal, ReadProperty(ResponseProperty));
        dbPTP.AddInParameter(dbCommand, "@Resolution", DbType.Decimal, ReadProperty(ResolutionProperty));
        dbPTP.AddInParameter(dbCommand, "@Escalation", DbType.Decimal, ReadProperty(EscalationProperty));
        dbPTP.AddInParameter(dbCommand, "@Onsite", DbType.Boolean, ReadProperty(OnsiteProperty));
        dbPTP.AddInParameter(dbCommand, "@By24x7", DbType.Boolean, ReadProperty(By24x7Property));
        dbPTP.AddInParameter(dbCommand, "@StartDay", DbType.Int32, ReadProperty(StartDayProperty));
        dbPTP.AddInParameter(dbCommand, "@StartTime", DbType.String, ReadProperty(StartTimeProperty));
        dbPTP.AddInParameter(dbCommand, "@EndDay", DbType.Int32, ReadProperty(EndDayProperty));
        dbPTP.AddInParameter(dbCommand, "@EndTime", DbType.String, ReadProperty(EndTimeProperty));
        dbPTP.AddInParameter(dbCommand, "@License", DbType.String, ReadProperty(LicenseProperty));
        dbPTP.AddInParameter(dbCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
        // An empty time zone code is sent as a database null, while any other value passes through
        // unchanged; RequestType on the last line gets no such mapping.
        dbPTP.AddInParameter(dbCommand, "@TimeZone", DbType.AnsiString, string.Empty == (string)ReadProperty(TimeZoneProperty).DBValue ? null : ReadProperty(TimeZoneProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@Priority", DbType.Guid, ReadProperty(PriorityProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@RequestType", DbType.AnsiString, ReadProperty(RequestTypeProperty).DBValue);


        dbCommand.ExecuteNonQuery();
      }

      // Passes the same transaction on to any child objects in the field manager, so they save
      // inside this insert's transaction.
      FieldManager.UpdateChildren(tx);
    }

    /// <summary>
    /// Refreshes only UpdatedBy from the logged-in user; CreatedBy, CreatedOn, CustomerId and
    /// EngagementId are left out of the SET list and keep the values written at insert.
    /// </summary>
    protected void Child_Update(DbTransaction tx) {

      LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

      SqlDatabase dbPTP = CPUtilities.CreateDatabase();

      StringBuilder strCommand = new StringBuilder();
      // The row is found by its EngagementSLA Guid, so that key itself cannot be changed this way,
      // while ProductId can.
      strCommand.Append("UPDATE  [EngagementSLA] ");
      strCommand.Append("SET     EffectiveDate = @EffectiveDate ");
      strCommand.Append("       ,ExpiryDate = @ExpiryDate ");
      strCommand.Append("       ,Response = @Response ");
      strCommand.Append("       ,Resolution = @Resolution ");
      strCommand.Append("       ,Escalation = @Escalation ");
      strCommand.Append("       ,Onsite = @Onsite ");
      strCommand.Append("       ,By24x7 = @By24x7 ");
      strCommand.Append("       ,StartDay = @StartDay ");
      strCommand.Append("       ,StartTime = @StartTime ");
      strCommand.Append("       ,EndDay = @EndDay ");
      strCommand.Append("       ,EndTime = @EndTime ");
      strCommand.Append("       ,License = @License ");
      strCommand.Append("       ,UpdatedOn = GetDate() ");
      strCommand.Append("       ,UpdatedBy = @UpdatedBy ");
      strCommand.Append("       ,Deleted = @Deleted ");
      strCommand.Append("       ,TimeZone = @TimeZone ");
      strCommand.Append("       ,Priority = @Priority ");
      strCommand.Append("       ,RequestType = @RequestType ");
      strCommand.Append("       ,ProductId = @ProductId ");
      strCommand.Append("WHERE   EngagementSLA = @EngagementSLA ");

      // Same connection and transaction binding as the insert, so a failure here rolls back the
      // whole save.
      using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dbPTP, strCommand.ToString())) {
        dbCommand.Connection = tx.Connection;
        dbCommand.Transaction = tx;

        dbPTP.AddInParameter(dbCommand, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@EngagementSLA", DbType.Guid, ReadProperty(EngagementSLAProperty));
        dbPTP.AddInParameter(dbCommand, "@EffectiveDate", DbType.DateTime, ReadProperty(EffectiveDateProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@ExpiryDate", DbType.DateTime, ReadProperty(ExpiryDateProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@Response", DbType.Decimal, ReadProperty(ResponseProperty));
        dbPTP.AddInParameter(dbCommand, "@Resolution", DbType.Decimal, ReadProperty(ResolutionProperty));
        dbPTP.AddInParameter(dbCommand, "@Escalation", DbType.Decimal, ReadProperty(EscalationProperty));
        dbPTP.AddInParameter(dbCommand, "@Onsite", DbType.Boolean, ReadProperty(OnsiteProperty));
        dbPTP.AddInParameter(dbCommand, "@By24x7", DbType.Boolean, ReadProperty(By24x7Property));
        dbPTP.AddInParameter(dbCommand, "@StartDay", DbType.Int32, ReadProperty(StartDayProperty));
        dbPTP.AddInParameter(dbCommand, "@StartTime", DbType.String, ReadProperty(StartTimeProperty));
        dbPTP.AddInParameter(dbCommand, "@EndDay", DbType.Int32, ReadProperty(EndDayProperty));
        dbPTP.AddInParameter(dbCommand, "@EndTime", DbType.String, ReadProperty(EndTimeProperty));
        dbPTP.AddInParameter(dbCommand, "@License", DbType.String, ReadProperty(LicenseProperty));
        dbPTP.AddInParameter(dbCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
        dbPTP.AddInParameter(dbCommand, "@TimeZone", DbType.AnsiString, string.Empty == (string)ReadProperty(TimeZoneProperty).DBValue ? null : ReadProperty(TimeZoneProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@Priority", DbType.Guid, ReadProperty(PriorityProperty).DBValue);
        dbPTP.AddInParameter(dbCommand, "@RequestType", DbType.AnsiString, ReadProperty(RequestTypeProperty).DBValue);

        dbCommand.ExecuteNonQuery();
      }

      FieldManager.UpdateChildren(tx);
    }

    /// <summary>
    /// Removes the row outright by its EngagementSLA key; the Deleted column is not used for this.
    /// </summary>
    protected void Child_DeleteSelf(DbTransaction tx) {
      SqlDatabase dbPTP = CPUtilities.CreateDatabase();

      StringBuilder strCommand = new StringBuilder();
      strCommand.Append("DELETE  [EngagementSLA] ");
      strCommand.Append("WHERE EngagementSLA = @EngagementSLA ");

      using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dbPTP, strCommand.ToString())) {
        dbCommand.Connection = tx.Connection;
        dbCommand.Transaction = tx;

        dbPTP.AddInParameter(dbCommand, "@EngagementSLA", DbType.Guid, ReadProperty(EngagementSLAProperty));

        dbCommand.ExecuteNonQuery();
      }

      // Child objects are given the same transaction after the row is removed.
      FieldManager.UpdateChildren(tx);
    }
    #endregion data implementation

    #region Inner Classes
    /// <summary>
    /// Compares the two dates only after one of them has been edited, as the private flag records.
    /// </summary>
    private class ValidateEffectiveDateRule : Albezo.CommonServices.BO.Rules.CPBusinessRule {
      public ValidateEffectiveDateRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, String.Empty, fieldCaption, -9) {
      }

      public ValidateEffectiveDateRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, String.Empty, fieldCaption, apiErrorCode) {
        
      }

      /// <summary>
      /// If either date is empty the pair counts as valid, and equal dates pass. For example,
      /// effective 1 March with expiry 28 February fails, while effective 1 March with an empty
      /// expiry passes. The error text is looked up from page content under key 62352.
      /// </summary>
      protected override void Execute(Csla.Rules.IRuleContext context) {
        SLAEntity target = (SLAEntity)context.Target;
        if (target.changeRule_Changed) {
          bool isValid = false;
          if (!target.EffectiveDate.IsEmpty && !target.ExpiryDate.IsEmpty) {
            isValid = (target.EffectiveDate > target.ExpiryDate) ? false : true;
          } else {
            isValid = true;
          } 
      
          if (!isValid) {
            string errorMessage = PageContentNameValueList.GetStrings("62352").GetPageContentValue("62352");
            context.AddErrorResult(errorMessage);
          }
        }
      }
    }

    /// <summary>
    /// A null StartDay is accepted. Any other value must lie between 1 and 7 inclusive, so 0 and 8
    /// fail while 1 and 7 pass. The error is tied to the primary property.
    /// </summary>
    private class ValidateStartDayRule : CPBusinessRule {
      public ValidateStartDayRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, String.Empty, fieldCaption, apiErrorCode) {
        this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
      }

      protected override void Execute(Csla.Rules.IRuleContext context) {
        SLAEntity target = (SLAEntity)context.Target;

        if (target.StartDay != null) {
          if (target.StartDay < 1 || target.StartDay > 7) {
            PageContentNameValueList pc = PageContentNameValueList.GetStrings("62347");
            string message = "X-The start day must be between 1 and 7.";
            context.AddErrorResult(PrimaryProperty, message);
          }
        }
      }
    }
    /// <summary>
    /// Same 1 to 7 check as the start day, applied to EndDay; a null EndDay is accepted here and
    /// left to the 24x7 rule.
    /// </summary>
    private class ValidateEndDayRule : CPBusinessRule {
      public ValidateEndDayRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, String.Empty, fieldCaption, apiErrorCode) {
        this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
      }

      protected override void Execute(Csla.Rules.IRuleContext context) {
        SLAEntity target = (SLAEntity)context.Target;

        if (target.EndDay != null) {
          if (target.EndDay < 1 || target.EndDay > 7) {
            PageContentNameValueList pc = PageContentNameValueList.GetStrings("62347");
            string message = "X-The end day must be between 1 and 7.";
            context.AddErrorResult(PrimaryProperty, message);
          }
        }
      }
    }
    /// <summary>
    /// Compares as strings, not as parsed times, so it suits zero-padded HH:mm values. For example,
    /// "08:15" passes, while "24:30" and "25:00" sort after "24:00" and fail. An empty string skips
    /// the check.
    /// </summary>
    private class ValidateStartTimeRule : CPBusinessRule {
      public ValidateStartTimeRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, String.Empty, fieldCaption, apiErrorCode) {
        this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
      }

      protected override void Execute(Csla.Rules.IRuleContext context) {
        SLAEntity target = (SLAEntity)context.Target;

        if (!target.StartTime.Equals("")) {
          if (target.StartTime.CompareTo("00:00") < 0 || target.StartTime.CompareTo("24:00") > 0) {
            PageContentNameValueList pc = PageContentNameValueList.GetStrings("62347");
            string message = "X-The start time must be between 00:00 and 24:00";
            context.AddErrorResult(PrimaryProperty, message);
          }       
        }
      }
    }
    /// <summary>
    /// Applies the same string bounds as the start time to EndTime; an empty string skips the
    /// check.
    /// </summary>
    private class ValidateEndTimeRule : CPBusinessRule {
      public ValidateEndTimeRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, String.Empty, fieldCaption, apiErrorCode) {
        this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
      }

      protected override void Execute(Csla.Rules.IRuleContext context) {
        SLAEntity target = (SLAEntity)context.Target;

        if (!target.EndTime.Equals("")) {
          if (target.EndTime.CompareTo("00:00") < 0 || target.EndTime.CompareTo("24:00") > 0) {
            PageContentNameValueList pc = PageContentNameValueList.GetStrings("62347");
            string message = "X-The end time must be between 00:00 and 24:00";
            context.AddErrorResult(PrimaryProperty, message);
          }
        }
      }
    }

    
    /// <summary>
    /// When the agreement is not 24x7, the four schedule fields must be filled together or left out
    /// together, and the start time may not come after the end time.
    /// </summary>
    private class ValidateBy24x7Rule : CPBusinessRule {
      public string Format { get; private set; }

      public ValidateBy24x7Rule() : base(null, String.Empty, String.Empty, -9) {
      }

      protected override void Execute(Csla.Rules.IRuleContext context) {
        SLAEntity target = (SLAEntity)context.Target;

        // With By24x7 set, no schedule check runs at all.
        if (!target.By24x7) {
          // Enters only if at least one schedule field is set; when all four are blank the
          // agreement simply has no window and passes.
          if (!target.StartDay.Equals(null) || !target.EndDay.Equals(null) || !target.StartTime.Equals("") || !target.EndTime.Equals("")) {
            // Each missing field adds its own error, so one filled field among four blanks yields
            // three messages.
            if (target.StartDay.Equals(null)) {
              string message = PageContentNameValueList.GetStrings("90941").GetPageContentValue("90941");
              context.AddErrorResult(message);

            }
            if (target.EndDay.Equals(null)) {
              string message = PageContentNameValueList.GetStrings("90942").GetPageContentValue("90942");
              context.AddErrorResult(message);

            }
            if (target.StartTime.Equals(null) || target.StartTime.Equals("")) {
              string message = PageContentNameValueList.GetStrings("90984").GetPageContentValue("90984");
              context.AddErrorResult(message);
            }
            if (target.EndTime.Equals(null) || target.EndTime.Equals("")) {
              string message = PageContentNameValueList.GetStrings("90985").GetPageContentValue("90985");
              context.AddErrorResult(message);

            }

            // Start is compared with end as strings. For example, "18:00" against "09:00" gives a
            // positive result and raises message 65100.
            if ((!target.StartTime.Equals(null) && !target.StartTime.Equals("")) && 
              (!target.EndTime.Equals(null) && !target.EndTime.Equals("")) &&
              string.Compare(target.StartTime, target.EndTime) > 0) {
              string message = PageContentNameValueList.GetStrings("65100").GetPageContentValue("65100");
              context.AddErrorResult(message);
            } else if (!target.EndTime.Equals(null) && !target.EndTime.Equals("") && string.Compare(target.EndTime, "24:00") > 0) {
              string message = PageContentNameValueList.GetStrings("93113").GetPageContentValue("93113");
              context.AddErrorResult(message);
            }
          }
        }
      }

    }
    #endregion
  }
}

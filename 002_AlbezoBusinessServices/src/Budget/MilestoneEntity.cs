/*
 * Represents one budget milestone as a CSLA child business object that is loaded from a data
 * reader and saved to either a fixed-fee or a product milestone work table, chosen by its Type
 * string. A parent obtains existing items through GetItem, which sends the child data portal to
 * Child_Fetch and then Fetch to copy reader columns into the registered properties. New items come
 * from Child_Create with a CriteriaCreateByXML. On save, the child data portal calls Child_Insert,
 * Child_Update or Child_DeleteSelf with a ProductEntity parent and the caller's DbTransaction.
 * Each of these builds SQL text, passes it through TempDbUtility.ParseQueryForTempDb and runs it
 * on that transaction's connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Csla;
using Csla.Core;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Extensions;
using System.Xml.Linq;
using System.Text;
using System.Data.Common;

using Albezo.CommonServices.BO.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Budget
{
  /// <summary>
  /// Type must equal the FixedFee or Product name from Enums.MilestoneType for any save to reach
  /// the database. With any other value, null included, the insert, update and delete methods run
  /// no command and return quietly.
  /// </summary>
  [Serializable()]
  public class MilestoneEntity : CPBusinessBase<MilestoneEntity>
  {
    #region Business Properties and Methods


    /// <summary>
    /// Key of the milestone row. Every UPDATE and the status-only delete match on it, so it must be
    /// set before saving, either from the reader in Fetch or from the criteria in Child_Create.
    /// </summary>
    public static readonly PropertyInfo<Guid> BudgetMilestoneIDProperty = RegisterProperty<Guid>(p => p.BudgetMilestoneID);

    public Guid BudgetMilestoneID
    {
      get { return GetProperty(BudgetMilestoneIDProperty); }
      set { SetProperty(BudgetMilestoneIDProperty, value); }
    }

    /// <summary>
    /// Nullable; stored in the MilestoneId column of whichever work table Type selects.
    /// </summary>
    public static readonly PropertyInfo<Guid?> MilestoneIDProperty = RegisterProperty<Guid?>(p => p.MilestoneID);

    public Guid? MilestoneID
    {
      get { return GetProperty(MilestoneIDProperty); }
      set { SetProperty(MilestoneIDProperty, value); }
    }
    /// <summary>
    /// Besides being written to the row, BudgetId is handed to ParseQueryForTempDb together with
    /// the logged-in user id each time a command's text is prepared.
    /// </summary>
    public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(p => p.BudgetId);

    public Guid BudgetId
    {
      get { return GetProperty(BudgetIdProperty); }
      set { SetProperty(BudgetIdProperty, value); }
    }
    /// <summary>
    /// Set by Fetch and Child_Create, but neither the insert nor the update command writes it.
    /// </summary>
    public static readonly PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(p => p.RevisionId);

    public Guid RevisionId
    {
      get { return GetProperty(RevisionIdProperty); }
      set { SetProperty(RevisionIdProperty, value); }
    }
    public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);

    public String Description
    {
      get { return GetProperty(DescriptionProperty); }
      set { SetProperty(DescriptionProperty, value); }
    }

    /// <summary>
    /// Written to BudgetFixedFeeId for fixed-fee milestones and to BudgetProductID for product
    /// milestones.
    /// </summary>
    public static readonly PropertyInfo<Guid> BudgetEntityIDProperty = RegisterProperty<Guid>(p => p.BudgetEntityID);

    public Guid BudgetEntityID
    {
      get { return GetProperty(BudgetEntityIDProperty); }
      set { SetProperty(BudgetEntityIDProperty, value); }
    }

    /// <summary>
    /// Written to FixedFeeId for fixed-fee milestones and to EngagementProductId for product
    /// milestones.
    /// </summary>
    public static readonly PropertyInfo<Guid?> EngagementEntityIDProperty = RegisterProperty<Guid?>(p => p.EngagementEntityID);

    public Guid? EngagementEntityID
    {
      get { return GetProperty(EngagementEntityIDProperty); }
      set { SetProperty(EngagementEntityIDProperty, value); }
    }

    /// <summary>
    /// The static field mPctProperty backs MPct. Fetch reads it from the MPctAmt column, and both
    /// the insert and the update write it back to MPctAmt.
    /// </summary>
    public static readonly PropertyInfo<decimal?> mPctProperty = RegisterProperty<decimal?>(p => p.MPct);

    public decimal? MPct
    {
      get { return GetProperty(mPctProperty); }
      set { SetProperty(mPctProperty, value); }
    }

    /// <summary>
    /// Fetch reads it from the mRevAmt column; the insert and the update write it to MRevAmt.
    /// </summary>
    public static readonly PropertyInfo<decimal?> mRevAmtProperty = RegisterProperty<decimal?>(p => p.MRevAmt);

    public decimal? MRevAmt
    {
      get { return GetProperty(mRevAmtProperty); }
      set { SetProperty(mRevAmtProperty, value); }
    }

    /// <summary>
    /// Saved through SmartDate.DBValue, so an empty date is sent to the database as DBNull rather
    /// than as a minimum date.
    /// </summary>
    public static readonly PropertyInfo<SmartDate> MileStoneDateProperty = RegisterProperty<SmartDate>(p => p.MileStoneDate);

    public SmartDate MileStoneDate
    {
      get { return GetProperty(MileStoneDateProperty); }
      set { SetProperty(MileStoneDateProperty, value); }
    }

    /// <summary>
    /// The insert always writes "I" and the update writes this value, or "U" when it is empty. The
    /// delete writes 'D' to the row but leaves this property as it is.
    /// </summary>
    public static readonly PropertyInfo<string> StatusProperty = RegisterProperty<string>(p => p.Status);

    public string Status
    {
      get { return GetProperty(StatusProperty); }
      set { SetProperty(StatusProperty, value); }
    }

    /// <summary>
    /// Compared with the Enums.MilestoneType names to choose the target table for every save.
    /// </summary>
    public static readonly PropertyInfo<string> TypeProperty = RegisterProperty<string>(p => p.Type);

    public string Type
    {
      get { return GetProperty(TypeProperty); }
      set { SetProperty(TypeProperty, value); }
    }

    /// <summary>
    /// Non-nullable, so a newly created item saves 0 unless a value is assigned. Fetch reads it
    /// with the non-nullable GetDecimal.
    /// </summary>
    public static readonly PropertyInfo<decimal> ExchangeRateProperty = RegisterProperty<decimal>(c => c.ExchangeRate);

    public decimal ExchangeRate
    {
      get { return GetProperty(ExchangeRateProperty); }
      set { SetProperty(ExchangeRateProperty, value); }
    }

    /// <summary>
    /// The original values are filled only by Fetch; no command in this class writes them.
    /// </summary>
    public static readonly PropertyInfo<decimal?> OrigmPctProperty = RegisterProperty<decimal?>(p => p.OrigMPct);

    public decimal? OrigMPct
    {
      get { return GetProperty(OrigmPctProperty); }
      set { SetProperty(OrigmPctProperty, value); }
    }

    public static readonly PropertyInfo<decimal?> OrigmRevAmtProperty = RegisterProperty<decimal?>(p => p.OrigMRevAmt);

    public decimal? OrigMRevAmt
    {
      get { return GetProperty(OrigmRevAmtProperty); }
      set { SetProperty(OrigmRevAmtProperty, value); }
    }

    /// <summary>
    /// The comparison values are filled only by Fetch, from the Comparison-prefixed columns, and
    /// are never saved here.
    /// </summary>
    public static readonly PropertyInfo<decimal?> mPctComparisonProperty = RegisterProperty<decimal?>(p => p.MPctComparison);

    public decimal? MPctComparison
    {
      get { return GetProperty(mPctComparisonProperty); }
      set { SetProperty(mPctComparisonProperty, value); }
    }

    public static readonly PropertyInfo<decimal?> mRevAmtComparisonProperty = RegisterProperty<decimal?>(p => p.MRevAmtComparison);

    public decimal? MRevAmtComparison
    {
      get { return GetProperty(mRevAmtComparisonProperty); }
      set { SetProperty(mRevAmtComparisonProperty, value); }
    }

    public static readonly PropertyInfo<SmartDate> ComparisonMileStoneDateProperty = RegisterProperty<SmartDate>(p => p.ComparisonMileStoneDate);

    public SmartDate ComparisonMileStoneDate
    {
      get { return GetProperty(ComparisonMileStoneDateProperty); }
      set { SetProperty(ComparisonMileStoneDateProperty, value); }
    }
    #endregion

    #region Validation Rules

    /// <summary>
    /// Add rules to the object.
    /// </summary>
    protected override void AddBusinessRules()
    {
      // The base rules are registered first, so the metadata and caption rules below are added
      // alongside them.
      base.AddBusinessRules();

      // Page content keys requested from the loader. Key 91068 is the one whose text AddRules uses
      // as the Description caption.
      var unusedPCs = new MobileList<string>
      {
         "99999",
         "99998", 
         "91068", 
         "92645",
       };
      // The loader result carries the page content and the metadata separately, and AddRules skips
      // whichever of the two is null.
      var loader = BusinessRulesLoaderCommand.Execute(unusedPCs, "");

      AddRules(loader.PageContent, loader.MetaData);
    }

    private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
    {
      // Metadata-driven rules are attached to this object's BusinessRules and FieldManager in
      // Complex mode.
      if (metaData != null)
        metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.Complex);

      if (pc != null)
      {
        // Both Description rules share the same caption. A blank description fails the required
        // rule, and one of 256 characters fails the 255-character maximum.
        BusinessRules.AddRule(new StringRequiredRule(DescriptionProperty, pc.GetPageContentValue("91068")));

        BusinessRules.AddRule(new StringMaxLengthRule(DescriptionProperty, pc.GetPageContentValue("91068"), 255));
        
        // The amount and percent rules are attached to the revenue and percent properties with an
        // empty caption.
        BusinessRules.AddRule(new ValidateAmountRequiredFieldRule(mRevAmtProperty, string.Empty, -9));
        BusinessRules.AddRule(new ValidatePercentRequiredFieldRule(mPctProperty, string.Empty, -9));
      }
    }

    public MilestoneEntity()
    {
      // Switches off CSLA's IEditableObject handling, so data-binding BeginEdit/EndEdit calls do
      // not snapshot or restore this object's state.
      DisableIEditableObject = true;
    }
    #endregion

    #region Validation Rules Extensions
    /// <summary>
    /// Passes an empty description to CPBusinessRule, and lists the primary property as the only
    /// input, so its current value is available in the rule context.
    /// </summary>
    private class ValidateAmountRequiredFieldRule : CPBusinessRule
    {
      public ValidateAmountRequiredFieldRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
      {
        InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
      }
      protected override void Execute(Csla.Rules.IRuleContext context)
      {
        var target = (MilestoneEntity)context.Target;
      }
    }

    /// <summary>
    /// Built the same way as the amount rule, with the percent property as its primary and only
    /// input.
    /// </summary>
    private class ValidatePercentRequiredFieldRule : CPBusinessRule
    {
      public ValidatePercentRequiredFieldRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
        : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
      {
        InputProperties = new List<Csla.Core.IPropertyInfo> { primaryProperty };
      }
      protected override void Execute(Csla.Rules.IRuleContext context)
      {        
      }
    }
    #endregion

    #region Factory Methods

    internal static MilestoneEntity GetItem(CPSafeDataReader reader)
    {
      // The child data portal creates the instance, marks it as an existing child and calls
      // Child_Fetch with this reader, so the reader must be positioned on the row to load.
      return DataPortal.FetchChild<MilestoneEntity>(reader);
    }

    #endregion

    #region Object Initalizers

    protected void InitializeLists()
    {
    }

    #endregion

    #region Child Data Access

    /// <summary>
    /// RunLocal keeps Child_Create on the calling side instead of routing it through a remote data
    /// portal.
    /// </summary>
    [RunLocal]
    protected void Child_Create(CriteriaCreateByXML criteria)
    {
      // if we're not loading from a dr then we don't want any values autoset in the
      // default for the UserName, UserId, or LastReadDateTime.
      base.InitializeIdentityFields();

      InitializeLists();

      // LoadProperty sets only the identifiers, without running rules or marking fields dirty.
      // Every other property keeps its default until it is assigned.
      LoadProperty(BudgetMilestoneIDProperty, criteria.BudgetMilestoneId);
      LoadProperty(BudgetIdProperty, criteria.BudgetId);
      LoadProperty(RevisionIdProperty, criteria.RevisionId);
      LoadProperty(BudgetEntityIDProperty, criteria.EntityId);
    }

    protected void Child_Fetch(CPSafeDataReader reader)
    {
      // if we're not loading from a dr then we don't want any values autoset in the
      // default for the UserName, UserId, or LastReadDateTime.
      base.InitializeIdentityFields();

      InitializeLists();

      // Runs after the identity fields are reset, so the values from the reader are the ones that
      // remain.
      Fetch(reader);
    }

    private void Fetch(CPSafeDataReader reader)
    {
      // Column names differ from property names in places: OrigMPctAmt fills OrigMPct,
      // ComparisonMPctAmt fills MPctComparison and ComparisonMRevAmt fills MRevAmtComparison.
      LoadProperty(BudgetMilestoneIDProperty, reader.GetGuid("BudgetMilestoneID"));
      LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetID"));
      LoadProperty(RevisionIdProperty, reader.GetGuid("RevisionId"));
      LoadProperty(DescriptionProperty, reader.GetString("Description"));
      LoadProperty(BudgetEntityIDProperty, reader.GetGuid("BudgetEntityID"));
      LoadProperty(EngagementEntityIDProperty, reader.GetNullableGuid("EngagementEntityID"));
      LoadProperty(MilestoneIDProperty, reader.GetNullableGuid("MilestoneID"));
      LoadProperty(mPctProperty, reader.GetNullableDecimal("MPctAmt"));
      LoadProperty(mRevAmtProperty, reader.GetNullableDecimal("mRevAmt"));
      LoadProperty(MileStoneDateProperty, reader.GetSmartDate("MileStoneDate"));
      LoadProperty(StatusProperty, reader.GetString("Status"));
      LoadProperty(TypeProperty, reader.GetString("Type"));
      LoadProperty(OrigmPctProperty, reader.GetNullableDecimal("OrigMPctAmt"));
      LoadProperty(OrigmRevAmtProperty, reader.GetNullableDecimal("OrigmRevAmt"));
      LoadProperty(ExchangeRateProperty, reader.GetDecimal("ExchangeRate"));
      LoadProperty(mPctComparisonProperty, reader.GetNullableDecimal("ComparisonMPctAmt"));
      LoadProperty(mRevAmtComparisonProperty, reader.GetNullableDecimal("ComparisonMRevAmt"));
      LoadProperty(ComparisonMileStoneDateProperty, reader.GetSmartDate("ComparisonMileStoneDate"));
    }

    /// <summary>
    /// Overload matched by the child data portal when the parent passes itself and the transaction;
    /// it delegates to the transaction-only version.
    /// </summary>
    private void Child_Insert(ProductEntity parent, DbTransaction tx)
    {
      Child_Insert(tx);
    }

    private void Child_Insert(DbTransaction tx)
    {
      // The database object is used only to create the command and add parameters; the command's
      // connection is replaced by the transaction's connection further down.
      SqlDatabase db = CPUtilities.CreateDatabase();

      StringBuilder strSql = new StringBuilder();
      // Both column lists are in the same order, so the shared VALUES clause lines up. For
      // example, @BudgetEntityID lands in BudgetFixedFeeId for a FixedFee milestone and in
      // BudgetProductID for a Product milestone.
      if (ReadProperty(TypeProperty) == Enums.MilestoneType.FixedFee.ToString())
      {
        strSql.Append("INSERT INTO  [~BudgetWrkFixedFeeMilestone] (");
        strSql.Append("             BudgetMilestoneId ");
        strSql.Append("            ,BudgetId ");
        strSql.Append("            ,Description ");
        strSql.Append("            ,BudgetFixedFeeId ");
        strSql.Append("            ,FixedFeeId ");
        strSql.Append("            ,MilestoneId ");
        strSql.Append("            ,MPctAmt ");
        strSql.Append("            ,MRevAmt ");
        strSql.Append("            ,MilestoneDate ");
        strSql.Append("            ,Status ");
        strSql.Append("            ,ExchangeRate ");
      }
      else if (ReadProperty(TypeProperty) == Enums.MilestoneType.Product.ToString())
      {
        strSql.Append("INSERT INTO  [~BudgetWrkProductMilestone] (");
        strSql.Append("             BudgetMilestoneId ");
        strSql.Append("            ,BudgetId ");
        strSql.Append("            ,Description ");
        strSql.Append("            ,BudgetProductID ");
        strSql.Append("            ,EngagementProductId ");
        strSql.Append("            ,MilestoneID ");
        strSql.Append("            ,MPctAmt ");
        strSql.Append("            ,MRevAmt ");
        strSql.Append("            ,MilestoneDate ");
        strSql.Append("            ,Status ");
        strSql.Append("            ,ExchangeRate ");
      }
      // The VALUES clause is appended and the command run only when one of the two column lists
      // above was written.
      if((ReadProperty(TypeProperty) == Enums.MilestoneType.FixedFee.ToString()) || (ReadProperty(TypeProperty) == Enums.MilestoneType.Product.ToString()))
      {
        strSql.Append(") VALUES (");
        strSql.Append("             @BudgetMilestoneId ");
        strSql.Append("            ,@BudgetId ");
        strSql.Append("            ,@Description ");
        strSql.Append("            ,@BudgetEntityID ");
        strSql.Append("            ,@EngagementEntityID ");
        strSql.Append("            ,@MilestoneID ");
        strSql.Append("            ,@MPctAmt ");
        strSql.Append("            ,@MRevAmt ");
        strSql.Append("            ,@MilestoneDate ");
        strSql.Append("            ,@Status ");
        strSql.Append("            ,@ExchangeRate ");
        strSql.Append(")");

        // The Guid constructor throws unless GlobalContext["LoggedInUser"] converts to GUID text,
        // so a logged-in user must be in the context before any save.
        using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb(strSql.ToString(),(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())),ReadProperty(BudgetIdProperty), true)))
        {
          // Binding to the caller's connection and transaction makes this insert commit or roll
          // back together with the parent's other work.
          dbCommand.Connection = tx.Connection;
          dbCommand.Transaction = tx;

          db.AddInParameter(dbCommand, "@BudgetMilestoneId", DbType.Guid, ReadProperty(BudgetMilestoneIDProperty));
          db.AddInParameter(dbCommand, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
          db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
          db.AddInParameter(dbCommand, "@BudgetEntityID", DbType.Guid, ReadProperty(BudgetEntityIDProperty));
          db.AddInParameter(dbCommand, "@EngagementEntityID", DbType.Guid, ReadProperty(EngagementEntityIDProperty));
          db.AddInParameter(dbCommand, "@MilestoneID", DbType.Guid, ReadProperty(MilestoneIDProperty));
          db.AddInParameter(dbCommand, "@MPctAmt", DbType.Decimal, ReadProperty(mPctProperty));
          db.AddInParameter(dbCommand, "@MRevAmt", DbType.Decimal, ReadProperty(mRevAmtProperty));
          db.AddInParameter(dbCommand, "@MilestoneDate", DbType.DateTime, ReadProperty(MileStoneDateProperty).DBValue);
          // New rows are always written with status "I", whatever the Status property holds.
          db.AddInParameter(dbCommand, "@Status", DbType.String, "I");
          db.AddInParameter(dbCommand, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
          dbCommand.ExecuteNonQuery();
          // Status is updated only after ExecuteNonQuery returns; if the insert throws, the
          // property keeps its earlier value.
          LoadProperty(StatusProperty, "I");
        }
      }
     }

    private void Child_Update(ProductEntity parent, DbTransaction tx)
    {
      // Parent-matching overload for updates; it delegates to the transaction-only version.
      Child_Update(tx);
    }

    private void Child_Update(DbTransaction tx)
    {
      SqlDatabase db = CPUtilities.CreateDatabase();
      StringBuilder strSql = new StringBuilder();
      // The update matches on BudgetMilestoneId. If no row matches, zero rows change and no error
      // is raised, because the affected-row count is not checked.
      if (ReadProperty(TypeProperty) == Enums.MilestoneType.FixedFee.ToString())
      {
        strSql.Append("UPDATE  [~BudgetWrkFixedFeeMilestone] ");
        strSql.Append("SET     BudgetId = @BudgetId ");
        strSql.Append("       ,Description = @Description ");
        strSql.Append("       ,BudgetFixedFeeId = @BudgetEntityID ");
        strSql.Append("       ,FixedFeeId = @EngagementEntityID ");
        strSql.Append("       ,MilestoneId = @MilestoneId ");
        strSql.Append("       ,MPctAmt = @MPctAmt ");
        strSql.Append("       ,MRevAmt = @MRevAmt ");
        strSql.Append("       ,MilestoneDate = @MilestoneDate ");
        strSql.Append("       ,Status = @Status ");
        strSql.Append("       ,ExchangeRate=@ExchangeRate ");
        strSql.Append("WHERE   BudgetMilestoneId = @BudgetMilestoneId ");
      }
      else if (ReadProperty(TypeProperty) == Enums.MilestoneType.Product.ToString())
      {
        strSql.Append("UPDATE  [~BudgetWrkProductMilestone] ");
        strSql.Append("SET     BudgetId = @BudgetId ");
        strSql.Append("       ,Description = @Description ");
        strSql.Append("       ,BudgetProductId = @BudgetEntityID ");
        strSql.Append("       ,EngagementProductId = @EngagementEntityID ");
        strSql.Append("       ,MilestoneId = @MilestoneId ");
        strSql.Append("       ,MPctAmt = @MPctAmt ");
        strSql.Append("       ,MRevAmt = @MRevAmt ");
        strSql.Append("       ,MilestoneDate = @MilestoneDate ");
        strSql.Append("       ,Status = @Status ");
        strSql.Append("       ,ExchangeRate=@ExchangeRate ");
        strSql.Append("WHERE   BudgetMilestoneId = @BudgetMilestoneId ");
      }

      if ((ReadProperty(TypeProperty) == Enums.MilestoneType.FixedFee.ToString()) || (ReadProperty(TypeProperty) == Enums.MilestoneType.Product.ToString()))
      {
        // Prepared the same way as the insert command: the text goes through ParseQueryForTempDb
        // with the user id and BudgetId, and the command then joins the caller's transaction.
        using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb(strSql.ToString(), (new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())), ReadProperty(BudgetIdProperty), true)))
        {
          dbCommand.Connection = tx.Connection;
          dbCommand.Transaction = tx;

          db.AddInParameter(dbCommand, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
          db.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
          db.AddInParameter(dbCommand, "@BudgetEntityID", DbType.Guid, ReadProperty(BudgetEntityIDProperty));
          db.AddInParameter(dbCommand, "@EngagementEntityID", DbType.Guid, ReadProperty(EngagementEntityIDProperty));
          db.AddInParameter(dbCommand, "@MilestoneID", DbType.Guid, ReadProperty(MilestoneIDProperty));
          db.AddInParameter(dbCommand, "@MPctAmt", DbType.Decimal, ReadProperty(mPctProperty));
          db.AddInParameter(dbCommand, "@MRevAmt", DbType.Decimal, ReadProperty(mRevAmtProperty));
          db.AddInParameter(dbCommand, "@MilestoneDate", DbType.DateTime, ReadProperty(MileStoneDateProperty).DBValue);
          // A null or empty status becomes "U", while an existing value such as "I" is kept, so a
          // row inserted earlier in the work table keeps its insert marker through later edits.
          string status = ReadProperty(StatusProperty);
          status = string.IsNullOrEmpty(status) ? "U" : status;
          db.AddInParameter(dbCommand, "@Status", DbType.String, status);
          // Parameters are added in a different order from the SQL text; this works because
          // SqlClient binds parameters by name.
          db.AddInParameter(dbCommand, "@BudgetMilestoneId", DbType.Guid, ReadProperty(BudgetMilestoneIDProperty));
          db.AddInParameter(dbCommand, "@ExchangeRate", DbType.Decimal, ReadProperty(ExchangeRateProperty));
          dbCommand.ExecuteNonQuery();
        }
      }
    }

    /// <summary>
    /// Parent-matching overload for deletes; it delegates to the transaction-only version.
    /// </summary>
    private void Child_DeleteSelf(ProductEntity parent, DbTransaction tx)
    {
      Child_DeleteSelf(tx);
    }

    private void Child_DeleteSelf(DbTransaction tx)
    {
      SqlDatabase db = CPUtilities.CreateDatabase();
      StringBuilder strSql = new StringBuilder();

      // Deletion is an UPDATE that marks the row with Status 'D', so the row stays in the work
      // table.
      if (ReadProperty(TypeProperty) == Enums.MilestoneType.FixedFee.ToString())
      {
        strSql.Append("Update  [~BudgetWrkFixedFeeMilestone] ");
      }
      else if (ReadProperty(TypeProperty) == Enums.MilestoneType.Product.ToString())
      {
        strSql.Append("Update  [~BudgetWrkProductMilestone] ");
      }

      // Without a recognised Type only a table prefix would have been built, so the status update
      // runs only for the two known types.
      if ((ReadProperty(TypeProperty) == Enums.MilestoneType.FixedFee.ToString()) || (ReadProperty(TypeProperty) == Enums.MilestoneType.Product.ToString()))
      {
        strSql.Append("SET Status='D' WHERE BudgetMilestoneId = @BudgetMilestoneId ");

        using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, TempDbUtility.ParseQueryForTempDb(strSql.ToString(), (new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())), ReadProperty(BudgetIdProperty), true)))
        {
          dbCommand.Connection = tx.Connection;
          dbCommand.Transaction = tx;

          // BudgetMilestoneId is the only parameter; no other property affects the delete.
          db.AddInParameter(dbCommand, "@BudgetMilestoneId", DbType.Guid, ReadProperty(BudgetMilestoneIDProperty));
          dbCommand.ExecuteNonQuery();
        }
      }
    }

    #endregion

    #region Criteria

    /// <summary>
    /// Carries the values Child_Create needs for a new milestone. Child_Create reads EntityId,
    /// BudgetId, RevisionId and BudgetMilestoneId from it.
    /// </summary>
    [Serializable]
    protected internal class CriteriaCreateByXML : CPCriteriaBase<CriteriaCreateByXML>
    {
      internal static PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>(c => c.EntityType);
      internal string EntityType
      {
        get { return ReadProperty(EntityTypeProperty); }
        set { LoadProperty(EntityTypeProperty, value); }
      }

      internal static PropertyInfo<Guid> EntityIdProperty = RegisterProperty<Guid>(c => c.EntityId);
      internal Guid EntityId
      {
        get { return ReadProperty(EntityIdProperty); }
        set { LoadProperty(EntityIdProperty, value); }
      }

      internal static PropertyInfo<Guid> BudgetMilestoneIdProperty = RegisterProperty<Guid>(c => c.BudgetMilestoneId);
      internal Guid BudgetMilestoneId
      {
        get { return ReadProperty(BudgetMilestoneIdProperty); }
        set { LoadProperty(BudgetMilestoneIdProperty, value); }
      }

      internal static PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);
      internal Guid BudgetId
      {
        get { return ReadProperty(BudgetIdProperty); }
        set { LoadProperty(BudgetIdProperty, value); }
      }

      internal static PropertyInfo<Guid> RevisionIdProperty = RegisterProperty<Guid>(c => c.RevisionId);
      internal Guid RevisionId
      {
        get { return ReadProperty(RevisionIdProperty); }
        set { LoadProperty(RevisionIdProperty, value); }
      }

      internal CriteriaCreateByXML() { }

      /// <summary>
      /// The caller supplies the new row's key as newBudgetMilestoneId; Child_Create loads it as
      /// given and does not generate one.
      /// </summary>
      internal CriteriaCreateByXML(string entityType, Guid entityId, Guid budgetId, Guid revisionId, Guid newBudgetMilestoneId)
      {
        EntityType = entityType;
        EntityId = entityId;
        BudgetId = budgetId;
        RevisionId = revisionId;
        BudgetMilestoneId = newBudgetMilestoneId;
      }
    }
    #endregion

  }
}

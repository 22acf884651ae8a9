/*
 * Holds one cost line of a campaign as an editable CSLA child object, loads it from a data reader
 * row, validates it, and writes it to the CampaignCosts table. The parent CampaignCostEntityList
 * creates items through Child_Create, which takes the CampaignId from the parent CampaignEntity.
 * It reads rows by calling GetItem once per row, which runs Child_Fetch and then Fetch. Validation
 * rules are registered once per type in AddBusinessRules, using page-content texts loaded by key,
 * and run after each create or fetch and on each property set. Saving goes through Child_Insert,
 * Child_Update or Child_DeleteSelf, each running on the connection of the DbTransaction the caller
 * passes in.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using System.Text;
using Newtonsoft.Json.Linq;
using Albezo.CommonServices.MetaDataV2;

namespace Albezo.BusinessServices.Campaign
{
	/// <summary>
	/// This is the <see cref="CampaignCostEntity" /> business object.
	/// </summary>
	[Serializable]
	public class CampaignCostEntity : CPBusinessBase<CampaignCostEntity>
	{
		#region Properties

      /// <summary>
      /// Gets and sets the CampaignCategoryId property.
      /// </summary>
      public Guid CampaignCategoryId
      {
        get
        {
          return GetProperty(CampaignCategoryIdProperty);
        }
        set
        {
          // Setters go through CSLA SetProperty, which marks the object dirty and reruns the rules
          // tied to the property, while Fetch uses LoadProperty so that loading a row does not
          // mark it changed.
          SetProperty(CampaignCategoryIdProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the CampaignId property.
      /// </summary>
      public Guid CampaignId
      {
        get
        {
          return GetProperty(CampaignIdProperty);
        }
        set
        {
          SetProperty(CampaignIdProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the CampaignCostId property.
      /// </summary>
      public Guid CampaignCostId
      {
        get
        {
          return GetProperty(CampaignCostIdProperty);
        }
        set
        {
          SetProperty(CampaignCostIdProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the CampaignCostItemId property.
      /// </summary>
      public IdentityField<Guid> CampaignCostItemId
      {
        get
        {
          // Fetch fills this from two columns, CampaignCostItemId and ItemName, and the inserts
          // and updates send only its DBValue.
          return GetProperty(CampaignCostItemIdProperty);
        }
        set
        {
          SetProperty(CampaignCostItemIdProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the Currency property.
      /// </summary>
      public IdentityField<string> Currency
      {
        get
        {
          // Fetch loads this as a code field from the Currency and CurrencyDescription columns,
          // and it is saved as an AnsiString through DBValue.
          return GetProperty(CurrencyProperty);
        }
        set
        {
          SetProperty(CurrencyProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the Quantity property.
      /// </summary>
      public Int16? Quantity
      {
        get
        {
          // Nullable: a null quantity is not an error here, but ValidateQtyRule reports it as
          // broken.
          return GetProperty(QuantityProperty);
        }
        set
        {
          SetProperty(QuantityProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the Description property.
      /// </summary>
      public String Description
      {
        get
        {
          return GetProperty(DescriptionProperty);
        }
        set
        {
          SetProperty(DescriptionProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the ItemCost property.
      /// </summary>
      public decimal? ItemCost
      {
        get
        {
          // Nullable: null, zero or negative costs all fail ValidatePriceRule.
          return GetProperty(ItemCostProperty);
        }
        set
        {
          SetProperty(ItemCostProperty, value);
        }
      }
     
      /// <summary>
      /// Gets the ConvertedTotal property.
      /// </summary>
      public decimal? ConvertedTotal
      {
        get
        {
          // Has no setter, so it changes only when Fetch loads the ConvCostTotal column, and
          // neither the insert nor the update statement includes it.
          return GetProperty(ConvertedTotalProperty);
        }
      }
     
      /// <summary>
      /// Gets and sets the ConvertedTotalCurrency property.
      /// </summary>
      public String ConvertedTotalCurrency
      {
        get
        {
          // Read from the ConvTotalCurrency column, and the insert and update statements do not
          // include it.
          return GetProperty(ConvertedTotalCurrencyProperty);
        }
        set
        {
          SetProperty(ConvertedTotalCurrencyProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the CreatedOn property.
      /// </summary>
      public SmartDate CreatedOn
      {
        get
        {
          // The database sets the stored value with GetDate() on insert, so after a save this
          // property keeps its in-memory value until the row is fetched again.
          return GetProperty(CreatedOnProperty);
        }
        set
        {
          SetProperty(CreatedOnProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the CreatedBy property.
      /// </summary>
      public IdentityField<Guid?> CreatedBy
      {
        get
        {
          // Child_Insert overwrites this with the logged-in user before writing, so a value set by
          // a caller is not saved.
          return GetProperty(CreatedByProperty);
        }
        set
        {
          SetProperty(CreatedByProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the UpdatedOn property.
      /// </summary>
      public SmartDate UpdatedOn
      {
        get
        {
          return GetProperty(UpdatedOnProperty);
        }
        set
        {
          SetProperty(UpdatedOnProperty, value);
        }
      }
     
      /// <summary>
      /// Gets and sets the UpdatedBy property.
      /// </summary>
      public IdentityField<Guid?> UpdatedBy
      {
        get
        {
          return GetProperty(UpdatedByProperty);
        }
        set
        {
          SetProperty(UpdatedByProperty, value);
        }
      }
     
      /// <summary>
      /// CampaignCategoryIdProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<Guid> CampaignCategoryIdProperty = RegisterProperty<Guid>(p => p.CampaignCategoryId);
     
      /// <summary>
      /// CampaignIdProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<Guid> CampaignIdProperty = RegisterProperty<Guid>(p => p.CampaignId);
     
      /// <summary>
      /// CampaignCostIdProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<Guid> CampaignCostIdProperty = RegisterProperty<Guid>(p => p.CampaignCostId);
     
      /// <summary>
      /// CampaignCostItemIdProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<IdentityField<Guid>> CampaignCostItemIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CampaignCostItemId);
     
      /// <summary>
      /// CurrencyProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<IdentityField<string>> CurrencyProperty = RegisterProperty<IdentityField<string>>(p => p.Currency);
     
      /// <summary>
      /// QuantityProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<Int16?> QuantityProperty = RegisterProperty<Int16?>(p => p.Quantity);
     
      /// <summary>
      /// DescriptionProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);
     
      /// <summary>
      /// ItemCostProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<decimal?> ItemCostProperty = RegisterProperty<decimal?>(p => p.ItemCost);
     
      /// <summary>
      /// ConvertedTotalProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<decimal?> ConvertedTotalProperty = RegisterProperty<decimal?>(p => p.ConvertedTotal);
     
      /// <summary>
      /// ConvertedTotalCurrencyProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<String> ConvertedTotalCurrencyProperty = RegisterProperty<String>(p => p.ConvertedTotalCurrency);

      /// <summary>
      /// CreatedOnProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
     
      /// <summary>
      /// CreatedByProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<IdentityField<Guid?>> CreatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CreatedBy);

      /// <summary>
      /// UpdatedOnProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
     
      /// <summary>
      /// UpdatedByProperty property metadata
      /// </summary>
      public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
     
		#endregion

		#region Business Rules and Authorization

		/// <summary>
		/// Adds the business rules.
		/// </summary>
		protected override void AddBusinessRules()
		{
			// The base rules are registered first, and the rules for this type are added after
			// them.
			base.AddBusinessRules();

      // The page-content keys to load in one call. AddRules reads two of them ("92649", "92648"),
      // and the rule classes ask again for "97060" when building their messages.
      var globalizationHarmony = new MobileList<string>
      {
        "99999",
        "99998",
        "92649",
        "92648",
        "97060"
      };
      // The second argument is passed as empty. The command returns the page-content texts and
      // metadata that AddRules receives.
      BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(globalizationHarmony, string.Empty);
      AddRules(cmd.PageContent, cmd.MetaData);
    }

    /// <summary>
    /// Registers the field rules only when the page content came back non-null; if pc is null, none
    /// of the four rules is added and these properties are never reported as broken.
    /// </summary>
    private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
    {
      if (pc != null)
      {
        // The required-Guid rule for the cost item takes its message from key "92649" and also
        // gets "60055" and the CampaignCost API error code.
        BusinessRules.AddRule(new GuidRequiredRule(CampaignCostItemIdProperty, pc.GetPageContentValue("92649"), "60055", (int)ApiErrorCodes.CampaignCost));
        BusinessRules.AddRule(new StringRequiredRule(CurrencyProperty, pc.GetPageContentValue("92648")));
        // The two custom rules are given empty captions because each one looks up its own message
        // texts when it runs.
        BusinessRules.AddRule(new ValidateQtyRule(QuantityProperty, string.Empty, string.Empty, (int)ApiErrorCodes.CampaignCost));
        BusinessRules.AddRule(new ValidatePriceRule(ItemCostProperty, string.Empty, string.Empty, (int)ApiErrorCodes.CampaignCost));
      }
    }
    
    #region ValidateQtyRule
    /// <summary>
    /// Checks that the quantity is greater than zero
    /// and does not exceed the maximum allowed value.
    /// </summary>
    private class ValidateQtyRule : CPBusinessRule
    {
      /// <summary>
      /// Setting InputProperties to the primary property lists it as the rule's input, while
      /// Execute reads the value straight from the target object.
      /// </summary>
      public ValidateQtyRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
        : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
      {
        // add PrimaryProperty as an input property of rule
        InputProperties = new List<IPropertyInfo> { primaryProperty };
      }

      protected override void Execute(IRuleContext context)
      {
        // The cast ties this rule to CampaignCostEntity, so it must not be attached to any other
        // type.
        var target = (CampaignCostEntity)context.Target;
        // Convert the short.MaxValue to decimal
        var maxQty = (decimal)short.MaxValue;

        // Null and non-positive values share one message (key "73217"); for example Quantity =
        // null and Quantity = 0 both produce it.
        if (!target.Quantity.HasValue || target.Quantity <= 0)
        {
          var pageContentMessage = PageContentNameValueList.GetStrings(new string[] { "73217" }).GetPageContentValue("73217");
          context.AddErrorResult(PrimaryProperty, pageContentMessage);
        }
        else if (target.Quantity > maxQty)
        {
          // Reached only for a positive quantity above short.MaxValue (32767). The message comes
          // from template key "98257", which is given the "97060" text and "32767" as its two
          // values.
          var pageContentPriceExceeds = PageContentNameValueList.GetStrings(new string[] {
                    "98257",
                    "97060"});

          // The inner lookup fetches the "97060" text from the same loaded list, so both keys must
          // be in the GetStrings request above.
          var message = pageContentPriceExceeds.GetPageContentValue("98257", new string[] { pageContentPriceExceeds.GetPageContentValue("97060"), maxQty.ToString() });
          context.AddErrorResult(PrimaryProperty, message);
        }
      }
    }
    #endregion

    #region ValidatePriceRule
    /// <summary>
    /// Checks that the item cost is greater than zero
    /// and does not exceed the maximum allowed value.
    /// </summary>
    private class ValidatePriceRule : CPBusinessRule
    {
      /// <summary>
      /// Lists the primary property as the only input property, the same way as ValidateQtyRule.
      /// </summary>
      public ValidatePriceRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
        : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
      {
        // add PrimaryProperty as an input property of rule
        InputProperties = new List<IPropertyInfo> { primaryProperty };
      }

      protected override void Execute(IRuleContext context)
      {
        var target = (CampaignCostEntity)context.Target;
        // The upper bound is held as a long and widened to decimal for the comparison with
        // ItemCost below.
        long decimalMaxValue = 922337203685477;
        // Null, zero and negative costs all produce the key "63179" message; for example ItemCost
        // = -5 fails here, while ItemCost = 0.01 passes this check and goes on to the upper-bound
        // test.
        if (!target.ItemCost.HasValue || target.ItemCost <= 0)
        {
          var pageContentMessage = PageContentNameValueList.GetStrings(new string[] { "63179" }).GetPageContentValue("63179");
          context.AddErrorResult(PrimaryProperty, pageContentMessage);
        }
        else if (target.ItemCost > decimalMaxValue)
        {
          // Only for a positive cost above decimalMaxValue. Template "98257" is used again, this
          // time given the "63179" text and the bound's digits.
          var pageContentPriceExceeds = PageContentNameValueList.GetStrings(new string[] {
                    "98257",
                    "63179"});

          var message = pageContentPriceExceeds.GetPageContentValue("98257", new string[] { pageContentPriceExceeds.GetPageContentValue("63179"), decimalMaxValue.ToString() });
          context.AddErrorResult(PrimaryProperty, message);
        }
      }
    }
    #endregion

    #endregion

    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="CampaignCostEntity"/> class.
    /// </summary>
    /// <remarks> Do not use to create a Csla object. Use factory methods instead.</remarks>
    public CampaignCostEntity()
    {
      // Since this is a child object we will disable the IEditableObject functions
      { DisableIEditableObject = true; }
    }

      #endregion

    #region Factory Methods

    /// <summary>
    /// The reader must already be positioned on a row. CampaignCostEntityList.Child_Fetch calls
    /// Read before each call, and FetchChild then runs Child_Fetch on that current row.
    /// </summary>
    internal static CampaignCostEntity GetItem(CPSafeDataReader reader)
    {
      return DataPortal.FetchChild<CampaignCostEntity>(reader);
    }

    #endregion

    #region Data Access

    protected void InitializeLists()
    {
    }

    /// <summary>
    /// Creates a new <see cref="CampaignCostEntity"/> for the given parent campaign.
    /// </summary>
    /// <param name="criteria">The criteria holding the parent CampaignEntity.</param>
    protected void Child_Create(SingleCriteria<CampaignCostEntity, CampaignEntity> criteria)
    {
      // Identity fields are initialised before any LoadProperty call so that the IdentityField
      // properties start from the base class's defaults.
      InitializeIdentityFields();
      InitializeLists();
      // The key is generated here rather than by the database, and the same value later serves as
      // the WHERE key for update and delete.
      LoadProperty(CampaignCostIdProperty, Guid.NewGuid());
      // criteria.Value is the parent CampaignEntity that CampaignCostEntityList.NewItem passes in,
      // so the parent must be a CampaignEntity.
      LoadProperty(CampaignIdProperty, criteria.Value.CampaignId);
      // Runs the rules on the new, still empty item, so it starts out invalid wherever a rule
      // applies: for example Quantity and ItemCost are null, and both custom rules report that.
      BusinessRules.CheckRules();
    }

    protected void Child_Fetch(CPSafeDataReader reader)
    {
      InitializeIdentityFields();
      InitializeLists();
      Fetch(reader);
      // Rules run after loading, so a stored row with a null or zero quantity or cost comes back
      // already marked broken.
      BusinessRules.CheckRules();
    }

    /// <summary>
    /// Column names do not always match property names: ConvertedTotal comes from ConvCostTotal and
    /// ConvertedTotalCurrency comes from ConvTotalCurrency.
    /// </summary>
    protected void Fetch(CPSafeDataReader reader)
    {
      LoadProperty(CampaignCategoryIdProperty, reader.GetGuid("CampaignCategoryId"));
      LoadProperty(CampaignIdProperty, reader.GetGuid("CampaignId"));
      LoadProperty(CampaignCostIdProperty, reader.GetGuid("CampaignCostId"));
      LoadProperty(CampaignCostItemIdProperty, reader.GetIdentityField("CampaignCostItemId", "ItemName"));
      LoadProperty(CurrencyProperty, reader.GetCodeField("Currency", "CurrencyDescription"));
      LoadProperty(QuantityProperty, reader.GetNullableInt16("Quantity"));
      LoadProperty(DescriptionProperty, reader.GetString("Description"));
      LoadProperty(ItemCostProperty, reader.GetNullableDecimal("ItemCost"));
      LoadProperty(ConvertedTotalProperty, reader.GetNullableDecimal("ConvCostTotal"));
      LoadProperty(ConvertedTotalCurrencyProperty, reader.GetString("ConvTotalCurrency"));
      LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
      // Reads the id together with two name columns. The GetNullable variant is used for CreatedBy
      // and UpdatedBy, while CampaignCostItemId uses GetIdentityField.
      LoadProperty(CreatedByProperty, reader.GetNullableIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
      LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
      LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
    }

    /// <summary>
    /// Method to insert a new <see cref="CampaignCostEntity"/> object into the database.
    /// </summary>
    /// <param name="tx">The transaction.</param>
    protected void Child_Insert(DbTransaction tx)
    {
      // The user id comes from GlobalContext["LoggedInUser"]. A missing entry makes ToString
      // throw, and a value that is not in Guid format makes new Guid throw a FormatException, both
      // before any SQL runs.
      LoadProperty(CreatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
      LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

      // The Database object builds the command and adds its parameters, but the command is moved
      // onto the transaction's connection below.
      var db = CPUtilities.CreateDatabase();
      var sql = new StringBuilder();

      sql.Append("INSERT INTO  [CampaignCosts] (");
      sql.Append("             CampaignCategoryId ");
      sql.Append("            ,CampaignId ");
      sql.Append("            ,CampaignCostId ");
      sql.Append("            ,CampaignCostItemId ");
      sql.Append("            ,Currency ");
      sql.Append("            ,Quantity ");
      sql.Append("            ,Description ");
      sql.Append("            ,ItemCost ");
      sql.Append("            ,CreatedOn ");
      sql.Append("            ,CreatedBy ");
      sql.Append("            ,UpdatedOn ");
      sql.Append("            ,UpdatedBy ");
      sql.Append(") VALUES (");
      sql.Append("             @CampaignCategoryId ");
      sql.Append("            ,@CampaignId ");
      sql.Append("            ,@CampaignCostId ");
      sql.Append("            ,@CampaignCostItemId ");
      sql.Append("            ,@Currency ");
      sql.Append("            ,@Quantity ");
      sql.Append("            ,@Description ");
      sql.Append("            ,@ItemCost ");
      // CreatedOn and UpdatedOn take the database server's time, not the CreatedOn and UpdatedOn
      // property values.
      sql.Append("            ,GetDate() ");
      sql.Append("            ,@CreatedBy ");
      sql.Append("            ,GetDate() ");
      sql.Append("            ,@UpdatedBy ");
      sql.Append(")");

      using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
      {
        // Both the connection and the transaction are set so that the insert joins the caller's
        // transaction, which also covers the sibling rows and the parent.
        cmd.Connection = tx.Connection;
        cmd.Transaction = tx;
        db.AddInParameter(cmd, "@CampaignCategoryId", DbType.Guid, ReadProperty(CampaignCategoryIdProperty));
        db.AddInParameter(cmd, "@CampaignId", DbType.Guid, ReadProperty(CampaignIdProperty));
        db.AddInParameter(cmd, "@CampaignCostId", DbType.Guid, ReadProperty(CampaignCostIdProperty));
        // Identity and code fields pass their DBValue, not the wrapper object.
        db.AddInParameter(cmd, "@CampaignCostItemId", DbType.Guid, ReadProperty(CampaignCostItemIdProperty).DBValue);
        db.AddInParameter(cmd, "@Currency", DbType.AnsiString, ReadProperty(CurrencyProperty).DBValue);
        db.AddInParameter(cmd, "@Quantity", DbType.Int16, ReadProperty(QuantityProperty));
        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
        // Sent as DbType.Currency. A cost above decimalMaxValue is already flagged by
        // ValidatePriceRule.
        db.AddInParameter(cmd, "@ItemCost", DbType.Currency, ReadProperty(ItemCostProperty));
        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
        cmd.ExecuteNonQuery();
      }
      // Passes the same transaction on to any child objects kept in the field manager.
      FieldManager.UpdateChildren(tx);
    }

    /// <summary>
    /// Method to update a <see cref="CampaignCostEntity"/> object in the database.
    /// </summary>
    /// <param name="tx">The transaction.</param>
    protected void Child_Update(DbTransaction tx)
    {
      // Only the UpdatedBy user is refreshed on update; CreatedBy stays as it was loaded.
      LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

      var db = CPUtilities.CreateDatabase();
      var sql = new StringBuilder();

      sql.Append("UPDATE  [CampaignCosts] ");
      sql.Append("SET     CampaignCategoryId = @CampaignCategoryId ");
      sql.Append("       ,CampaignId = @CampaignId ");
      sql.Append("       ,CampaignCostItemId = @CampaignCostItemId ");
      sql.Append("       ,Currency = @Currency ");
      sql.Append("       ,Quantity = @Quantity ");
      sql.Append("       ,Description = @Description ");
      sql.Append("       ,ItemCost = @ItemCost ");
      sql.Append("       ,UpdatedOn = GetDate() ");
      sql.Append("       ,UpdatedBy = @UpdatedBy ");
      // CampaignCostId is matched in the WHERE clause and is never in the SET list, so the key set
      // in Child_Create or Fetch stays fixed.
      sql.Append("WHERE   CampaignCostId = @CampaignCostId ");

      using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
      {
        cmd.Connection = tx.Connection;
        cmd.Transaction = tx;
        db.AddInParameter(cmd, "@CampaignCategoryId", DbType.Guid, ReadProperty(CampaignCategoryIdProperty));
        db.AddInParameter(cmd, "@CampaignId", DbType.Guid, ReadProperty(CampaignIdProperty));
        db.AddInParameter(cmd, "@CampaignCostId", DbType.Guid, ReadProperty(CampaignCostIdProperty));
        db.AddInParameter(cmd, "@CampaignCostItemId", DbType.Guid, ReadProperty(CampaignCostItemIdProperty).DBValue);
        db.AddInParameter(cmd, "@Currency", DbType.AnsiString, ReadProperty(CurrencyProperty).DBValue);
        db.AddInParameter(cmd, "@Quantity", DbType.Int16, ReadProperty(QuantityProperty));
        db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
        db.AddInParameter(cmd, "@ItemCost", DbType.Currency, ReadProperty(ItemCostProperty));
        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
        // The affected-row count is not read, so if no row matches the id the call finishes
        // without an error.
        cmd.ExecuteNonQuery();
      }
      FieldManager.UpdateChildren(tx);
    }

    /// <summary>
    /// Method to delete a <see cref="CampaignCostEntity"/> object from the database.
    /// </summary>
    /// <param name="tx">The transaction.</param>
    protected void Child_DeleteSelf(DbTransaction tx)
    {
      var db = CPUtilities.CreateDatabase();
      var sql = new StringBuilder();

      // Removes only the row with this id, and unlike insert and update it does not call
      // UpdateChildren.
      sql.Append("DELETE   CampaignCosts ");
      sql.Append("WHERE   CampaignCostId = @CampaignCostId ");

      using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
      {
        cmd.Connection = tx.Connection;
        cmd.Transaction = tx;
        db.AddInParameter(cmd, "@CampaignCostId", DbType.Guid, ReadProperty(CampaignCostIdProperty));
        cmd.ExecuteNonQuery();
      }
    }
    #endregion
  }
}

/*
 * Represents one resource rate row as a CSLA child business object: nine nullable rate amounts, a
 * currency, an effective date, an active flag and a running comment history, keyed by ResourceId
 * and ResourceRateId. A parent creates it through Child_Create, passing the parent ResourceEntity
 * as criteria, or loads it through GetItem and Child_Fetch from a data reader. Both paths copy the
 * stored Comments into OriginalValues and then check rules. AddBusinessRules loads page content
 * and metadata, and it attaches the effective-date, comment and rate-range rules only when page
 * content loads. Child_Insert and Child_Update write the row inside the caller's transaction. Both
 * stamp UpdatedBy from the logged-in user and fill the Comments column through GenerateComments,
 * which appends a timestamped entry to the snapshot.
 */
using System;
using Csla;
using Csla.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using System.Text;
using Albezo.CommonServices.BO.DataTypes;
using Csla.Core;
using System.Collections.Generic;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;

namespace Albezo.BusinessServices.Resource
{
    /// <summary>
    /// Implements the RateEntity object
    /// </summary>
    [Serializable]
    public class RateEntity : CPBusinessBase<RateEntity>, IPropertyTracking, IMetadata
    {
        #region Attributes
        /// <summary>
        /// Registered managed property. The public setter goes through SetProperty, which runs the
        /// rules tied to the property and marks the object dirty. Fetch and Child_Create use
        /// LoadProperty instead, which sets the value without either. Child_Update puts it,
        /// together with ResourceRateId, in its WHERE clause and never changes it.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);
        /// <summary>
        /// Gets or sets the ResourceId
        /// </summary>
        public Guid ResourceId
        {
            get
            {
                return GetProperty(ResourceIdProperty);
            }
            set
            {
                SetProperty(ResourceIdProperty, value);
            }
        }

        /// <summary>
        /// Nullable rate; null goes to the database as a null. ValidateEffectiveDateMandatoryRule
        /// treats null as not positive, because a lifted comparison such as null &gt; 0 is false.
        /// Each of the nine rate properties also gets its own range rule when page content loads.
        /// </summary>
        public static readonly PropertyInfo<Nullable<decimal>> HourlyBillRateProperty = RegisterProperty<Nullable<decimal>>(p => p.HourlyBillRate);
        /// <summary>
        /// Gets or sets the HourlyBillRate
        /// </summary>
        public Nullable<decimal> HourlyBillRate
        {
            get
            {
                return GetProperty(HourlyBillRateProperty);
            }
            set
            {
                SetProperty(HourlyBillRateProperty, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> HourlyCostRateProperty = RegisterProperty<Nullable<decimal>>(p => p.HourlyCostRate);
        /// <summary>
        /// Gets or sets the HourlyCostRate
        /// </summary>
        public Nullable<decimal> HourlyCostRate
        {
            get
            {
                return GetProperty(HourlyCostRateProperty);
            }
            set
            {
                SetProperty(HourlyCostRateProperty, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> DailyBillRateProperty = RegisterProperty<Nullable<decimal>>(p => p.DailyBillRate);
        /// <summary>
        /// Gets or sets the DailyBillRate
        /// </summary>
        public Nullable<decimal> DailyBillRate
        {
            get
            {
                return GetProperty(DailyBillRateProperty);
            }
            set
            {
                SetProperty(DailyBillRateProperty, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> OvertimeBillRateProperty = RegisterProperty<Nullable<decimal>>(p => p.OvertimeBillRate);
        /// <summary>
        /// Gets or sets the OvertimeBillRate
        /// </summary>
        public Nullable<decimal> OvertimeBillRate
        {
            get
            {
                return GetProperty(OvertimeBillRateProperty);
            }
            set
            {
                SetProperty(OvertimeBillRateProperty, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> DailyCostRateProperty = RegisterProperty<Nullable<decimal>>(p => p.DailyCostRate);
        /// <summary>
        /// Gets or sets the DailyCostRate
        /// </summary>
        public Nullable<decimal> DailyCostRate
        {
            get
            {
                return GetProperty(DailyCostRateProperty);
            }
            set
            {
                SetProperty(DailyCostRateProperty, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> OvertimeCostRateProperty = RegisterProperty<Nullable<decimal>>(p => p.OvertimeCostRate);
        /// <summary>
        /// Gets or sets the OvertimeCostRate
        /// </summary>
        public Nullable<decimal> OvertimeCostRate
        {
            get
            {
                return GetProperty(OvertimeCostRateProperty);
            }
            set
            {
                SetProperty(OvertimeCostRateProperty, value);
            }
        }

        /// <summary>
        /// Rate1 to Rate3 behave exactly like the named rates: same nullable type, same positive
        /// check in the mandatory-date rule, and their own range rule with its own page content
        /// key.
        /// </summary>
        public static readonly PropertyInfo<Nullable<decimal>> Rate1Property = RegisterProperty<Nullable<decimal>>(p => p.Rate1);
        /// <summary>
        /// Gets or sets the Rate1
        /// </summary>
        public Nullable<decimal> Rate1
        {
            get
            {
                return GetProperty(Rate1Property);
            }
            set
            {
                SetProperty(Rate1Property, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> Rate2Property = RegisterProperty<Nullable<decimal>>(p => p.Rate2);
        /// <summary>
        /// Gets or sets the Rate2
        /// </summary>
        public Nullable<decimal> Rate2
        {
            get
            {
                return GetProperty(Rate2Property);
            }
            set
            {
                SetProperty(Rate2Property, value);
            }
        }

        public static readonly PropertyInfo<Nullable<decimal>> Rate3Property = RegisterProperty<Nullable<decimal>>(p => p.Rate3);
        /// <summary>
        /// Gets or sets the Rate3
        /// </summary>
        public Nullable<decimal> Rate3
        {
            get
            {
                return GetProperty(Rate3Property);
            }
            set
            {
                SetProperty(Rate3Property, value);
            }
        }

        /// <summary>
        /// Only read from the database. Inserts and updates set this column with the server's
        /// GetDate(), so the property is never sent and keeps its fetched value until the object is
        /// reloaded.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// Gets or sets the UpdatedOn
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
        /// Replaced just before every insert and every update that writes the row, using the GUID
        /// in the LoggedInUser global context entry. On fetch it is built from the UpdatedBy,
        /// UpdatedByName and UpdatedByAlternateName columns.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Nullable<Guid>>> UpdatedByProperty = RegisterProperty<IdentityField<Nullable<Guid>>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets or sets the UpdatedBy
        /// </summary>
        public IdentityField<Nullable<Guid>> UpdatedBy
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
        /// Row key. Child_Create gives each new rate a fresh GUID, and together with ResourceId it
        /// selects the row in Child_Update.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceRateIdProperty = RegisterProperty<Guid>(p => p.ResourceRateId);
        /// <summary>
        /// Gets or sets the ResourceRateId
        /// </summary>
        public Guid ResourceRateId
        {
            get
            {
                return GetProperty(ResourceRateIdProperty);
            }
            set
            {
                SetProperty(ResourceRateIdProperty, value);
            }
        }

        /// <summary>
        /// Sent as an AnsiString parameter, so the value goes to the database as non-Unicode text.
        /// </summary>
        public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(p => p.Currency);
        /// <summary>
        /// Gets or sets the Currency
        /// </summary>
        public string Currency
        {
            get
            {
                return GetProperty(CurrencyProperty);
            }
            set
            {
                SetProperty(CurrencyProperty, value);
            }
        }

        /// <summary>
        /// Defaults to today on create. ValidateEffectiveDateRule range-checks it only while the
        /// object is new. ValidateEffectiveDateMandatoryRule requires it to parse as a date
        /// whenever any rate is positive. It is written through its DBValue.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(p => p.EffectiveDate);
        /// <summary>
        /// Gets or sets the EffectiveDate
        /// </summary>
        public SmartDate EffectiveDate
        {
            get
            {
                return GetProperty(EffectiveDateProperty);
            }
            set
            {
                SetProperty(EffectiveDateProperty, value);
            }
        }

        /// <summary>
        /// True for every newly created rate; fetched rates take the stored Active column.
        /// </summary>
        public static readonly PropertyInfo<bool> ActiveProperty = RegisterProperty<bool>(p => p.Active);
        /// <summary>
        /// Gets or sets the Active
        /// </summary>
        public bool Active
        {
            get
            {
                return GetProperty(ActiveProperty);
            }
            set
            {
                SetProperty(ActiveProperty, value);
            }
        }

        /// <summary>
        /// Plain backing field rather than a registered property. Setting it runs no rules, does
        /// not mark the object dirty, and no data access method here reads or writes it.
        /// </summary>
        private bool activeChanged = false;
        /// <summary>
        /// Gets or sets the ActiveChanged
        /// </summary>
        public bool ActiveChanged
        {
            get
            {
                return activeChanged;
            }
            set
            {
                activeChanged = value;
            }
        }

        /// <summary>
        /// Holds the stored comment history as fetched. Child_Insert and Child_Update never send
        /// this property directly; they send the text that GenerateComments builds from the
        /// snapshot in OriginalValues.
        /// </summary>
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        /// <summary>
        /// Gets or sets the Comments
        /// </summary>
        public string Comments
        {
            get
            {
                return GetProperty(CommentsProperty);
            }
            set
            {
                SetProperty(CommentsProperty, value);
            }
        }

        /// <summary>
        /// Entry added to the history on save. It is set to an empty string on create and never
        /// loaded from the database, so a fetched object has no pending comment until a caller sets
        /// one.
        /// </summary>
        public static readonly PropertyInfo<string> NewCommentProperty = RegisterProperty<string>(p => p.NewComment);
        /// <summary>
        /// Gets or sets the NewComment
        /// </summary>
        public string NewComment
        {
            get
            {
                return GetProperty(NewCommentProperty);
            }
            set
            {
                SetProperty(NewCommentProperty, value);
            }
        }

        /// <summary>
        /// Copied from the parent ResourceEntity in Child_Create and not loaded in Fetch, so it
        /// stays false on fetched rates. ValidateCommentsRule uses it to require NewComment on new
        /// rates.
        /// </summary>
        public static readonly PropertyInfo<bool> IsFederalAuditProperty = RegisterProperty<bool>(p => p.IsFederalAudit);
        /// <summary>
        /// Gets or sets the IsFederalAudit
        /// </summary>
        public bool IsFederalAudit
        {
            get
            {
                return GetProperty(IsFederalAuditProperty);
            }
            set
            {
                SetProperty(IsFederalAuditProperty, value);
            }
        }

        /// <summary>
        /// Gate for Child_Update. It is false after create and never loaded in Fetch, so an
        /// existing rate is written only after a caller sets it to true. GenerateComments also
        /// checks it to decide whether to append an entry.
        /// </summary>
        public static readonly PropertyInfo<bool> ModifiedProperty = RegisterProperty<bool>(p => p.Modified);
        /// <summary>
        /// Gets or sets the Modified
        /// </summary>
        public bool Modified
        {
            get
            {
                return GetProperty(ModifiedProperty);
            }
            set
            {
                SetProperty(ModifiedProperty, value);
            }
        }

        /// <summary>
        /// Each read constructs a MetadataCache and asks it for the RateEntity entry.
        /// </summary>
        public MetaDataEntityList MetaData => new MetadataCache().Get("RateEntity");

        #endregion

        #region Business Rules




        /// <summary>
        /// Range check on EffectiveDate that applies to new objects only, so existing rows with
        /// dates outside the range still load without this error.
        /// </summary>
        private class ValidateEffectiveDateRule : CPBusinessRule
        {
            public ValidateEffectiveDateRule(IPropertyInfo EffectiveDateProperty)
                : base(EffectiveDateProperty, string.Empty, string.Empty, -9)
            {
                this.InputProperties = new List<IPropertyInfo>() { EffectiveDateProperty };
            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                RateEntity oModel = (RateEntity)context.Target;
                // Both bounds are inclusive because the comparisons are strict. Example: a new
                // rate dated 1984-01-01 or 2049-12-31 passes, while 1983-12-31 fails.
                if (oModel.IsNew)
                {
                    //Check Effective Date is valid or not.
                    if ((oModel.EffectiveDate < Convert.ToDateTime("1984-01-01") || oModel.EffectiveDate > Convert.ToDateTime("2049-12-31")))
                    {
                        // The message template comes from page content. The outer
                        // GetPageContentValue call fills it with the two bounds formatted as short
                        // dates in the current culture.
                        PageContentNameValueList oPageContentNameValueList = PageContentNameValueList.GetStrings(new string[] { "94458" });
                        var Msg = oPageContentNameValueList.GetPageContentValue(oPageContentNameValueList.GetPageContentValue("94458"), Convert.ToDateTime("1984-01-01").ToShortDateString(), Convert.ToDateTime("2049-12-31").ToShortDateString());
                        context.AddErrorResult(EffectiveDateProperty, Msg);
                    }

                    
                }

            }



        }

        /// <summary>
        /// Requires a comment when a new rate belongs to a resource flagged for federal audit.
        /// </summary>
        private class ValidateCommentsRule : CPBusinessRule
        {
            public ValidateCommentsRule(IPropertyInfo NewCommentProperty)
                : base(NewCommentProperty, string.Empty, string.Empty, -9)
            {
                this.InputProperties = new List<IPropertyInfo>() { NewCommentProperty };
            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                RateEntity oModel = (RateEntity)context.Target;

                // All three conditions must hold. Whitespace-only text counts as blank, so "   "
                // fails while any visible character passes. Fetched objects are not new and skip
                // the check.
                if (oModel.IsNew && String.IsNullOrWhiteSpace(oModel.NewComment) && oModel.IsFederalAudit)
                {
                    PageContentNameValueList oPageContentNameValueList = PageContentNameValueList.GetStrings(new string[] { "95769" });
                    var Msg = oPageContentNameValueList.GetPageContentValue(oPageContentNameValueList.GetPageContentValue("95769"));
                    context.AddErrorResult(NewCommentProperty, Msg);
                }

            }



        }

        /// <summary>
        /// Makes EffectiveDate mandatory once any rate holds a value above zero.
        /// </summary>
        private class ValidateEffectiveDateMandatoryRule : CPBusinessRule
        {
            public ValidateEffectiveDateMandatoryRule(IPropertyInfo EffectiveDateProperty)
                : base(EffectiveDateProperty, string.Empty, string.Empty, -9)
            {
                this.InputProperties = new List<IPropertyInfo>() { EffectiveDateProperty };
            }
            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                RateEntity oModel = (RateEntity)context.Target;
                // Only a holder for the out parameter of IsDate; the parsed value is not used.
                DateTime oDateValue = DateTime.Today;
                // Lifted comparisons on nullable decimals are false for null, so null and zero
                // rates both leave the date optional. Example: HourlyBillRate 50 with every other
                // rate null enters the branch, while all rates null or 0 skip it.
                if ((oModel.HourlyBillRate > 0.00M) || (oModel.HourlyCostRate > 0.00M) || (oModel.DailyBillRate > 0.00M)
                    || (oModel.DailyCostRate > 0.00M) || (oModel.Rate1 > 0.00M) || (oModel.Rate2 > 0.00M) || (oModel.Rate3 > 0.00M)
                    || (oModel.OvertimeBillRate > 0.00M) || (oModel.OvertimeCostRate > 0.00M))
                {
                    // Round-trips the date through its text form. IsDate returns false when the
                    // text cannot be parsed, for example an empty SmartDate whose text is blank.
                    if (!oModel.IsDate(oModel.EffectiveDate.ToString(), out oDateValue))
                    {
                        PageContentNameValueList oPageContentNameValueList = PageContentNameValueList.GetStrings(new string[] { "94432" });
                        var Msg = oPageContentNameValueList.GetPageContentValue(oPageContentNameValueList.GetPageContentValue("94432"));

                        context.AddErrorResult(EffectiveDateProperty, Msg);
                    }

                }

            }



        }

        /// <summary>
        /// CSLA runs this once per type, so the page content and metadata loaded here decide the
        /// rules for every instance.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            //Metadata Service V2 implementation
            MobileList<string> entityNames = new MobileList<string>();
            // Page content keys requested alongside the entity name. The command result supplies
            // both the page content and the metadata passed to AddRules.
            entityNames.Add("99999");
            entityNames.Add("94458");
            entityNames.Add("95769");
            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(entityNames, "RateEntity");
            AddRules(command.PageContent, command.MetaData);
        }

        /// <summary>
        /// Metadata rules are attached whenever metadata loaded. The custom and range rules need
        /// page content for their messages and are skipped entirely when it is null, leaving only
        /// the metadata rules.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            //Only Execute the rules if pagecontent is loaded.
            if (pc != null)
            {






                // Two rules watch EffectiveDate, so the range rule and the mandatory rule can each
                // add an error to the same property.
                BusinessRules.AddRule(new ValidateEffectiveDateRule(EffectiveDateProperty));
                BusinessRules.AddRule(new ValidateEffectiveDateMandatoryRule(EffectiveDateProperty));
                BusinessRules.AddRule(new ValidateCommentsRule(NewCommentProperty));
                 // One range rule per rate property, each with its own page content key and the
                 // same bounds, zero and 99999999.99.
                 BusinessRules.AddRule(new ValidateDecimalValueRule(HourlyBillRateProperty, "97799", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(HourlyCostRateProperty, "97800", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(DailyBillRateProperty, "97801", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(DailyCostRateProperty, "97802", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(OvertimeBillRateProperty, "97803", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(OvertimeCostRateProperty, "97804", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(Rate1Property, "97805", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(Rate2Property, "97806", Decimal.Zero, 99999999.99M));
                 BusinessRules.AddRule(new ValidateDecimalValueRule(Rate3Property, "97807", Decimal.Zero, 99999999.99M));

            }

            
        }



        #endregion

        #region Factory Methods


        /// <summary>
        /// Initializes a new instance of the RateEntity class.
        /// </summary>
        public RateEntity()
        {
            // Turns off CSLA's IEditableObject begin, cancel and end edit handling for this
            // object.
            this.DisableIEditableObject = true;
        }

        internal static RateEntity GetItem(CPSafeDataReader reader)
        {
            // Goes through the data portal to Child_Fetch with the same reader, which must already
            // be positioned on the row to load.
            return DataPortal.FetchChild<RateEntity>(reader);
        }



        /// <summary>
        /// Initializes the lists on the object.
        /// </summary>
        protected void InitializeLists()
        {

        }

        #endregion

        #region Data Access

        /// <summary>
        /// RunLocal keeps creation local instead of crossing the data portal. The criteria carries
        /// the parent ResourceEntity, whose ResourceId and IsFederalAudit are copied in.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<RateEntity, ResourceEntity> criteria)
        {
            // Defaults are set with LoadProperty, so nothing is marked dirty or rule-checked until
            // the single CheckRules call at the end.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(ResourceIdProperty,criteria.Value.ResourceId);
            LoadProperty(IsFederalAuditProperty,criteria.Value.IsFederalAudit);
            LoadProperty(ResourceRateIdProperty, Guid.NewGuid());
            LoadProperty(EffectiveDateProperty, DateTime.Today);
            LoadProperty(ActiveProperty, true);
            LoadProperty(ModifiedProperty, false);
            LoadProperty(NewCommentProperty, "");

            // The snapshot runs after the loads, so OriginalValues holds an empty Comments entry
            // for a new rate. CheckRules then evaluates every rule against the defaults. Example:
            // a new federal-audit rate with an empty NewComment is invalid until a comment is
            // entered.
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Order matters: Fetch must load Comments before SetupPropertyTracking copies it, or
            // GenerateComments would lose the stored history on the next save.
            Fetch(reader);
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {
            // Columns are read by name from the reader. NewComment, IsFederalAudit and Modified
            // are not read here and keep their defaults.
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty(HourlyBillRateProperty, reader.GetNullableDecimal("HourlyBillRate"));
            LoadProperty(HourlyCostRateProperty, reader.GetNullableDecimal("HourlyCostRate"));
            LoadProperty(DailyBillRateProperty, reader.GetNullableDecimal("DailyBillRate"));
            LoadProperty(OvertimeBillRateProperty, reader.GetNullableDecimal("OvertimeBillRate"));
            LoadProperty(DailyCostRateProperty, reader.GetNullableDecimal("DailyCostRate"));
            LoadProperty(OvertimeCostRateProperty, reader.GetNullableDecimal("OvertimeCostRate"));
            LoadProperty(Rate1Property, reader.GetNullableDecimal("Rate1"));
            LoadProperty(Rate2Property, reader.GetNullableDecimal("Rate2"));
            LoadProperty(Rate3Property, reader.GetNullableDecimal("Rate3"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            // Builds the identity from the user id column and two name columns.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(ResourceRateIdProperty, reader.GetGuid("ResourceRateId"));
            LoadProperty(CurrencyProperty, reader.GetString("Currency"));
            LoadProperty(EffectiveDateProperty, reader.GetSmartDate("EffectiveDate"));
            LoadProperty(ActiveProperty, reader.GetBoolean("Active"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));

        }

        protected void Child_Insert(DbTransaction tx)
        {
            // Throws before any SQL runs if the LoggedInUser entry is missing or its text is not a
            // GUID.
            LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            var db = CPUtilities.CreateDatabase();
            StringBuilder oStringBuilder = new StringBuilder();
            oStringBuilder.Append("INSERT INTO  [ResourceRate] (");
            oStringBuilder.Append("             ResourceId ");
            oStringBuilder.Append("            ,HourlyBillRate ");
            oStringBuilder.Append("            ,HourlyCostRate ");
            oStringBuilder.Append("            ,DailyBillRate ");
            oStringBuilder.Append("            ,OvertimeBillRate ");
            oStringBuilder.Append("            ,DailyCostRate ");
            oStringBuilder.Append("            ,OvertimeCostRate ");
            oStringBuilder.Append("            ,Rate1 ");
            oStringBuilder.Append("            ,Rate2 ");
            oStringBuilder.Append("            ,Rate3 ");
            oStringBuilder.Append("            ,UpdatedOn ");
            oStringBuilder.Append("            ,UpdatedBy ");
            oStringBuilder.Append("            ,ResourceRateId ");
            oStringBuilder.Append("            ,Currency ");
            oStringBuilder.Append("            ,EffectiveDate ");
            oStringBuilder.Append("            ,Active ");
            oStringBuilder.Append("            ,Comments ");
            oStringBuilder.Append(") VALUES (");
            oStringBuilder.Append("             @ResourceId ");
            oStringBuilder.Append("            ,@HourlyBillRate ");
            oStringBuilder.Append("            ,@HourlyCostRate ");
            oStringBuilder.Append("            ,@DailyBillRate ");
            oStringBuilder.Append("            ,@OvertimeBillRate ");
            oStringBuilder.Append("            ,@DailyCostRate ");
            oStringBuilder.Append("            ,@OvertimeCostRate ");
            oStringBuilder.Append("            ,@Rate1 ");
            oStringBuilder.Append("            ,@Rate2 ");
            oStringBuilder.Append("            ,@Rate3 ");
            // UpdatedOn takes the database server's clock, not the application's.
            oStringBuilder.Append("            ,GetDate() ");
            oStringBuilder.Append("            ,@UpdatedBy ");
            oStringBuilder.Append("            ,@ResourceRateId ");
            oStringBuilder.Append("            ,@Currency ");
            oStringBuilder.Append("            ,@EffectiveDate ");
            oStringBuilder.Append("            ,@Active ");
            oStringBuilder.Append("            ,@Comments ");
            oStringBuilder.Append(")");
            using (var cmd = CPUtilities.GetSqlStringCommand(db, oStringBuilder.ToString()))
            {
                // Uses the caller's connection and transaction, so this insert commits or rolls
                // back with the rest of the save.
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty));
                db.AddInParameter(cmd, "@HourlyBillRate", System.Data.DbType.Decimal, ReadProperty(HourlyBillRateProperty));
                db.AddInParameter(cmd, "@HourlyCostRate", System.Data.DbType.Decimal, ReadProperty(HourlyCostRateProperty));
                db.AddInParameter(cmd, "@DailyBillRate", System.Data.DbType.Decimal, ReadProperty(DailyBillRateProperty));
                db.AddInParameter(cmd, "@OvertimeBillRate", System.Data.DbType.Decimal, ReadProperty(OvertimeBillRateProperty));
                db.AddInParameter(cmd, "@DailyCostRate", System.Data.DbType.Decimal, ReadProperty(DailyCostRateProperty));
                db.AddInParameter(cmd, "@OvertimeCostRate", System.Data.DbType.Decimal, ReadProperty(OvertimeCostRateProperty));
                db.AddInParameter(cmd, "@Rate1", System.Data.DbType.Decimal, ReadProperty(Rate1Property));
                db.AddInParameter(cmd, "@Rate2", System.Data.DbType.Decimal, ReadProperty(Rate2Property));
                db.AddInParameter(cmd, "@Rate3", System.Data.DbType.Decimal, ReadProperty(Rate3Property));
                db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cmd, "@ResourceRateId", System.Data.DbType.Guid, ReadProperty(ResourceRateIdProperty));
                db.AddInParameter(cmd, "@Currency", System.Data.DbType.AnsiString, ReadProperty(CurrencyProperty));
                db.AddInParameter(cmd, "@EffectiveDate", System.Data.DbType.DateTime, ReadProperty(EffectiveDateProperty).DBValue);
                db.AddInParameter(cmd, "@Active", System.Data.DbType.Boolean, ReadProperty(ActiveProperty));
                // The Comments column receives the rebuilt history, not the Comments property; for
                // a new rate this is one timestamped entry.
                db.AddInParameter(cmd, "@Comments", System.Data.DbType.String, GenerateComments());
                cmd.ExecuteNonQuery();
            }
            // Lets child objects held by FieldManager save in the same transaction.
            FieldManager.UpdateChildren(tx);
        }

        protected void Child_Update(DbTransaction tx)
        {
            // Existing rows are written only when Modified is true; other property changes alone
            // do not cause an update.
            if (Modified)
            {
                LoadProperty(UpdatedByProperty, new IdentityField<Nullable<Guid>>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
                var db = CPUtilities.CreateDatabase();
                StringBuilder oStringBuilder = new StringBuilder();
                oStringBuilder.Append("UPDATE  [ResourceRate] ");
                oStringBuilder.Append("SET     HourlyBillRate = @HourlyBillRate ");
                oStringBuilder.Append("       ,HourlyCostRate = @HourlyCostRate ");
                oStringBuilder.Append("       ,DailyBillRate = @DailyBillRate ");
                oStringBuilder.Append("       ,OvertimeBillRate = @OvertimeBillRate ");
                oStringBuilder.Append("       ,DailyCostRate = @DailyCostRate ");
                oStringBuilder.Append("       ,OvertimeCostRate = @OvertimeCostRate ");
                oStringBuilder.Append("       ,Rate1 = @Rate1 ");
                oStringBuilder.Append("       ,Rate2 = @Rate2 ");
                oStringBuilder.Append("       ,Rate3 = @Rate3 ");
                oStringBuilder.Append("       ,UpdatedOn = GetDate() ");
                oStringBuilder.Append("       ,UpdatedBy = @UpdatedBy ");
                oStringBuilder.Append("       ,Currency = @Currency ");
                oStringBuilder.Append("       ,EffectiveDate = @EffectiveDate ");
                oStringBuilder.Append("       ,Active = @Active ");
                oStringBuilder.Append("       ,Comments = @Comments ");

                // ResourceId appears in the WHERE clause but not in SET, so this update never
                // moves a rate to another resource.
                oStringBuilder.Append("WHERE   ResourceId = @ResourceId ");
                oStringBuilder.Append("AND     ResourceRateId = @ResourceRateId ");
                using (var cmd = CPUtilities.GetSqlStringCommand(db, oStringBuilder.ToString()))
                {
                    cmd.Connection = tx.Connection;
                    cmd.Transaction = tx;

                    db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty));
                    db.AddInParameter(cmd, "@HourlyBillRate", System.Data.DbType.Decimal, ReadProperty(HourlyBillRateProperty));
                    db.AddInParameter(cmd, "@HourlyCostRate", System.Data.DbType.Decimal, ReadProperty(HourlyCostRateProperty));
                    db.AddInParameter(cmd, "@DailyBillRate", System.Data.DbType.Decimal, ReadProperty(DailyBillRateProperty));
                    db.AddInParameter(cmd, "@OvertimeBillRate", System.Data.DbType.Decimal, ReadProperty(OvertimeBillRateProperty));
                    db.AddInParameter(cmd, "@DailyCostRate", System.Data.DbType.Decimal, ReadProperty(DailyCostRateProperty));
                    db.AddInParameter(cmd, "@OvertimeCostRate", System.Data.DbType.Decimal, ReadProperty(OvertimeCostRateProperty));
                    db.AddInParameter(cmd, "@Rate1", System.Data.DbType.Decimal, ReadProperty(Rate1Property));
                    db.AddInParameter(cmd, "@Rate2", System.Data.DbType.Decimal, ReadProperty(Rate2Property));
                    db.AddInParameter(cmd, "@Rate3", System.Data.DbType.Decimal, ReadProperty(Rate3Property));
                    db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    db.AddInParameter(cmd, "@ResourceRateId", System.Data.DbType.Guid, ReadProperty(ResourceRateIdProperty));
                    db.AddInParameter(cmd, "@Currency", System.Data.DbType.AnsiString, ReadProperty(CurrencyProperty));
                    db.AddInParameter(cmd, "@EffectiveDate", System.Data.DbType.DateTime, ReadProperty(EffectiveDateProperty).DBValue);
                    db.AddInParameter(cmd, "@Active", System.Data.DbType.Boolean, ReadProperty(ActiveProperty));
                    // Because Modified is true here, GenerateComments appends a new entry to the
                    // fetched history.
                    db.AddInParameter(cmd, "@Comments", System.Data.DbType.String, GenerateComments());
                    cmd.ExecuteNonQuery();
                }
            }
            // Runs even when the row itself was not written.
            FieldManager.UpdateChildren(tx);
        }
        #endregion

        #region Comments






        /// <summary>
        /// Builds the Comments column value. It starts with the snapshot from OriginalValues. For a
        /// new or modified rate it then adds a separator, a local timestamp line and the label
        /// fetched with key 95840 followed by the saving user's name. When NewComment has text, a
        /// further line holds the 95841 label and that text.
        /// </summary>
        private string GenerateComments()
        {
            StringBuilder sbComments = new StringBuilder();
            string sUserName = string.Empty;
            PageContentNameValueList oPageContentNameValueList = PageContentNameValueList.GetStrings(new string[] { "95840", "95841" });
            // The name comes from the active resource for the logged-in user. If none is found,
            // the label is followed by a space and an empty name.
            ResourceInfo oResourceInfo = ResourceInfo.GetActiveResource(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            if (oResourceInfo != null)
            {
                sUserName = oResourceInfo.Name;
            }
            // Reads the snapshot, not the current Comments property, so edits to Comments between
            // fetch and save are not written. An empty snapshot adds nothing.
            if (OriginalValues != null && OriginalValues["Comments"] != null && OriginalValues["Comments"].Value.ToString().Length > 0)
            {
                sbComments.Append(OriginalValues["Comments"].Value.ToString());
            }
            if (this.IsNew || this.Modified)
            {
                // The two line feeds are added only when earlier text exists, so the first entry
                // starts at the top. Example: history "X" with NewComment "Y" gives X, a blank
                // line, the timestamp, the user label line, then the 95841 label and Y.
                if (sbComments.Length > 0)
                {
                    sbComments.Append(Convert.ToChar(10));
                    sbComments.Append(Convert.ToChar(10));
                }

                // The timestamp uses the application's local clock in a fixed yyyy-MM-dd HH:mm:ss
                // format, so it can differ from the server-side UpdatedOn.
                sbComments.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + Convert.ToChar(10));
                sbComments.Append(oPageContentNameValueList.GetPageContentValue("95840") + " " + sUserName);
                if (!String.IsNullOrWhiteSpace(this.NewComment))
                {
                    sbComments.Append(Convert.ToChar(10) + oPageContentNameValueList.GetPageContentValue("95841") + " " + this.NewComment);
                }
            }

            // If the rate is neither new nor modified, the snapshot comes back unchanged.
            return sbComments.ToString();
        }

        /// <summary>
        /// Returns false and sets DateTime.MinValue when the text cannot be parsed. Null is treated
        /// as an empty string, which also fails. Parsing follows the current culture.
        /// </summary>
        private bool IsDate(string anyString, out DateTime resultDate)
        {
            bool result = true;
            if (anyString == null)
                anyString = "";
            try
            {
                resultDate = DateTime.Parse(anyString);
            }
            catch
            {
                resultDate = DateTime.MinValue;
                result = false;
            }
            return result;
        }
        #endregion

        #region SetupPropertyTracking

        /// <summary>
        /// Snapshot of stored values keyed by name. Only Comments is tracked, and GenerateComments
        /// looks it up by that exact key.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        public void SetupPropertyTracking()
        {
            // Replaces any earlier snapshot, so calling this again after changing Comments changes
            // the history that the next save builds on.
            OriginalValues = new MobileDictionary<string, IDataField>();

            // Null becomes an empty string so that GenerateComments can call ToString on the
            // stored value.
            DataField<string> dfComments = (ReadProperty(CommentsProperty) == null) ? new DataField<string>(string.Empty) : new DataField<string>(ReadProperty(CommentsProperty));


            OriginalValues.Add("Comments", dfComments);
        }

        #endregion
    }

}

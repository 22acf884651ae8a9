/*
 * Defines an editable child business object, built on CSLA, for one metric attached to a
 * portfolio. It holds two parallel sets of values: IPI-prefixed values saved to the IPIMetric
 * table and Pm-prefixed values saved to the PortfolioMetrics table, both keyed by the metric id.
 * Validation comes from rules registered after loading page-content text, plus four nested rule
 * classes for target type, weighting, threshold order and field combinations. A PropertyChanged
 * handler copies selected edits onto matching metrics of the portfolio's items. Many methods cast
 * Parent to PortfolioMetricEntityList and its Parent to PortfolioEntity, so the entity must sit in
 * that chain before it is saved or edited.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared.NameValueLists;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Rules.CommonRules;

namespace Albezo.BusinessServices.Portfolio
{
    /// <summary>
    /// Child entity whose values are read through registered CSLA properties, loaded without rules
    /// in Fetch and written with parameterized SQL inside the caller's transaction in the Child_
    /// methods below.
    /// </summary>
    [Serializable]
    public class PortfolioMetricEntity : CPBusinessBase<PortfolioMetricEntity>
    {
        #region properties

        /// <summary>
        /// Key of the metric: written as MetricId to both tables, used as the WHERE key for update
        /// and delete, and used by the change handler to find matching item metrics. Create paths
        /// load it with a new Guid or with the Guid passed to NewItem.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> IPIMetricProperty = RegisterProperty<IdentityField<Guid>>(p => p.IPIMetric);
        /// <summary>
        /// Gets or sets the metric id for this portfolio metric.
        /// </summary>
        public IdentityField<Guid> IPIMetric
        {
            get { return GetProperty(IPIMetricProperty); }
            set { SetProperty(IPIMetricProperty, value); }
        }

        /// <summary>
        /// The field is named with an Id suffix while the property is not. Its Id is passed to
        /// IPISTDMetricCommand.GetSTDMetricInfo on insert and update, and it is matched against the
        /// portfolio's MetricTemplates keys by the accessibility rule, which is attached to this
        /// property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> IPISTDMetricIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.IPISTDMetric);
        /// <summary>
        /// Gets or sets the standard metric for this portfolio metric.
        /// </summary>
        public IdentityField<Guid> IPISTDMetric
        {
            get { return GetProperty(IPISTDMetricIdProperty); }
            set { SetProperty(IPISTDMetricIdProperty, value); }
        }

        /// <summary>
        /// Loaded from a nullable TargetCustom column; the accessibility rule checks the IPI target
        /// fields only when this has a value and that value is true, so null and false skip those
        /// checks.
        /// </summary>
        public static readonly PropertyInfo<bool?> IPISTDTargetCustomProperty = RegisterProperty<bool?>(p => p.IPISTDTargetCustom);
        /// <summary>
        /// Gets or sets whether the standard metric uses a custom target.
        /// </summary>
        public bool? IPISTDTargetCustom
        {
            get { return GetProperty(IPISTDTargetCustomProperty); }
            set { SetProperty(IPISTDTargetCustomProperty, value); }
        }

        /// <summary>
        /// Loaded from the SDesc column; the IPIMetric insert writes the description returned by
        /// IPISTDMetricCommand instead of this value.
        /// </summary>
        public static readonly PropertyInfo<string> IPIDescriptionProperty = RegisterProperty<string>(p => p.IPIDescription);
        /// <summary>
        /// Gets or sets the description of this metric.
        /// </summary>
        public string IPIDescription
        {
            get { return GetProperty(IPIDescriptionProperty); }
            set { SetProperty(IPIDescriptionProperty, value); }
        }

        /// <summary>
        /// Written to both ThresholdOnTargetTypeId and ThresholdOnProblemTypeId. Its Id is looked
        /// up by ValidateIPIThresholdTargetTypeProperty, which derives SortOrder from it.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> IPIThresholdTargetTypeProperty = RegisterProperty<IdentityField<Guid>>(p => p.IPIThresholdTargetType);
        /// <summary>
        /// Gets or sets the threshold target type for this portfolio metric.
        /// </summary>
        public IdentityField<Guid> IPIThresholdTargetType
        {
            get { return GetProperty(IPIThresholdTargetTypeProperty); }
            set { SetProperty(IPIThresholdTargetTypeProperty, value); }
        }

        /// <summary>
        /// Identity field with a string Id, built from the Code and CodeName columns. The Id is
        /// compared with "D0", "PSB", "PCH" and "0" to decide which target dates are saved and
        /// whether the accessibility rule checks target fields.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> IPICategoryProperty = RegisterProperty<IdentityField<string>>(p => p.IPICategory);
        /// <summary>
        /// Gets or sets the category for this portfolio metric.
        /// </summary>
        public IdentityField<string> IPICategory
        {
            get { return GetProperty(IPICategoryProperty); }
            set { SetProperty(IPICategoryProperty, value); }
        }

        /// <summary>
        /// Allowed range is 0 to 100 inclusive, checked by both weighting rules. Saved as Weighting
        /// in PortfolioMetrics, while the IPIMetric insert always writes zero weighting.
        /// </summary>
        public static readonly PropertyInfo<decimal> PmWeightingProperty = RegisterProperty<decimal>(p => p.PmWeighting);
        /// <summary>
        /// Gets or sets the weighting for this portfolio metric.
        /// </summary>
        public decimal PmWeighting
        {
            get { return GetProperty(PmWeightingProperty); }
            set { SetProperty(PmWeightingProperty, value); }
        }

        /// <summary>
        /// Required by a Guid rule; loaded from UnitMetricId, but the insert writes the unit type
        /// returned by IPISTDMetricCommand rather than this value.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> MetricUnitProperty = RegisterProperty<IdentityField<Guid>>(p => p.MetricUnit);
        /// <summary>
        /// Gets or sets the unit for this portfolio metric.
        /// </summary>
        public IdentityField<Guid> MetricUnit
        {
            get { return GetProperty(MetricUnitProperty); }
            set { SetProperty(MetricUnitProperty, value); }
        }

        /// <summary>
        /// When the parent portfolio is not a roll-up portfolio, a true value here makes the
        /// accessibility rule report an error.
        /// </summary>
        public static readonly PropertyInfo<bool> LowerLevelThresholdsProperty = RegisterProperty<bool>(p => p.LowerLevelThresholds);
        /// <summary>
        /// Gets or sets the lower level thresholds flag for this portfolio metric.
        /// </summary>
        public bool LowerLevelThresholds
        {
            get { return GetProperty(LowerLevelThresholdsProperty); }
            set { SetProperty(LowerLevelThresholdsProperty, value); }
        }

        /// <summary>
        /// Saved as TargetValue in IPIMetric; must be zero when the standard metric uses a custom
        /// target, and is copied to new item metrics by the change handler.
        /// </summary>
        public static readonly PropertyInfo<decimal> IPITargetValueProperty = RegisterProperty<decimal>(p => p.IPITargetValue);
        /// <summary>
        /// Gets or sets the target value of the target date on which the metric will reach its target.
        /// </summary>
        public decimal IPITargetValue
        {
            get { return GetProperty(IPITargetValueProperty); }
            set { SetProperty(IPITargetValueProperty, value); }
        }

        /// <summary>
        /// Capped at TARGET_MAX by a MaxValueRule and saved as TargetValue in PortfolioMetrics.
        /// </summary>
        public static readonly PropertyInfo<decimal> PmTargetValueProperty = RegisterProperty<decimal>(p => p.PmTargetValue);
        /// <summary>
        /// Gets or sets the target value of the target date on which the metric will reach its target.
        /// </summary>
        public decimal PmTargetValue
        {
            get { return GetProperty(PmTargetValueProperty); }
            set { SetProperty(PmTargetValueProperty, value); }
        }

        /// <summary>
        /// Never saved directly: insert and update compute a nullable date from the category and
        /// keep this date only for the categories listed there.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> IPITargetDateProperty = RegisterProperty<SmartDate>(p => p.IPITargetDate);
        /// <summary>
        /// Gets or sets the target date on which the metric will reach its target.
        /// </summary>
        public SmartDate IPITargetDate
        {
            get { return GetProperty(IPITargetDateProperty); }
            set { SetProperty(IPITargetDateProperty, value); }
        }

        /// <summary>
        /// Required by a DateRequiredRule, but saved only for roll-up portfolios with category D0,
        /// PSB or PCH; every other case stores today's date.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> PmTargetDateProperty = RegisterProperty<SmartDate>(p => p.PmTargetDate);
        /// <summary>
        /// Gets or sets the target date on which the metric will reach its target.
        /// </summary>
        public SmartDate PmTargetDate
        {
            get { return GetProperty(PmTargetDateProperty); }
            set { SetProperty(PmTargetDateProperty, value); }
        }

        /// <summary>
        /// Saved as ThresholdOnTargetStart. Limited to THRESHOLD_MIN..THRESHOLD_MAX, and its order
        /// against IPIRed is checked through the Dependency rule.
        /// </summary>
        public static readonly PropertyInfo<decimal> IPIGreenProperty = RegisterProperty<decimal>(p => p.IPIGreen);
        /// <summary>
        /// Gets the start of the green threshold range for the metric.
        /// </summary>
        public decimal IPIGreen
        {
            get { return GetProperty<decimal>(IPIGreenProperty); }
            set { SetProperty(IPIGreenProperty, value); }
        }


        /// <summary>
        /// Saved as ThresholdProblemStart. The IPI threshold-order rule is attached here, so order
        /// errors for the IPI pair appear on this property.
        /// </summary>
        public static readonly PropertyInfo<decimal> IPIRedProperty = RegisterProperty<decimal>(p => p.IPIRed);
        /// <summary>
        /// Gets the start of the red threshold range for the metric.
        /// </summary>
        public decimal IPIRed
        {
            get { return GetProperty<decimal>(IPIRedProperty); }
            set { SetProperty(IPIRedProperty, value); }
        }

        /// <summary>
        /// Saved as IsThresholdAbsolute in IPIMetric and copied to new item metrics when it
        /// changes.
        /// </summary>
        public static readonly PropertyInfo<bool> IPIAbsoluteProperty = RegisterProperty<bool>(p => p.IPIAbsolute);
        /// <summary>
        /// Gets or sets whether to use an absolute value for the thresholds.  True to use as an absolute value.  False to use as a relative percentage.
        /// </summary>
        public bool IPIAbsolute
        {
            get { return GetProperty(IPIAbsoluteProperty); }
            set { SetProperty(IPIAbsoluteProperty, value); }
        }

        /// <summary>
        /// Saved as PortfolioThresholdGreen; its order against PmRed is checked through the
        /// Dependency rule.
        /// </summary>
        public static readonly PropertyInfo<decimal> PmGreenProperty = RegisterProperty<decimal>(p => p.PmGreen);
        /// <summary>
        /// Gets the start of the green threshold range for the metric.
        /// </summary>
        public decimal PmGreen
        {
            get { return GetProperty<decimal>(PmGreenProperty); }
            set { SetProperty(PmGreenProperty, value); }
        }


        /// <summary>
        /// Saved as PortfolioThresholdRed; the Pm threshold-order rule is attached here.
        /// </summary>
        public static readonly PropertyInfo<decimal> PmRedProperty = RegisterProperty<decimal>(p => p.PmRed);
        /// <summary>
        /// Gets the start of the red threshold range for the metric.
        /// </summary>
        public decimal PmRed
        {
            get { return GetProperty<decimal>(PmRedProperty); }
            set { SetProperty(PmRedProperty, value); }
        }

        /// <summary>
        /// Saved as IsThresholdAbsolute in PortfolioMetrics; nothing in this class copies it to
        /// item metrics.
        /// </summary>
        public static readonly PropertyInfo<bool> PmAbsoluteProperty = RegisterProperty<bool>(p => p.PmAbsolute);
        /// <summary>
        /// Gets or sets whether to use an absolute value for the portfolio thresholds.
        /// </summary>
        public bool PmAbsolute
        {
            get { return GetProperty(PmAbsoluteProperty); }
            set { SetProperty(PmAbsoluteProperty, value); }
        }

        /// <summary>
        /// Filled only by Fetch; inserts set the column with the database server's GetDate(), not
        /// from this value.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets or sets the date that this record was created.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// Replaced with the LoggedInUser value from the global context before each insert; that
        /// value's text must parse as a Guid, otherwise the Guid constructor throws and nothing is
        /// written.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets or sets the operator that created this record.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        /// <summary>
        /// Filled only by Fetch; saves set the column with the server's GetDate().
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// Gets or sets the date this record was last updated.
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// Replaced with the LoggedInUser Guid before every insert and update and written to both
        /// tables.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> UpdatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.UpdatedBy);
        /// <summary>
        /// Gets or sets the operator that last updated this record.
        /// </summary>
        public IdentityField<Guid> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        /// <summary>
        /// Set by the target-type rule's out value. The threshold-order rule reads it: 1 forbids
        /// red above green, 2 forbids red below green, and any other value skips both order checks.
        /// </summary>
        public static readonly PropertyInfo<int> SortOrderProperty = RegisterProperty<int>(p => p.SortOrder);
        /// <summary>
        /// No Child_ method writes this value to the database; it is loaded from the SortOrder
        /// column or derived by the target-type rule.
        /// </summary>
        public int SortOrder
        {
            get { return GetProperty<int>(SortOrderProperty); }
            set { SetProperty(SortOrderProperty, value); }
        }

        #endregion

        #region thresholds

        /// <summary>
        /// Lower and upper bounds given to ValidateDecimalValueRule for all four threshold
        /// properties.
        /// </summary>
        public const decimal THRESHOLD_MIN = -99999999999999999999999990m;
        public const decimal THRESHOLD_MAX = 99999999999999999999999990m;

        #endregion

        #region targets

        /// <summary>
        /// Upper bound for PmTargetValue; its string form is also passed as the argument of the
        /// rule's page-content message.
        /// </summary>
        public const decimal TARGET_MAX = 99999999999999999999999999.99m;

        #endregion

        #region internals

        /// <summary>
        /// Calls MarkDirty with true, which in CSLA flags the object as changed without raising a
        /// property-changed notification, so a later save runs Child_Update for an existing row.
        /// </summary>
        internal void ForceDirty()
        {
            MarkDirty(true);
        }

        /// <summary>
        /// Links the entity to its list. The rules, the change handler and the save methods all
        /// cast Parent to this list type and its Parent to PortfolioEntity.
        /// </summary>
        internal void SetParentList(PortfolioMetricEntityList parentList)
        {
            SetParent(parentList);
        }

        #endregion

        #region rules

        /// <summary>
        /// Base rules are added first; then the page content for the threshold messages is loaded
        /// in one command and handed to AddRules together with its metadata.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // These four keys are exactly those whose text AddRules reads for the four
            // ValidateDecimalValueRule messages.
            var keys = new MobileList<string> { "98829", "98830", "98831", "98832" };
            var brlc = BusinessRulesLoaderCommand.Execute(keys, "");
            // The metadata list is passed on but AddRules does not read it.
            AddRules(brlc.PageContent, brlc.MetaData);
        }

        /// <summary>
        /// Registers every entity-specific rule, but only when page content was loaded.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // With null page content no rule below is added, so required fields, ranges and
            // threshold order go unchecked.
            if (pc != null)
            {
                // The same message key and code are used for all four required Guid properties.
                BusinessRules.AddRule(new GuidRequiredRule(IPIMetricProperty, IPIMetricProperty.Name, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(IPISTDMetricIdProperty, IPISTDMetricIdProperty.Name, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(MetricUnitProperty, MetricUnitProperty.Name, "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(IPIThresholdTargetTypeProperty, IPIThresholdTargetTypeProperty.Name, "60055", -9));
                // The category identity has a string Id, so it needs the string form of the
                // required rule.
                BusinessRules.AddRule(new StringRequiredRule(IPICategoryProperty, IPICategoryProperty.Name));
                // Only PmTargetDate is required; IPITargetDate has no required rule.
                BusinessRules.AddRule(new DateRequiredRule(PmTargetDateProperty, PmTargetDateProperty.Name));
                // Message text comes from page content with TARGET_MAX as its argument; the rule
                // fails for any value above TARGET_MAX.
                BusinessRules.AddRule(new MaxValueRule<decimal>(PmTargetValueProperty, PmTargetValueProperty.Name, pc.GetPageContentValue("98701", new[] { TARGET_MAX.ToString() }), TARGET_MAX));
                // Each threshold gets the message text for its own key from the loaded page
                // content and the shared THRESHOLD_MIN/THRESHOLD_MAX bounds.
                BusinessRules.AddRule(new ValidateDecimalValueRule(IPIGreenProperty, pc.GetPageContentValue("98829"), THRESHOLD_MIN, THRESHOLD_MAX));
                BusinessRules.AddRule(new ValidateDecimalValueRule(IPIRedProperty, pc.GetPageContentValue("98830"), THRESHOLD_MIN, THRESHOLD_MAX));
                BusinessRules.AddRule(new ValidateDecimalValueRule(PmGreenProperty, pc.GetPageContentValue("98831"), THRESHOLD_MIN, THRESHOLD_MAX));
                BusinessRules.AddRule(new ValidateDecimalValueRule(PmRedProperty, pc.GetPageContentValue("98832"), THRESHOLD_MIN, THRESHOLD_MAX));
                // Runs when the target type changes: it looks the type up and writes its
                // SortOrder, which the threshold-order rules then use.
                BusinessRules.AddRule(new ValidateIPIThresholdTargetTypeProperty(IPIThresholdTargetTypeProperty, string.Empty, string.Empty, -1));
                // Both caption arguments are empty; the rule builds its messages from page content
                // itself.
                BusinessRules.AddRule(new PortfolioMetricWeightingRange(PmWeightingProperty, string.Empty, string.Empty, -1));
                // Attached to IPIRed only; the Dependency on the next line makes a change to
                // IPIGreen rerun it.
                BusinessRules.AddRule(new PortfolioThresholdRange(IPIRedProperty));
                // CSLA Dependency reruns the rules of IPIRed whenever IPIGreen changes, so both
                // sides of the pair are checked after either edit.
                BusinessRules.AddRule(new Dependency(IPIGreenProperty, IPIRedProperty));
                BusinessRules.AddRule(new PortfolioThresholdRange(PmRedProperty));
                BusinessRules.AddRule(new Dependency(PmGreenProperty, PmRedProperty));
                // Attached to IPISTDMetric with no arguments; its constructor chooses the property
                // itself.
                BusinessRules.AddRule(new PortfolioMetricFieldsAccessibility());
            }
        }

        /// <summary>
        /// Looks up the chosen threshold target type and copies its SortOrder onto the entity,
        /// declaring SortOrder and all four thresholds as affected properties.
        /// </summary>
        private class ValidateIPIThresholdTargetTypeProperty : CPBusinessRule
        {
            /// <summary>
            /// The base constructor always receives -1 as its error code, whatever apiErrorCode is
            /// passed.
            /// </summary>
            public ValidateIPIThresholdTargetTypeProperty(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, fieldCaption, fieldCaption2, -1)
            {
                // Only the primary property is an input; the affected properties are declared so
                // CSLA treats them as changed by this rule.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
                AffectedProperties.Add(SortOrderProperty);
                AffectedProperties.Add(IPIGreenProperty);
                AffectedProperties.Add(IPIRedProperty);
                AffectedProperties.Add(PmGreenProperty);
                AffectedProperties.Add(PmRedProperty);
            }

            /// <summary>
            /// Looks up the target type and either reports an error or sets SortOrder.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                // The command receives the Id of the current target type; an empty Id still goes
                // to the command.
                var result = IPITargetTypeCommand.Execute(((PortfolioMetricEntity)context.Target).IPIThresholdTargetType.Id);
                // A null result means the type could not be resolved; the error uses page-content
                // text and SortOrder keeps its previous value.
                if (result.ExecuteResult == null)
                {
                    var lcc = PageContentNameValueList.GetStrings("62592");
                    context.AddErrorResult(PrimaryProperty, lcc.GetItemByKey("62592").Value);
                    return;
                }
                // AddOutValue makes CSLA write SortOrder after the rule completes, which decides
                // how PortfolioThresholdRange compares red and green.
                context.AddOutValue(SortOrderProperty, result.ExecuteResult.SortOrder);
            }
        }

        /// <summary>
        /// Checks that PmWeighting lies between 0 and 100, then asks the owning portfolio to
        /// recheck the rules on its metrics collection.
        /// </summary>
        private class PortfolioMetricWeightingRange : CPBusinessRule
        {
            public PortfolioMetricWeightingRange(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, fieldCaption, fieldCaption2, -1)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// The weighting errors use page-content text. After them, the grandparent
            /// PortfolioEntity reruns its rules for MetricsProperty, so portfolio-level rules over
            /// the metrics list see the new weighting.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var obj = (PortfolioMetricEntity)context.Target;
                // Without a parent the rule does nothing, so a detached entity shows no weighting
                // error and triggers no portfolio recheck.
                if (obj.Parent == null)
                {
                    return;
                }
                string errorMessage;
                // Bounds are inclusive: 0 and 100 pass, -0.5 fails this check and 100.01 fails the
                // next.
                if (obj.PmWeighting < 0)
                {
                    errorMessage = PageContentNameValueList.GetStrings("94237").GetItemByKey("94237").Value;
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
                // Separate if rather than else-if, but a value cannot be both below 0 and above
                // 100, so at most one error is added.
                if (obj.PmWeighting > 100)
                {
                    errorMessage = PageContentNameValueList.GetStrings("94236").GetItemByKey("94236").Value;
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
                ((PortfolioEntity)((PortfolioMetricEntityList)obj.Parent).Parent).CheckRulesFromOutside(PortfolioEntity.MetricsProperty);
            }
        }

        /// <summary>
        /// Checks the order of a green/red threshold pair, using either the Pm pair or the IPI pair
        /// depending on the property it is attached to.
        /// </summary>
        private class PortfolioThresholdRange : CPBusinessRule
        {
            /// <summary>
            /// Fixed in the constructor from the primary property's name, so the same class serves
            /// both pairs.
            /// </summary>
            private bool _isPortfolioItem;
            public PortfolioThresholdRange(IPropertyInfo primaryProperty) : base(primaryProperty, string.Empty, string.Empty, -1)
            {
                // Relies on the property name: PmRed starts with "Pm" and selects the Pm pair,
                // IPIRed does not. Renaming either property would change which pair is checked.
                _isPortfolioItem = primaryProperty.Name.StartsWith("Pm");
            }

            protected override void Execute(IRuleContext context)
            {
                var errorMessage = string.Empty;
                // Each message key has a Pm and an IPI variant; the three keys chosen here select
                // the variant for the pair being checked.
                var greenKey = _isPortfolioItem ? "98828" : "98827";
                var redKey = _isPortfolioItem ? "98833" : "98834";
                var backwardsGreenKey = _isPortfolioItem ? "98835" : "98836";
                var obj = (PortfolioMetricEntity)context.Target;
                decimal greenValue, redValue;
                if (_isPortfolioItem)
                {
                    greenValue = obj.PmGreen;
                    redValue = obj.PmRed;
                }
                else
                {
                    greenValue = obj.IPIGreen;
                    redValue = obj.IPIRed;
                }
                // Equal values are always an error, whatever SortOrder is. Example: green 50 and
                // red 50 report only this error, because the two order checks below need a strict
                // inequality.
                if (greenValue == redValue)
                {
                    errorMessage = PageContentNameValueList.GetStrings("98828", "98827").GetItemByKey(greenKey).Value;
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
                // With SortOrder 1, red must not exceed green: green 80 with red 90 fails, green
                // 80 with red 70 passes.
                if (obj.SortOrder == 1 && redValue > greenValue)
                {
                    errorMessage = PageContentNameValueList.GetStrings("98833", "98834").GetItemByKey(redKey).Value;
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
                // With SortOrder 2 the order flips: green 80 with red 70 fails, green 80 with red
                // 90 passes.
                if (obj.SortOrder == 2 && redValue < greenValue)
                {
                    errorMessage = PageContentNameValueList.GetStrings("98835", "98836").GetItemByKey(backwardsGreenKey).Value;
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Checks combinations of fields against the parent portfolio and the matching
        /// standard-metric template; all its errors appear on IPISTDMetric.
        /// </summary>
        private class PortfolioMetricFieldsAccessibility : CPBusinessRule
        {
            /// <summary>
            /// The parameterless constructor fixes both the primary property and the single input
            /// to IPISTDMetric.
            /// </summary>
            public PortfolioMetricFieldsAccessibility() : base(IPISTDMetricIdProperty, string.Empty, string.Empty, -1)
            {
                InputProperties = new List<IPropertyInfo> { IPISTDMetricIdProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                // Every check below needs the portfolio, which is reached through the parent list.
                var obj = (PortfolioMetricEntity)context.Target;
                // A detached entity is not checked at all, including the weighting range at the
                // end.
                if(obj.Parent == null)
                {
                    return;
                }
                // Despite the name pc, this is the owning PortfolioEntity.
                var pc = (PortfolioEntity)((PortfolioMetricEntityList)obj.Parent).Parent;
                var logicContentCacheString = PageContentNameValueList.GetStrings("62593", "62595", "94237", "94236");
                // Lower-level thresholds are allowed only on roll-up portfolios.
                if (!pc.RollUpPortfolio && obj.LowerLevelThresholds)
                {
                    context.AddErrorResult(PrimaryProperty, logicContentCacheString.GetItemByKey("62593").Value);
                }
                // Matches the template whose key equals the standard metric id; if none matches,
                // the error below is added and the custom-target checks are skipped.
                var tempMetric = pc.MetricTemplates.FirstOrDefault(item => item.Key.Equals(obj.IPISTDMetric.Id));
                MetricTemplateNameValueList.Result stdMetric = null;
                if(tempMetric == null)
                {
                    // This message is a fixed English string, not page content.
                    context.AddErrorResult(PrimaryProperty, "Could not find a matching IPIStdMetricExt record.");
                } 
                else
                {
                    stdMetric = tempMetric.Value;
                }
                // Custom-target checks apply only when a template was found, the portfolio is not
                // a roll-up portfolio and the category Id is exactly "0".
                if (stdMetric != null && !pc.RollUpPortfolio && obj.IPICategory.Id.Equals("0"))
                {
                    if (obj.IPISTDTargetCustom.HasValue)
                    {
                        // When the standard metric uses a custom target, the IPI target date must
                        // be empty and the IPI target value zero; each violation adds its own
                        // error.
                        if (obj.IPISTDTargetCustom.Value)
                        {
                            if (obj.IPITargetDate.ToNullableDate().HasValue)
                            {
                                context.AddErrorResult(PrimaryProperty, logicContentCacheString.GetPageContentValue("62595", IPITargetDateProperty.Name, IPITargetDateProperty.Name));
                            }
                            if (!obj.IPITargetValue.Equals(0))
                            {
                                context.AddErrorResult(PrimaryProperty, logicContentCacheString.GetPageContentValue("62595", IPITargetValueProperty.Name, IPITargetValueProperty.Name));
                            }
                            // A nonzero PmTargetValue is reported only when the template's Code is
                            // "0" and its TargetCustom is true; the message is built with the same
                            // arguments as the IPI target-value check.
                            if (!obj.PmTargetValue.Equals(0) && stdMetric.Code.Equals("0"))
                            {
                                if (stdMetric.TargetCustom.HasValue)
                                {
                                    if (stdMetric.TargetCustom.Value)
                                    {
                                        context.AddErrorResult(PrimaryProperty, logicContentCacheString.GetPageContentValue("62595", IPITargetValueProperty.Name, IPITargetValueProperty.Name));
                                    }
                                }
                            }
                        }
                    }
                }
                // The same inclusive 0..100 weighting checks as PortfolioMetricWeightingRange, so
                // weighting errors also appear on IPISTDMetric.
                if (obj.PmWeighting < 0)
                {
                    context.AddErrorResult(PrimaryProperty, logicContentCacheString.GetItemByKey("94237").Value);
                }
                if (obj.PmWeighting > 100)
                {
                    context.AddErrorResult(PrimaryProperty, logicContentCacheString.GetItemByKey("94236").Value);
                }
            }
        }
        #endregion

        #region event handlers

        /// <summary>
        /// Copies a changed value from this entity to the metric with the same id in every item of
        /// the parent portfolio, skipping item metrics where the paired field is already touched
        /// and, for most fields, item metrics that are not new.
        /// </summary>
        private void PortfolioMetricEntity_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Pipe-delimited pairs: each entity property name is followed by the name of the
            // matching property on an item metric. The leading and trailing pipes let every name
            // be found as a whole delimited token.
            const string FIELDS = "|IPIMetric|MetricId|PmWeighting|Weighting|IPIGreen|ThresholdOnTargetStart|IPIRed|ThresholdOnProblemStart|IPIAbsolute|IsThresholdAbsolute|IPITargetDate|TargetDate|IPITargetValue|TargetValue|";
            var fieldName = e.PropertyName;
            var field = "|" + fieldName + "|";
            // An empty name, used for a change to all properties, and any name not in the list end
            // the handler. Wrapping the name in pipes prevents partial matches, so "Red" alone
            // does not match "|IPIRed|".
            if (fieldName.Length == 0 || FIELDS.IndexOf(field) == -1)
            {
                return;
            }

            var portfolioMetric = (PortfolioMetricEntity)sender;
            // A detached entity has no portfolio to propagate to.
            if (portfolioMetric.Parent == null)
            {
                return;
            }

            var portfolio = (PortfolioEntity)((PortfolioMetricEntityList)portfolioMetric.Parent).Parent;
            // Nothing to update when the portfolio has no items.
            if (portfolio.Items.Count == 0)
            {
                return;
            }
            // Takes the token that follows the matched name. Example: for "|IPIGreen|" the start
            // is just past its closing pipe, and the substring runs to the next pipe, giving
            // "ThresholdOnTargetStart".
            var filteredFields = FIELDS.Substring(FIELDS.IndexOf(field) + field.Length, FIELDS.IndexOf("|", FIELDS.IndexOf(field) + field.Length) - FIELDS.IndexOf(field) - field.Length);

            //update all portfolio items with the same metric id
            for (var i = 0; i < portfolio.Items.Count; i++)
            {
                // Only the first metric of each item whose MetricId equals this entity's IPIMetric
                // id is updated.
                var itemMetric = portfolio.Items[i].Metrics.FirstOrDefault(item => item.MetricId.Equals(portfolioMetric.IPIMetric.Id));
                // An item metric whose paired property IsPropertyTouched reports as touched keeps
                // its own value.
                if (itemMetric != null && !itemMetric.IsPropertyTouched(filteredFields))
                {

                    // Names in FIELDS without a case here, such as the item-side names, pass
                    // through the switch without any change.
                    switch (fieldName)
                    {
                        // Metric id and weighting are copied to every matching item metric, new or
                        // existing.
                        case "IPIMetric":
                            itemMetric.MetricId = portfolioMetric.IPIMetric.Id;
                            break;
                        case "PmWeighting":
                            itemMetric.Weighting = portfolioMetric.PmWeighting;
                            break;
                        // Thresholds, the absolute flag and the target date are copied only to new
                        // item metrics; continue moves on to the next item.
                        case "IPIGreen":
                            if (!itemMetric.IsNew)
                            {
                                continue;
                            }
                            itemMetric.ThresholdOnTargetStart = portfolioMetric.IPIGreen;
                            break;
                        case "IPIRed":
                            if (!itemMetric.IsNew)
                            {
                                continue;
                            }

                            itemMetric.ThresholdOnProblemStart = portfolioMetric.IPIRed;
                            break;
                        case "IPIAbsolute":
                            if (!itemMetric.IsNew)
                            {
                                continue;
                            }

                            itemMetric.IsThresholdAbsolute = portfolioMetric.IPIAbsolute;
                            break;
                        case "IPITargetDate":
                            if (!itemMetric.IsNew)
                            {
                                continue;
                            }

                            itemMetric.TargetDate = portfolioMetric.IPITargetDate;
                            break;
                        // The target value also goes only to new item metrics, tested with an if
                        // instead of continue but with the same effect.
                        case "IPITargetValue":
                            if (itemMetric.IsNew)
                            {
                                itemMetric.TargetValue = portfolioMetric.IPITargetValue;
                            }
                            break;
                    }
                }
            }
        }

        #endregion

        #region constructors

        /// <summary>
        /// Every instance built through this constructor is subscribed to its own PropertyChanged
        /// event, which drives the propagation handler above.
        /// </summary>
        public PortfolioMetricEntity()
        {
            // A CSLA setting that turns off the IEditableObject begin/cancel/end edit handling
            // used by data binding for this object.
            DisableIEditableObject = true;
            PropertyChanged += PortfolioMetricEntity_PropertyChanged;
        }

        #endregion

        #region factory methods

        /// <summary>
        /// Creates a child through the data portal, which runs
        /// Child_Create(SingleCriteria&lt;Guid&gt;) and uses the given Guid as the metric id.
        /// </summary>
        public static PortfolioMetricEntity NewItem(Guid ipiMetricId)
        {
            return DataPortal.CreateChild<PortfolioMetricEntity>(new SingleCriteria<Guid>(ipiMetricId));
        }

        /// <summary>
        /// Runs the parameterless Child_Create, which gives the entity a new random metric id.
        /// </summary>
        public static PortfolioMetricEntity NewItem()
        {
            return DataPortal.CreateChild<PortfolioMetricEntity>();
        }

        /// <summary>
        /// Runs Child_Fetch with the reader, which must already be on the row to load.
        /// </summary>
        internal static PortfolioMetricEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<PortfolioMetricEntity>(reader);
        }

        #endregion

        #region private members

        /// <summary>
        /// Has no body; every create and fetch path calls it.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #endregion

        #region data access

        /// <summary>
        /// Creates the entity already attached to the list passed in the criteria, with a new
        /// metric id, then runs all rules.
        /// </summary>
        protected void Child_Create(SingleCriteria<PortfolioMetricEntity, PortfolioMetricEntityList> criteria)
        {
            // Setting the parent first lets the parent-dependent rules run during the CheckRules
            // call below instead of returning early.
            SetParent(criteria.Value);
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(IPIMetricProperty, new IdentityField<Guid>(Guid.NewGuid()));
            // Running every rule at creation makes required fields that are still empty show as
            // broken from the start.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Like the other creation paths, but the metric id is the Guid supplied by the caller;
        /// without a parent, the weighting and accessibility rules return without checking.
        /// </summary>
        protected void Child_Create(SingleCriteria<Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(IPIMetricProperty, new IdentityField<Guid>(criteria.Value));
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// The data portal's default child create: new random metric id, no parent, then all rules.
        /// </summary>
        protected override void Child_Create()
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(IPIMetricProperty, new IdentityField<Guid>(Guid.NewGuid()));
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads one row through Fetch after the identity fields and lists are initialized.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            var portfolioMetrics = (PortfolioMetricEntityList)Parent;
            InitializeLists();
            Fetch(reader);
        }

        /// <summary>
        /// Copies one reader row into the properties with LoadProperty, which in CSLA sets values
        /// without running rules or raising change notifications, so the propagation handler does
        /// not fire while loading.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            // Identity fields take an id column and a display-name column; audit users also take
            // an alternate-name column.
            LoadProperty(IPIMetricProperty, reader.GetIdentityField("MetricId", "SName"));
            LoadProperty(IPISTDMetricIdProperty, reader.GetIdentityField("STDMetricId", "STDMetricName"));
            LoadProperty(PmWeightingProperty, reader.GetDecimal("Weighting"));
            LoadProperty(IPITargetDateProperty, reader.GetSmartDate("STargetDate"));
            LoadProperty(PmTargetDateProperty, reader.GetSmartDate("MTargetDate"));
            LoadProperty(IPITargetValueProperty, reader.GetDecimal("STargetValue"));
            LoadProperty(PmTargetValueProperty, reader.GetDecimal("MTargetValue"));
            LoadProperty(MetricUnitProperty, reader.GetIdentityField("UnitMetricId", "UName"));
            LoadProperty(IPIDescriptionProperty, reader.GetString("SDesc"));
            LoadProperty(IPIThresholdTargetTypeProperty, reader.GetIdentityField("ThresholdOnTargetTypeId", "TName"));
            // The category is built from two string columns, giving an Id such as "D0" or "0" that
            // the rules and save logic compare against.
            LoadProperty(IPICategoryProperty, new IdentityField<string>(reader.GetString("Code"), reader.GetString("CodeName")));
            LoadProperty(IPIGreenProperty, reader.GetDecimal("ThresholdOnTargetStart"));
            LoadProperty(IPIRedProperty, reader.GetDecimal("ThresholdProblemStart"));
            LoadProperty(PmGreenProperty, reader.GetDecimal("PortfolioThresholdGreen"));
            LoadProperty(PmRedProperty, reader.GetDecimal("PortfolioThresholdRed"));
            LoadProperty(IPISTDTargetCustomProperty, reader.GetNullableBoolean("TargetCustom"));
            LoadProperty(LowerLevelThresholdsProperty, reader.GetBoolean("LowerLevelThresholds"));
            LoadProperty(IPIAbsoluteProperty, reader.GetBoolean("SIsThresholdAbsolute"));
            LoadProperty(PmAbsoluteProperty, reader.GetBoolean("MIsThresholdAbsolute"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(SortOrderProperty, reader.GetInt32("SortOrder"));
        }

        /// <summary>
        /// Inserts one row into IPIMetric and one into PortfolioMetrics within the caller's
        /// transaction. Values come partly from this entity and partly from the standard-metric
        /// info, and the target dates depend on the category and the portfolio type.
        /// </summary>
        protected void Child_Insert(System.Data.Common.DbTransaction tx)
        {
            // Both audit users become the current user; the server sets the audit dates itself.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // The standard-metric info supplies type, name, description, frequency, team,
            // category, unit, target type and flag columns for the IPIMetric row.
            var ipiCmd = IPISTDMetricCommand.GetSTDMetricInfo(ReadProperty(IPISTDMetricIdProperty).Id);

            // Requires the entity to sit in a list owned by a PortfolioEntity; the portfolio
            // supplies PortfolioId and PortfolioCategoryId.
            var portfolio = (PortfolioEntity)((PortfolioMetricEntityList)Parent).Parent;

            var db = CPUtilities.CreateDatabase();
            var sqlBuilder = new System.Text.StringBuilder(512);

            DateTime? ipiTargetDate;
            DateTime pmTargetDate;
            var categoryId = ReadProperty(IPICategoryProperty).Id;
            // Roll-up portfolios keep the entity's own target dates only for categories D0, PSB
            // and PCH, compared case-insensitively.
            if (portfolio.RollUpPortfolio)
            {
                // Example: category "psb" keeps IPITargetDate, while category "0" stores null.
                ipiTargetDate = categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) ||
                                categoryId.Equals("PSB", StringComparison.OrdinalIgnoreCase) ||
                                categoryId.Equals("PCH", StringComparison.OrdinalIgnoreCase) ?
                                ReadProperty(IPITargetDateProperty).Date : (DateTime?)null;
                // Other categories store today's date in PortfolioMetrics instead of PmTargetDate.
                pmTargetDate = categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) ||
                               categoryId.Equals("PSB", StringComparison.OrdinalIgnoreCase) ||
                               categoryId.Equals("PCH", StringComparison.OrdinalIgnoreCase) ?
                               ReadProperty(PmTargetDateProperty).Date : DateTime.Now.Date;
            }
            else
            {
                // Traced case by case, this yields IPITargetDate when the category is D0 and null
                // for any other category, whichever way STDMetricExtId is set; for example, "0"
                // with a nonempty STDMetricExtId takes the first branch and gives null.
                ipiTargetDate = (categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) || categoryId.Equals("0", StringComparison.OrdinalIgnoreCase)) &&
                                ipiCmd.STDMetricExtId.HasValue && !ipiCmd.STDMetricExtId.Value.Equals(Guid.Empty) ?
                                (categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) ? ReadProperty(IPITargetDateProperty).Date : (DateTime?)null) :
                                (categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) && (!ipiCmd.STDMetricExtId.HasValue || ipiCmd.STDMetricExtId.Value.Equals(Guid.Empty)) ?
                                ReadProperty(IPITargetDateProperty).Date : (DateTime?)null);
                // Non-roll-up portfolios always store today's date as the PortfolioMetrics target
                // date.
                pmTargetDate = DateTime.Now.Date;
            }

            // Column list and value list must stay in the same order; CreatedOn and UpdatedOn take
            // GetDate() instead of parameters.
            sqlBuilder.AppendLine("INSERT INTO [IPIMetric] (");
            sqlBuilder.AppendLine("         MetricId");
            sqlBuilder.AppendLine("        ,MetricTypeId");
            sqlBuilder.AppendLine("        ,Name");
            sqlBuilder.AppendLine("        ,Description");
            sqlBuilder.AppendLine("        ,STDMetricId");
            sqlBuilder.AppendLine("        ,FreqTypeId");
            sqlBuilder.AppendLine("        ,TeamMetric");
            sqlBuilder.AppendLine("        ,TeamMetricCalcTypeId");
            sqlBuilder.AppendLine("        ,CategoryTypeId");
            sqlBuilder.AppendLine("        ,MetricUnitTypeId");
            sqlBuilder.AppendLine("        ,TargetValue");
            sqlBuilder.AppendLine("        ,TargetTypeId");
            sqlBuilder.AppendLine("        ,ThresholdOnTargetTypeId");
            sqlBuilder.AppendLine("        ,ThresholdOnTargetStart");
            sqlBuilder.AppendLine("        ,ThresholdOnTargetEnd");
            sqlBuilder.AppendLine("        ,ThresholdOnProblemTypeId");
            sqlBuilder.AppendLine("        ,ThresholdProblemStart");
            sqlBuilder.AppendLine("        ,ThresholdProblemEnd");
            sqlBuilder.AppendLine("        ,CreatedBy");
            sqlBuilder.AppendLine("        ,UpdatedBy");
            sqlBuilder.AppendLine("        ,CreatedOn");
            sqlBuilder.AppendLine("        ,UpdatedOn");
            sqlBuilder.AppendLine("        ,SysDef");
            sqlBuilder.AppendLine("        ,Active");
            sqlBuilder.AppendLine("        ,AssignmentScope");
            sqlBuilder.AppendLine("        ,Weighting");
            sqlBuilder.AppendLine("        ,refId");
            sqlBuilder.AppendLine("        ,TargetDate");
            sqlBuilder.AppendLine("        ,LowerLevelThresholds");
            sqlBuilder.AppendLine("        ,IsThresholdAbsolute");
            sqlBuilder.AppendLine(") VALUES (");
            sqlBuilder.AppendLine("         @MetricId");
            sqlBuilder.AppendLine("        ,@MetricTypeId");
            sqlBuilder.AppendLine("        ,@Name");
            sqlBuilder.AppendLine("        ,@Description");
            sqlBuilder.AppendLine("        ,@STDMetricId");
            sqlBuilder.AppendLine("        ,@FreqTypeId");
            sqlBuilder.AppendLine("        ,@TeamMetric");
            sqlBuilder.AppendLine("        ,@TeamMetricCalcTypeId");
            sqlBuilder.AppendLine("        ,@CategoryTypeId");
            sqlBuilder.AppendLine("        ,@MetricUnitTypeId");
            sqlBuilder.AppendLine("        ,@TargetValue");
            sqlBuilder.AppendLine("        ,@TargetTypeId");
            sqlBuilder.AppendLine("        ,@ThresholdOnTargetTypeId");
            sqlBuilder.AppendLine("        ,@ThresholdOnTargetStart");
            sqlBuilder.AppendLine("        ,@ThresholdOnTargetEnd");
            sqlBuilder.AppendLine("        ,@ThresholdOnProblemTypeId");
            sqlBuilder.AppendLine("        ,@ThresholdProblemStart");
            sqlBuilder.AppendLine("        ,@ThresholdProblemEnd");
            sqlBuilder.AppendLine("        ,@CreatedBy");
            sqlBuilder.AppendLine("        ,@UpdatedBy");
            sqlBuilder.AppendLine("        ,GetDate()");
            sqlBuilder.AppendLine("        ,GetDate()");
            sqlBuilder.AppendLine("        ,@SysDef");
            sqlBuilder.AppendLine("        ,@Active");
            sqlBuilder.AppendLine("        ,@AssignmentScope");
            sqlBuilder.AppendLine("        ,@Weighting");
            sqlBuilder.AppendLine("        ,@refId");
            sqlBuilder.AppendLine("        ,@TargetDate");
            sqlBuilder.AppendLine("        ,@LowerLevelThresholds");
            sqlBuilder.AppendLine("        ,@IsThresholdAbsolute");
            sqlBuilder.AppendLine(")");

            // Each command is bound to the caller's connection and transaction, so both inserts
            // commit or roll back with the rest of the save.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, ReadProperty(IPIMetricProperty).DBValue);
                db.AddInParameter(cmd, "@MetricTypeId", System.Data.DbType.Guid, ipiCmd.MetricTypeId);
                db.AddInParameter(cmd, "@Name", System.Data.DbType.String, ipiCmd.Name);
                db.AddInParameter(cmd, "@Description", System.Data.DbType.String, ipiCmd.Description);
                db.AddInParameter(cmd, "@STDMetricId", System.Data.DbType.Guid, ReadProperty(IPISTDMetricIdProperty).DBValue);
                db.AddInParameter(cmd, "@FreqTypeId", System.Data.DbType.Guid, ipiCmd.FreqTypeId);
                db.AddInParameter(cmd, "@TeamMetric", System.Data.DbType.Boolean, ipiCmd.TeamMetric);
                db.AddInParameter(cmd, "@TeamMetricCalcTypeId", System.Data.DbType.Guid, ipiCmd.TeamMetricCalcTypeId);
                db.AddInParameter(cmd, "@CategoryTypeId", System.Data.DbType.Guid, ipiCmd.CategoryTypeId);
                db.AddInParameter(cmd, "@MetricUnitTypeId", System.Data.DbType.Guid, ipiCmd.MetricUnitTypeId);
                db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, ReadProperty(IPITargetValueProperty));
                db.AddInParameter(cmd, "@TargetTypeId", System.Data.DbType.Guid, ipiCmd.TargetTypeId);
                db.AddInParameter(cmd, "@ThresholdOnTargetTypeId", System.Data.DbType.Guid, ReadProperty(IPIThresholdTargetTypeProperty).DBValue);
                db.AddInParameter(cmd, "@ThresholdOnTargetStart", System.Data.DbType.Decimal, ReadProperty(IPIGreenProperty));
                // End values of both threshold ranges are always written as zero; only the start
                // values come from the entity.
                db.AddInParameter(cmd, "@ThresholdOnTargetEnd", System.Data.DbType.Decimal, decimal.Zero);
                db.AddInParameter(cmd, "@ThresholdOnProblemTypeId", System.Data.DbType.Guid, ReadProperty(IPIThresholdTargetTypeProperty).DBValue);
                db.AddInParameter(cmd, "@ThresholdProblemStart", System.Data.DbType.Decimal, ReadProperty(IPIRedProperty));
                db.AddInParameter(cmd, "@ThresholdProblemEnd", System.Data.DbType.Decimal, decimal.Zero);
                db.AddInParameter(cmd, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cmd, "@SysDef", System.Data.DbType.Boolean, ipiCmd.SysDef);
                db.AddInParameter(cmd, "@Active", System.Data.DbType.Boolean, ipiCmd.Active);
                // AssignmentScope and Weighting are constants in the IPIMetric row; the real
                // weighting goes to PortfolioMetrics.
                db.AddInParameter(cmd, "@AssignmentScope", System.Data.DbType.Boolean, false);
                db.AddInParameter(cmd, "@Weighting", System.Data.DbType.Decimal, decimal.Zero);
                // refId links the IPIMetric row to the owning portfolio.
                db.AddInParameter(cmd, "@refId", System.Data.DbType.Guid, portfolio.PortfolioId);
                // Null when the category rules above give no date.
                db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, ipiTargetDate);
                db.AddInParameter(cmd, "@LowerLevelThresholds", System.Data.DbType.Boolean, ReadProperty(LowerLevelThresholdsProperty));
                db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, ReadProperty(IPIAbsoluteProperty));
                cmd.ExecuteNonQuery();
            }

            // The builder is reused for the second statement, so it must be cleared first.
            sqlBuilder.Clear();
            sqlBuilder.AppendLine("INSERT INTO  [PortfolioMetrics] (");
            sqlBuilder.AppendLine("             PortfolioId ");
            sqlBuilder.AppendLine("            ,PortfolioCategoryId ");
            sqlBuilder.AppendLine("            ,MetricId ");
            sqlBuilder.AppendLine("            ,Weighting ");
            sqlBuilder.AppendLine("            ,TargetDate ");
            sqlBuilder.AppendLine("            ,TargetValue ");
            sqlBuilder.AppendLine("            ,CreatedOn ");
            sqlBuilder.AppendLine("            ,UpdatedOn ");
            sqlBuilder.AppendLine("            ,CreatedBy ");
            sqlBuilder.AppendLine("            ,UpdatedBy ");
            sqlBuilder.AppendLine("            ,PortfolioThresholdGreen ");
            sqlBuilder.AppendLine("            ,PortfolioThresholdRed ");
            sqlBuilder.AppendLine("            ,IsThresholdAbsolute ");
            sqlBuilder.AppendLine(") VALUES (");
            sqlBuilder.AppendLine("             @PortfolioId ");
            sqlBuilder.AppendLine("            ,@PortfolioCategoryId ");
            sqlBuilder.AppendLine("            ,@MetricId ");
            sqlBuilder.AppendLine("            ,@Weighting ");
            sqlBuilder.AppendLine("            ,@TargetDate ");
            sqlBuilder.AppendLine("            ,@TargetValue ");
            sqlBuilder.AppendLine("            ,GetDate() ");
            sqlBuilder.AppendLine("            ,GetDate() ");
            sqlBuilder.AppendLine("            ,@CreatedBy ");
            sqlBuilder.AppendLine("            ,@UpdatedBy ");
            sqlBuilder.AppendLine("            ,@PortfolioThresholdGreen ");
            sqlBuilder.AppendLine("            ,@PortfolioThresholdRed ");
            sqlBuilder.AppendLine("            ,@IsThresholdAbsolute ");
            sqlBuilder.AppendLine(")");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioId", System.Data.DbType.Guid, portfolio.PortfolioId);
                // The portfolio's category Guid is stored on each metric row.
                db.AddInParameter(cmd, "@PortfolioCategoryId", System.Data.DbType.Guid, portfolio.PortfolioCategoryId.Id);
                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, ReadProperty(IPIMetricProperty).DBValue);
                db.AddInParameter(cmd, "@Weighting", System.Data.DbType.Decimal, ReadProperty(PmWeightingProperty));
                db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, pmTargetDate);
                db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, ReadProperty(PmTargetValueProperty));
                db.AddInParameter(cmd, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cmd, "@PortfolioThresholdGreen", System.Data.DbType.Decimal, ReadProperty(PmGreenProperty));
                db.AddInParameter(cmd, "@PortfolioThresholdRed", System.Data.DbType.Decimal, ReadProperty(PmRedProperty));
                db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, ReadProperty(PmAbsoluteProperty));
                cmd.ExecuteNonQuery();
            }
            // Passes the transaction on to any child objects the field manager holds, after both
            // rows are written.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates the IPIMetric and PortfolioMetrics rows for this metric id, recomputing the
        /// target dates the same way as Child_Insert.
        /// </summary>
        protected void Child_Update(System.Data.Common.DbTransaction tx)
        {
            var portfolio = (PortfolioEntity)((PortfolioMetricEntityList)Parent).Parent;
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // Needed here only for STDMetricExtId, which enters the target-date expression.
            var ipiCmd = IPISTDMetricCommand.GetSTDMetricInfo(ReadProperty(IPISTDMetricIdProperty).Id);

            var portfolioEntity = (PortfolioEntity)((PortfolioMetricEntityList)Parent).Parent;

            var db = CPUtilities.CreateDatabase();
            var sqlBuilder = new System.Text.StringBuilder(512);

            DateTime? ipiTargetDate;
            DateTime pmTargetDate;
            var categoryId = ReadProperty(IPICategoryProperty).Id;
            // Same category and roll-up logic as the insert, so a saved row gets the same dates
            // whether it is new or existing.
            if (portfolioEntity.RollUpPortfolio)
            {
                ipiTargetDate = categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) ||
                                categoryId.Equals("PSB", StringComparison.OrdinalIgnoreCase) ||
                                categoryId.Equals("PCH", StringComparison.OrdinalIgnoreCase) ?
                                ReadProperty(IPITargetDateProperty).Date : (DateTime?)null;
                pmTargetDate = categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) ||
                               categoryId.Equals("PSB", StringComparison.OrdinalIgnoreCase) ||
                               categoryId.Equals("PCH", StringComparison.OrdinalIgnoreCase) ?
                               ReadProperty(PmTargetDateProperty).Date : DateTime.Now.Date;
            }
            else
            {
                // As in the insert, this reduces to IPITargetDate for category D0 and null for
                // every other category.
                ipiTargetDate = (categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) || categoryId.Equals("0", StringComparison.OrdinalIgnoreCase)) &&
                                ipiCmd.STDMetricExtId.HasValue && !ipiCmd.STDMetricExtId.Value.Equals(Guid.Empty) ?
                                (categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) ? ReadProperty(IPITargetDateProperty).Date : (DateTime?)null) :
                                (categoryId.Equals("D0", StringComparison.OrdinalIgnoreCase) && (!ipiCmd.STDMetricExtId.HasValue || ipiCmd.STDMetricExtId.Value.Equals(Guid.Empty)) ?
                                ReadProperty(IPITargetDateProperty).Date : (DateTime?)null);
                pmTargetDate = DateTime.Now.Date;
            }

            sqlBuilder.Clear();
            // Only thresholds, target, audit and flag columns change; name, type and the other
            // standard-metric columns keep their inserted values.
            sqlBuilder.AppendLine("UPDATE   [IPIMetric] SET ");
            sqlBuilder.AppendLine("         ThresholdOnTargetTypeId = @ThresholdOnTargetTypeId ");
            sqlBuilder.AppendLine("         ,ThresholdOnProblemTypeId = @ThresholdOnProblemTypeId ");
            sqlBuilder.AppendLine("         ,ThresholdOnTargetStart = @ThresholdOnTargetStart ");
            sqlBuilder.AppendLine("         ,ThresholdProblemStart = @ThresholdOnProblemStart ");
            sqlBuilder.AppendLine("         ,updatedOn = GetDate() ");
            sqlBuilder.AppendLine("         ,updatedBy = @UpdatedBy ");
            sqlBuilder.AppendLine("         ,TargetDate = @TargetDate ");
            sqlBuilder.AppendLine("         ,TargetValue = @TargetValue ");
            sqlBuilder.AppendLine("         ,LowerLevelThresholds = @LowerLevelThresholds ");
            sqlBuilder.AppendLine("         ,IsThresholdAbsolute = @IsThresholdAbsolute ");
            // Matches a single metric by its Guid.
            sqlBuilder.AppendLine("WHERE MetricId = @MetricId");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, ReadProperty(IPIMetricProperty).DBValue);
                db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, ReadProperty(IPITargetValueProperty));
                db.AddInParameter(cmd, "@ThresholdOnTargetTypeId", System.Data.DbType.Guid, ReadProperty(IPIThresholdTargetTypeProperty).DBValue);
                db.AddInParameter(cmd, "@ThresholdOnTargetStart", System.Data.DbType.Decimal, ReadProperty(IPIGreenProperty));
                db.AddInParameter(cmd, "@ThresholdOnProblemTypeId", System.Data.DbType.Guid, ReadProperty(IPIThresholdTargetTypeProperty).DBValue);
                db.AddInParameter(cmd, "@ThresholdOnProblemStart", System.Data.DbType.Decimal, ReadProperty(IPIRedProperty));
                db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, ipiTargetDate);
                db.AddInParameter(cmd, "@LowerLevelThresholds", System.Data.DbType.Boolean, ReadProperty(LowerLevelThresholdsProperty));
                db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, ReadProperty(IPIAbsoluteProperty));
                cmd.ExecuteNonQuery();
            }

            sqlBuilder.Clear();
            // Updates every PortfolioMetrics row with this metric id, including its category,
            // weighting, target date and value, thresholds and absolute flag.
            sqlBuilder.AppendLine("UPDATE PortfolioMetrics SET ");
            sqlBuilder.AppendLine("       PortfolioCategoryId = @PortfolioCategoryId ");
            sqlBuilder.AppendLine("       ,Weighting = @Weighting ");
            sqlBuilder.AppendLine("       ,TargetDate = @TargetDate ");
            sqlBuilder.AppendLine("       ,TargetValue = @TargetValue ");
            sqlBuilder.AppendLine("       ,PortfolioThresholdGreen = @PortfolioThresholdGreen ");
            sqlBuilder.AppendLine("       ,PortfolioThresholdRed = @PortfolioThresholdRed ");
            sqlBuilder.AppendLine("       ,IsThresholdAbsolute = @IsThresholdAbsolute ");
            sqlBuilder.AppendLine("       ,updatedOn = GetDate() ");
            sqlBuilder.AppendLine("       ,updatedBy = @UpdatedBy ");
            // The key is the metric id alone; the portfolio id is not part of the condition.
            sqlBuilder.AppendLine("WHERE metricId = @MetricId");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@PortfolioCategoryId", System.Data.DbType.Guid, portfolio.PortfolioCategoryId.Id);
                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, ReadProperty(IPIMetricProperty).DBValue);
                db.AddInParameter(cmd, "@Weighting", System.Data.DbType.Decimal, ReadProperty(PmWeightingProperty));
                db.AddInParameter(cmd, "@TargetDate", System.Data.DbType.DateTime, pmTargetDate);
                db.AddInParameter(cmd, "@TargetValue", System.Data.DbType.Decimal, ReadProperty(PmTargetValueProperty));
                db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(cmd, "@PortfolioThresholdGreen", System.Data.DbType.Decimal, ReadProperty(PmGreenProperty));
                db.AddInParameter(cmd, "@PortfolioThresholdRed", System.Data.DbType.Decimal, ReadProperty(PmRedProperty));
                db.AddInParameter(cmd, "@IsThresholdAbsolute", System.Data.DbType.Boolean, ReadProperty(PmAbsoluteProperty));
                cmd.ExecuteNonQuery();
            }

            // Gives child objects the same transaction after this entity's rows are updated.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Removes the metric in two steps in the caller's transaction: it flags the IPIMetric row
        /// as deleted and removes its PortfolioMetrics rows.
        /// </summary>
        protected void Child_DeleteSelf(System.Data.Common.DbTransaction tx)
        {
            var db = CPUtilities.CreateDatabase();
            var sqlBuilder = new System.Text.StringBuilder(512);

            // The IPIMetric row stays in the table with its Deleted flag set to 1.
            sqlBuilder.AppendLine("UPDATE  [IPIMetric] ");
            sqlBuilder.AppendLine("SET     Deleted = 1 ");
            sqlBuilder.AppendLine("WHERE   MetricId = @MetricId");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, ReadProperty(IPIMetricProperty).DBValue);
                cmd.ExecuteNonQuery();
            }

            sqlBuilder.Clear();
            // PortfolioMetrics rows for this metric id are physically deleted.
            sqlBuilder.Append("DELETE  [PortfolioMetrics] ");
            sqlBuilder.Append("WHERE   MetricId = @MetricId ");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sqlBuilder.ToString()))
            {
                cmd.Connection = tx.Connection;
                cmd.Transaction = tx;
                db.AddInParameter(cmd, "@MetricId", System.Data.DbType.Guid, ReadProperty(IPIMetricProperty).DBValue);
                cmd.ExecuteNonQuery();
            }
        }

        #endregion
    }
}

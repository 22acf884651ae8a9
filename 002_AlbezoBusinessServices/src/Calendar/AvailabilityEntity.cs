/*
 * Represents one resource availability record from the ResourceAvailability table: a date range,
 * optional start and end times, and flags for full day, flexible, weekend and non-working day. It
 * follows the CSLA business-object pattern. Static factory methods go through DataPortal to
 * DataPortal_Create, _Fetch, _Insert, _Update and _Delete. Validation rules are built once from
 * page-content captions in AddBusinessRules and re-run across related properties by
 * PropertyHasChanged. Updates and deletes that touch scheduling fields are published as demand
 * changes, and the record can be locked and unlocked under the "CAL" lock type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;
using System.Text;
using System.Transactions;
using System.Web;

using Albezo.BusinessServices;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Shared;

using Csla;
using Csla.Core;
using Csla.Rules;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Calendar
{
    /// <summary>
    /// Implements the AvailabilityEntity object. 
    /// </summary>
    [Serializable]
    public class AvailabilityEntity : 
        CPBusinessBase<AvailabilityEntity>,
        IChangeTracking,
        IPropertyTracking,
        IRecordLock
    {
        #region Business Property Declaration

        /// <summary>
        /// GetProperty Method: Gets the value of the ResourceId property.
        /// Set Method: Sets the value of the ResourceId property.
        /// </summary>

        public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(p => p.ResourceId);

        /// <summary>
        /// Identifies the resource the availability belongs to. Insert stores it, and Update uses
        /// it only together with AvailabilityId to find the row. It also feeds
        /// PlanningInDays.GetConversionToDay on every save.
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
        /// GetProperty Method: Gets the value of the AvailabilityId property.
        /// Set Method: Sets the value of the AvailabilityId property.
        /// </summary>
        
        public static readonly PropertyInfo<Guid> AvailabilityIdProperty = RegisterProperty<Guid>(p => p.AvailabilityId);
        /// <summary>
        /// Primary key of the record. DataPortal_Create loads it from the factory criteria, and
        /// Fetch, Update, Delete and the record-lock calls all locate the row by this value.
        /// </summary>
        public Guid AvailabilityId
        {
            get
            {
                return GetProperty(AvailabilityIdProperty);
            }
            set
            {
                SetProperty(AvailabilityIdProperty, value);
            }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);

        /// <summary>
        /// Free-text label, required by a StringRequiredRule. AquireLock also passes it to the lock
        /// record as the item description.
        /// </summary>
        public string Description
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
        /// GetProperty Method: Gets the value of the iLocked property.
        /// Set Method: Sets the value of the iLocked property.
        /// </summary>

        public static readonly PropertyInfo<byte> iLockedProperty = RegisterProperty<byte>(p => p.iLocked);

        /// <summary>
        /// Filled by Fetch from the table's Locked column through the "Locked as iLocked" alias in
        /// the SELECT. Insert and Update do not write it back.
        /// </summary>
        public byte iLocked
        {
            get
            {
                return GetProperty(iLockedProperty);
            }
            set
            {
                SetProperty(iLockedProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the ResourceAvailabilityDate property.
        /// Set Method: Sets the value of the ResourceAvailabilityDate property.
        /// </summary>

        public static readonly PropertyInfo<SmartDate> ResourceAvailabilityDateProperty = RegisterProperty<SmartDate>(p => p.ResourceAvailabilityDate);
        /// <summary>
        /// Start date of the availability range. ValidateDateCompareRule treats it as the start,
        /// and SetupChangeTracking stores it under the key "StartDate".
        /// </summary>
        public SmartDate ResourceAvailabilityDate
        {
            get
            {
                return GetProperty(ResourceAvailabilityDateProperty);
            }
            set
            {
                SetProperty(ResourceAvailabilityDateProperty, value);
            }
        }
        public static readonly PropertyInfo<Boolean> AvailableProperty = RegisterProperty<Boolean>(p => p.Available);
        /// <summary>
        /// Loaded, inserted, updated and cloned as a plain flag. No validation rule reads it.
        /// </summary>
        public Boolean Available
        {
            get
            {
                return GetProperty(AvailableProperty);
            }
            set
            {
                SetProperty(AvailableProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the FullDay property.
        /// Set Method: Sets the value of the FullDay property.
        /// </summary>

        public static readonly PropertyInfo<Boolean> FullDayProperty = RegisterProperty<Boolean>(p => p.FullDay);
        /// <summary>
        /// When false, the StartTime and EndTime rules apply and a time range is required. When
        /// true, ValidateNonWorkingDayRule allows NonWorkingDay to be set, unless Flexible is also
        /// set.
        /// </summary>
        public Boolean FullDay
        {
            get
            {
                return GetProperty(FullDayProperty);
            }
            set
            {
                SetProperty(FullDayProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the StartTime property.
        /// Set Method: Sets the value of the StartTime property.
        /// </summary>

        public static readonly PropertyInfo<SmartDate> StartTimeProperty = RegisterProperty<SmartDate>(p => p.StartTime);

        /// <summary>
        /// Only its time of day matters to ValidateTimeCompareRule, and it is required when FullDay
        /// is false. It is stored as DBNull when empty, because Insert and Update pass its DBValue.
        /// </summary>
        public SmartDate StartTime
        {
            get
            {
                return GetProperty(StartTimeProperty);
            }
            set
            {
                SetProperty(StartTimeProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the EndTime property.
        /// Set Method: Sets the value of the EndTime property.
        /// </summary>

        public static readonly PropertyInfo<SmartDate> EndTimeProperty = RegisterProperty<SmartDate>(p => p.EndTime);

        /// <summary>
        /// End time of a part-day entry. It must be strictly later in the day than StartTime when
        /// both are set and FullDay is false.
        /// </summary>
        public SmartDate EndTime
        {
            get
            {
                return GetProperty(EndTimeProperty);
            }
            set
            {
                SetProperty(EndTimeProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the Flexible property.
        /// Set Method: Sets the value of the Flexible property.
        /// </summary>

        public static readonly PropertyInfo<Boolean> FlexibleProperty = RegisterProperty<Boolean>(p => p.Flexible);

        /// <summary>
        /// When true, NonWorkingDay may not be 1, whatever FullDay is (see
        /// ValidateNonWorkingDayRule).
        /// </summary>
        public bool Flexible
        {
            get
            {
                return GetProperty(FlexibleProperty);
            }
            set
            {
                SetProperty(FlexibleProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the Comments property.
        /// Set Method: Sets the value of the Comments property.
        /// </summary>

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);

        /// <summary>
        /// Optional remarks. Saved and cloned as given, with no validation.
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
        /// GetProperty Method: Gets the value of the CreatedOn property.
        /// Set Method: Sets the value of the CreatedOn property.
        /// </summary>

        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Fetch loads it from the table. Insert writes GetDate() on the server instead of this
        /// value, so a newly inserted object keeps its in-memory value until it is fetched again.
        /// </summary>
        public SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
            set
            {
                SetProperty(CreatedOnProperty, value);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the CreatedBy property.
        /// </summary>

        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Read-only to callers. It is set only through LoadProperty, from the logged-in user on
        /// insert and from the joined Resources row on fetch.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get
            {
                return GetProperty(CreatedByProperty);
            }
        }

        /// <summary>
        /// GetProperty Method: Gets the value of the UpdatedOn property.
        /// Set Method: Sets the value of the UpdatedOn property.
        /// </summary>

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// The database sets it with GetDate() on insert and update. CloneNew copies the in-memory
        /// value to the new object.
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
        /// GetProperty Method: Gets the value of the UpdatedBy property.
        /// </summary>

        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        /// <summary>
        /// Nullable identity. Fetch fills it from a LEFT OUTER JOIN, so the name parts may be
        /// missing. Insert and Update set it to the logged-in user before writing.
        /// </summary>
        public IdentityField<Guid?> UpdatedBy
        {
            get
            {
                return GetProperty(UpdatedByProperty);
            }
        }

        #region additional

        public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(p => p.EndDate);
        /// <summary>
        /// Last date of the availability range. It is required, and it may not fall on an earlier
        /// calendar day than ResourceAvailabilityDate.
        /// </summary>
        public SmartDate EndDate
        {
            get
            {
                return GetProperty(EndDateProperty);
            }
            set
            {
                SetProperty(EndDateProperty, value);
            }
        }
        public static readonly PropertyInfo<Boolean> WeekendOnProperty = RegisterProperty<Boolean>(p => p.WeekendOn);
        /// <summary>
        /// ValidateWeekendOnRule rejects clearing this while NonWorkingDay is 1. Changing it
        /// re-checks the NonWorkingDay rules.
        /// </summary>
        public Boolean WeekendOn
        {
            get
            {
                return GetProperty(WeekendOnProperty);
            }
            set
            {
                SetProperty(WeekendOnProperty, value);
            }
        }
        public static readonly PropertyInfo<String> ReferenceProperty = RegisterProperty<String>(p => p.Reference);
        /// <summary>
        /// One-letter code for the kind of linked item. The fetch query maps 'P', 'E' and 'O' to
        /// the Project, Engagement and Opportunity tables and gives an empty name for anything
        /// else. It is sent as AnsiString.
        /// </summary>
        public string Reference
        {
            get
            {
                return GetProperty(ReferenceProperty);
            }
            set
            {
                SetProperty(ReferenceProperty, value);
            }
        }
        public static readonly PropertyInfo<Guid> ReferenceIdProperty = RegisterProperty<Guid>(p => p.ReferenceId);
        /// <summary>
        /// Key of the linked item in the table chosen by Reference. Together with Reference,
        /// ReferenceNameCommand uses it to resolve ReferenceName during Fetch.
        /// </summary>
        public Guid ReferenceId
        {
            get
            {
                return GetProperty(ReferenceIdProperty);
            }
            set
            {
                SetProperty(ReferenceIdProperty, value);
            }
        }

        public static readonly PropertyInfo<string> ReferenceNameProperty = RegisterProperty<string>(p => p.ReferenceName);

        /// <summary>
        /// Gets or sets the name of the referenced item.
        /// </summary>
        /// <value>
        /// The name of the referenced item.
        /// </value>
        public string ReferenceName
        {
            get
            {
                return GetProperty(ReferenceNameProperty);
            }
            set
            {
                SetProperty(ReferenceNameProperty, value);
            }
        }
        public static readonly PropertyInfo<byte> LockedProperty = RegisterProperty<byte>(p => p.Locked);
        /// <summary>
        /// Not loaded by Fetch and not written by Insert or Update. The database's Locked column is
        /// read into iLocked instead.
        /// </summary>
        public byte Locked
        {
            get
            {
                return GetProperty(LockedProperty);
            }
            set
            {
                SetProperty(LockedProperty, value);
            }
        }

        #region Planning

        /// <summary>
        /// Not part of any SQL in this class. It is carried only in memory and copied by CloneNew.
        /// </summary>
        public static readonly PropertyInfo<bool> ResPlanningUpdatedProperty = RegisterProperty<bool>(p => p.ResPlanningUpdated);
        /// <summary>
        /// Gets or sets a value indicating whether [respl updated].
        /// </summary>
        /// <value>
        /// <c>true</c> if [respl updated]; otherwise, <c>false</c>.
        /// </value>
        public bool ResPlanningUpdated
        {
            get
            {
                return GetProperty(ResPlanningUpdatedProperty);
            }
            set
            {
                SetProperty(ResPlanningUpdatedProperty, value);
            }
        }

        #endregion

        public static readonly PropertyInfo<Guid?> MultidaysIDProperty = RegisterProperty<Guid?>(c => c.MultidaysID);
        /// <summary>
        /// Nullable, so a record that is not part of a multi-day group holds null. It is read with
        /// GetNullableGuid and written as a Guid parameter.
        /// </summary>
        public Guid? MultidaysID
        {
            get
            {
                return GetProperty(MultidaysIDProperty);
            }
            set
            {
                SetProperty(MultidaysIDProperty, value);
            }
        }

        public static readonly PropertyInfo<byte> NonWorkingDayProperty = RegisterProperty<byte>(c => c.NonWorkingDay);
        /// <summary>
        /// Byte flag. The rules treat the value 1 as set: it is rejected when FullDay is false or
        /// Flexible is true, and it requires WeekendOn to be true.
        /// </summary>
        public byte NonWorkingDay
        {
            get
            {
                return GetProperty(NonWorkingDayProperty);
            }
            set
            {
                SetProperty(NonWorkingDayProperty, value);
            }
        }

        /// <summary>
        /// Computed on every insert and update from PlanningInDays.GetConversionToDay for the
        /// current ResourceId, and then saved. Any value a caller sets is overwritten at save time,
        /// and Fetch does not load it.
        /// </summary>
        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(c => c.ConversionToDay);

        /// <summary>
        /// Gets or sets the conversion to day.
        /// </summary>
        /// <value>
        /// The conversion to day.
        /// </value>
        public decimal ConversionToDay
        {
            get
            {
                return GetProperty(ConversionToDayProperty);
            }
            set
            {
                SetProperty(ConversionToDayProperty, value);
            }
        }
        #endregion

        #region Child Lists

        #endregion

        #endregion

        #region Child Tables

        #endregion

        #region Validation Rules

        /// <summary>
        /// Add the object rules here
        /// </summary>
        /// 
        protected override void AddBusinessRules()
        {
            // Keeps the base class rules before adding this entity's own, so inherited rules still
            // run.
            base.AddBusinessRules();

            // Page-content keys whose captions and metadata are loaded in one batch. AddRules and
            // the custom rules later read captions by some of these keys, so a key used for a
            // message must be in this list or in the rule's own lookup.
            var propertyResourceIdList = new MobileList<string>();
            propertyResourceIdList.Add("65040");
            propertyResourceIdList.Add("65041");
            propertyResourceIdList.Add("96154");
            propertyResourceIdList.Add("62786");
            propertyResourceIdList.Add("62787");
            propertyResourceIdList.Add("65228");
            propertyResourceIdList.Add("62041");
            propertyResourceIdList.Add("60568");
            propertyResourceIdList.Add("65003");
            propertyResourceIdList.Add("65004");
            propertyResourceIdList.Add("65005");
            propertyResourceIdList.Add("65006");
            propertyResourceIdList.Add("65008");
            propertyResourceIdList.Add("65009");
            propertyResourceIdList.Add("65010");
            propertyResourceIdList.Add("65011");
            propertyResourceIdList.Add("65007");
            propertyResourceIdList.Add("65009");
            propertyResourceIdList.Add("65010");
            propertyResourceIdList.Add("65012");
            propertyResourceIdList.Add("65013");
            propertyResourceIdList.Add("75101");
            propertyResourceIdList.Add("73098");
            propertyResourceIdList.Add("65014");
            propertyResourceIdList.Add("65015");
            propertyResourceIdList.Add("65015");
            propertyResourceIdList.Add("93528");
            propertyResourceIdList.Add("65135");
            propertyResourceIdList.Add("65018");
            propertyResourceIdList.Add("92775");
            propertyResourceIdList.Add("92776");
            propertyResourceIdList.Add("93527");
            propertyResourceIdList.Add("75075");
            propertyResourceIdList.Add("65021");
            propertyResourceIdList.Add("62468");
            propertyResourceIdList.Add("65021");
            propertyResourceIdList.Add("62469");
            propertyResourceIdList.Add("65028");
            propertyResourceIdList.Add("65029");
            propertyResourceIdList.Add("70336");
            propertyResourceIdList.Add("73708");
            propertyResourceIdList.Add("70450");
            propertyResourceIdList.Add("76165");
            propertyResourceIdList.Add("75075");
            propertyResourceIdList.Add("65045");
            propertyResourceIdList.Add("65060");
            propertyResourceIdList.Add("92137");
            propertyResourceIdList.Add("90806");
            propertyResourceIdList.Add("62019");
            propertyResourceIdList.Add("74102");
            propertyResourceIdList.Add("63225");
            propertyResourceIdList.Add("98494");
            propertyResourceIdList.Add("90898");
            propertyResourceIdList.Add("79153");
            propertyResourceIdList.Add("93350");
            propertyResourceIdList.Add("99038");
            propertyResourceIdList.Add("99988");
            propertyResourceIdList.Add("91601");
            propertyResourceIdList.Add("70936");
            propertyResourceIdList.Add("65129");
            propertyResourceIdList.Add("65038");
            propertyResourceIdList.Add("65039");
            propertyResourceIdList.Add("65008");
            propertyResourceIdList.Add("65009");
            propertyResourceIdList.Add("65010");
            propertyResourceIdList.Add("65055");
            propertyResourceIdList.Add("75101");
            propertyResourceIdList.Add("70107");
            propertyResourceIdList.Add("73098");
            propertyResourceIdList.Add("65014");
            propertyResourceIdList.Add("65015");
            propertyResourceIdList.Add("65015");
            propertyResourceIdList.Add("75000");
            propertyResourceIdList.Add("65045");
            propertyResourceIdList.Add("93528");
            propertyResourceIdList.Add("65047");
            propertyResourceIdList.Add("65048");
            propertyResourceIdList.Add("65052");
            propertyResourceIdList.Add("70450");
            propertyResourceIdList.Add("76165");
            propertyResourceIdList.Add("65035");
            propertyResourceIdList.Add("65028");
            propertyResourceIdList.Add("65029");
            propertyResourceIdList.Add("65053");
            propertyResourceIdList.Add("62019");
            propertyResourceIdList.Add("93527");
            propertyResourceIdList.Add("65060");
            propertyResourceIdList.Add("70336");
            propertyResourceIdList.Add("73708");
            propertyResourceIdList.Add("63225");
            propertyResourceIdList.Add("63590");
            propertyResourceIdList.Add("90898");
            propertyResourceIdList.Add("65022");
            propertyResourceIdList.Add("65021");
            propertyResourceIdList.Add("90806");
            propertyResourceIdList.Add("79153");
            propertyResourceIdList.Add("93350");
            propertyResourceIdList.Add("96138");
            propertyResourceIdList.Add("96139");
            propertyResourceIdList.Add("96154");
            propertyResourceIdList.Add("98494");
            propertyResourceIdList.Add("99988");
            propertyResourceIdList.Add("70937");
            propertyResourceIdList.Add("70093");
            propertyResourceIdList.Add("97691");
            propertyResourceIdList.Add("97694");

            // One call fetches the page content and metadata for all keys above. The page content
            // it returns decides whether any rules are added at all.
            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(propertyResourceIdList, string.Empty);

            // The metadata argument is passed through, but the shown body of AddRules reads only
            // the page content.
            this.AddRules(command.PageContent, command.MetaData);
        }

        /// <summary>
        /// Adds the rules.
        /// </summary>
        /// <param name="pc">The pc.</param>
        private void AddRules(PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            // If the page content could not be loaded, no rules are registered, and the object
            // then validates as always valid.
            if (pc != null)
            {
                // The ID rules use page-content captions prefixed with "X-", a shared message key
                // and API error code -9. The remaining rules take their captions from the
                // preloaded keys.
                BusinessRules.AddRule(new GuidRequiredRule(ResourceIdProperty, pc.GetPageContentValue("X-ResourceId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(AvailabilityIdProperty, pc.GetPageContentValue("X-AvailabilityId"), "60055", -9));
                // Required-field rules. Captions come from the preloaded page content, so the
                // error text matches the screen labels.
                BusinessRules.AddRule(new StringRequiredRule(DescriptionProperty, pc.GetPageContentValue("60568")));
                BusinessRules.AddRule(new DateRequiredRule(ResourceAvailabilityDateProperty, pc.GetPageContentValue("65228")));
                BusinessRules.AddRule(new DateRequiredRule(EndDateProperty, pc.GetPageContentValue("62041")));
                // The date comparison is attached to both the start and end date, so a bad range
                // marks both fields. PropertyHasChanged re-checks the other date when either one
                // changes.
                BusinessRules.AddRule(new ValidateDateCompareRule(ResourceAvailabilityDateProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateDateCompareRule(EndDateProperty, string.Empty, string.Empty, -9));
                // The start-time and end-time required rules are also attached to FullDay, so
                // unticking FullDay shows the error on FullDay itself as well as on the empty time
                // field.
                BusinessRules.AddRule(new ValidateStartTimeRequiredRule(FullDayProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateStartTimeRequiredRule(StartTimeProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateEndTimeRequiredRule(FullDayProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateEndTimeRequiredRule(EndTimeProperty, string.Empty, string.Empty, -9));
                // The third registration is on EndDateProperty rather than EndTimeProperty, so a
                // bad time order is reported on FullDay, StartTime and EndDate.
                BusinessRules.AddRule(new ValidateTimeCompareRule(FullDayProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateTimeCompareRule(StartTimeProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateTimeCompareRule(EndDateProperty, string.Empty, string.Empty, -9));
                // Registered on all three properties that ValidateNonWorkingDayRule reads, so the
                // conflict appears on whichever field the user changed.
                BusinessRules.AddRule(new ValidateNonWorkingDayRule(FullDayProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateNonWorkingDayRule(FlexibleProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateNonWorkingDayRule(NonWorkingDayProperty, string.Empty, string.Empty, -9));
                // WeekendOn and NonWorkingDay both carry the weekend rule. The matching cases in
                // PropertyHasChanged keep each side's result current.
                BusinessRules.AddRule(new ValidateWeekendOnRule(NonWorkingDayProperty, string.Empty, string.Empty, -9));
                BusinessRules.AddRule(new ValidateWeekendOnRule(WeekendOnProperty, string.Empty, string.Empty, -9));
            }
        }

        /// <summary>
        /// Rechecks the rules of the properties that depend on the changed property.
        /// </summary>
        /// <param name="property">The changed property.</param>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // The base call runs the rules of the changed property itself. The switch then re-runs
            // rules on the properties whose result depends on it.
            base.PropertyHasChanged(property);

            // Matches on property name strings. Renaming a property means updating its case here,
            // or its dependent fields will keep stale error results.
            switch (property.Name)
            {
                // Start and end dates validate each other. Without these two cases, fixing one
                // date would leave the old range error on the other.
                case "ResourceAvailabilityDate":
                    BusinessRules.CheckRules(EndDateProperty);
                    break;
                case "EndDate":
                    BusinessRules.CheckRules(ResourceAvailabilityDateProperty);
                    break;
                // FullDay controls whether times are required and whether NonWorkingDay is
                // allowed, so all four dependent fields are re-checked.
                case "FullDay":
                    BusinessRules.CheckRules(StartTimeProperty);
                    BusinessRules.CheckRules(EndTimeProperty);
                    BusinessRules.CheckRules(FlexibleProperty);
                    BusinessRules.CheckRules(NonWorkingDayProperty);
                    break;
                // A new start time can resolve or create the required-time and time-order errors
                // held on FullDay and EndTime.
                case "StartTime":
                    BusinessRules.CheckRules(FullDayProperty);
                    BusinessRules.CheckRules(EndTimeProperty);
                    break;
                case "EndTime":
                    BusinessRules.CheckRules(StartTimeProperty);
                    BusinessRules.CheckRules(FullDayProperty);
                    break;
                // Flexible is one of the two conditions in ValidateNonWorkingDayRule, so the rule
                // results on FullDay and NonWorkingDay are refreshed.
                case "Flexible":
                    BusinessRules.CheckRules(FullDayProperty);
                    BusinessRules.CheckRules(NonWorkingDayProperty);
                    break;
                // NonWorkingDay is read by both the non-working-day rule and the weekend rule, so
                // FullDay, Flexible and WeekendOn are all refreshed.
                case "NonWorkingDay":
                    BusinessRules.CheckRules(FullDayProperty);
                    BusinessRules.CheckRules(FlexibleProperty);
                    BusinessRules.CheckRules(WeekendOnProperty);
                    break;
                // Only the weekend rule reads WeekendOn, so only NonWorkingDay needs re-checking.
                case "WeekendOn":
                    BusinessRules.CheckRules(NonWorkingDayProperty);
                    break;
            }
        }

        #region Custom Rules

        /// <summary>
        /// Checks that EndDate is on or after ResourceAvailabilityDate. Only the date part counts:
        /// a start on the 10th at 15:00 and an end on the 10th at 08:00 passes, while an end on the
        /// 9th fails.
        /// </summary>
        private class ValidateDateCompareRule : CPBusinessRule
        {

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateDateCompareRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateDateCompareRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                // Only the primary property is declared as input. The other date is read straight
                // from the target, so the re-check for the other field comes from
                // PropertyHasChanged, not from the rule engine.
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Executes the specified validate destination date rule.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                // Casting is valid because these rules are only added to AvailabilityEntity.
                AvailabilityEntity target = (AvailabilityEntity)context.Target;

                // An empty date on either side skips the comparison. A missing date is left to the
                // DateRequiredRule, so the user sees one error, not two.
                if (!target.ResourceAvailabilityDate.IsEmpty)
                {
                    if (!target.EndDate.IsEmpty)
                    {
                        // the end date may not be earlier than the start date.
                        if (target.EndDate.Date.Date < target.ResourceAvailabilityDate.Date.Date)
                        {
                            // The message template and the start-date caption are looked up
                            // separately. The caption is passed into the template lookup so the
                            // message can name the start-date field.
                            PageContentNameValueList pcs = PageContentNameValueList.GetStrings("65021");
                            PageContentNameValueList startDateCaption = PageContentNameValueList.GetStrings("62786");
                            var errorMessage = pcs.GetPageContentValue("65021", startDateCaption.GetPageContentValue("62786"));
                            context.AddErrorResult(this.PrimaryProperty, errorMessage);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Requires a start time for part-day entries. With FullDay true, an empty StartTime is
        /// accepted.
        /// </summary>
        private class ValidateStartTimeRequiredRule : CPBusinessRule
        {

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateStartTimeRequiredRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateStartTimeRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                AvailabilityEntity target = (AvailabilityEntity)context.Target;

                // Full-day entries skip the time check entirely, so StartTime may stay empty.
                if (!target.FullDay)
                {
                    if (target.StartTime.IsEmpty)
                    {
                        // Uses the same message key as the end-time rule, but with the start
                        // caption, so both rules share one message text with a different field
                        // name.
                        PageContentNameValueList pcs = PageContentNameValueList.GetStrings("64002");
                        PageContentNameValueList startDateCaption = PageContentNameValueList.GetStrings("62786");
                        var errorMessage = pcs.GetPageContentValue("64002", startDateCaption.GetPageContentValue("62786"));
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }

        /// <summary>
        /// Mirror of the start-time rule for EndTime. It fires only when FullDay is false and
        /// EndTime is empty.
        /// </summary>
        private class ValidateEndTimeRequiredRule : CPBusinessRule
        {

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateEndTimeRequiredRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateEndTimeRequiredRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                AvailabilityEntity target = (AvailabilityEntity)context.Target;

                if (!target.FullDay)
                {
                    if (target.EndTime.IsEmpty)
                    {
                        // Same template as the start-time rule, filled with the end-date caption,
                        // so the messages differ only in the field they name.
                        PageContentNameValueList pcs = PageContentNameValueList.GetStrings("64002");
                        PageContentNameValueList endDateCaption = PageContentNameValueList.GetStrings("62787");
                        var errorMessage = pcs.GetPageContentValue("64002", endDateCaption.GetPageContentValue("62787"));
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }

        /// <summary>
        /// Checks that a part-day entry ends after it starts. It compares only the time of day and
        /// ignores the date parts of the two SmartDate values.
        /// </summary>
        private class ValidateTimeCompareRule : CPBusinessRule
        {

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateTimeCompareRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateTimeCompareRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                AvailabilityEntity target = (AvailabilityEntity)context.Target;

                // Full-day entries skip the time comparison, and either time being empty also
                // skips it. Those cases are reported by the required-time rules.
                if (!target.FullDay)
                {
                    if (!target.StartTime.IsEmpty)
                    {
                        // TimeSpan.Compare returns 1, 0 or -1, and the error fires on 0 or 1. A
                        // start of 09:00 with an end of 09:00 gives 0 and fails, 10:00 to 09:30
                        // gives 1 and fails, and 09:00 to 17:00 gives -1 and passes.
                        if (!target.EndTime.IsEmpty)
                        {
                            // the end time needs to be after the start time.
                            if (TimeSpan.Compare(target.StartTime.Date.TimeOfDay, target.EndTime.Date.TimeOfDay) >= 0)
                            {
                                // The message has no field argument, unlike the date and
                                // required-time messages.
                                PageContentNameValueList pcs = PageContentNameValueList.GetStrings("65008");
                                var errorMessage = pcs.GetPageContentValue("65008");
                                context.AddErrorResult(this.PrimaryProperty, errorMessage);
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Rejects NonWorkingDay = 1 unless the entry is full day and not flexible. For example,
        /// FullDay true and Flexible false allows it, while FullDay true and Flexible true rejects
        /// it.
        /// </summary>
        private class ValidateNonWorkingDayRule : CPBusinessRule
        {

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateNonWorkingDayRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateNonWorkingDayRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                AvailabilityEntity target = (AvailabilityEntity)context.Target;

                // The condition is the negation of "full day and not flexible", so either a
                // part-day entry or a flexible one blocks the flag.
                if (!target.FullDay || target.Flexible)
                {
                    if (target.NonWorkingDay == 1)
                    {
                        // Fixed text rather than page content, so this message is not translated
                        // through the page-content lists.
                        var errorMessage = "x-NonWorkingDay can not be selected when Flexible is selected or not full day appoitment";
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }


        /// <summary>
        /// Couples WeekendOn to NonWorkingDay: NonWorkingDay = 1 requires WeekendOn to be true.
        /// WeekendOn true, or NonWorkingDay other than 1, passes.
        /// </summary>
        private class ValidateWeekendOnRule : CPBusinessRule
        {

            /// <summary>
            /// Initializes a new instance of the <see cref="ValidateWeekendOnRule"/> class.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            public ValidateWeekendOnRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, string.Empty, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                AvailabilityEntity target = (AvailabilityEntity)context.Target;

                // The error appears only with both WeekendOn false and NonWorkingDay equal to 1.
                // Other values of NonWorkingDay never trigger it.
                if (!target.WeekendOn)
                {
                    if (target.NonWorkingDay == 1)
                    {
                        // Fixed text, like the non-working-day message, so it bypasses the
                        // page-content lookup.
                        var errorMessage = "x-WeekendOn can not be unselected when Non Working day is checked";
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
            }
        }
        #endregion

        #endregion

        #region Factory Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="AvailabilityEntity"/> class.
        /// </summary>
        public AvailabilityEntity()
        {
            // Switches off the IEditableObject behaviour of the CSLA base class, so data binding
            // does not start and cancel edits on this object through that interface.
            this.DisableIEditableObject = true;
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="AvailabilityEntity"/> object.
        /// </summary>
        public static AvailabilityEntity NewAvailability()
        {
            // Generates a fresh ID and passes it as the criteria, so DataPortal_Create stores it
            // as AvailabilityId.
            return DataPortal.Create<AvailabilityEntity>(new SingleCriteria<AvailabilityEntity, Guid>(Guid.NewGuid()));
        }
        public static AvailabilityEntity NewAvailability(Guid newAvailabilityEntityId)
        {
            // Lets a caller choose the new record's ID ahead of time. The value is used as is, and
            // a duplicate would only surface when the insert hits the database.
            return DataPortal.Create<AvailabilityEntity>(new SingleCriteria<AvailabilityEntity, Guid>(newAvailabilityEntityId));
        }

        /// <summary>
        /// Factory method. Loads an existing <see cref="AvailabilityEntity"/> object, based on given parameters.
        /// </summary>
        public static AvailabilityEntity GetAvailability(Guid id)
        {
            // Throws RecordNotFoundException from DataPortal_Fetch when no row has this
            // AvailabilityId.
            return DataPortal.Fetch<AvailabilityEntity>(new SingleCriteria<AvailabilityEntity, Guid>(id));
        }

        /// <summary>
        /// Factory method, deletes AvailabilityEntity based on given parameters.
        /// </summary>
        public static void DeleteAvailability(Guid id)
        {
            // Deletes by ID without loading the object, and still publishes a Delete demand change
            // from DataPortal_Delete.
            DataPortal.Delete<AvailabilityEntity>(new SingleCriteria<AvailabilityEntity, Guid>(id));
        }

        /// <summary>
        /// This function will be called before the business object
        /// is returned to the caller in DataPortal_Create
        /// </summary>
        protected void InitializeLists()
        {
            
        }

        #endregion

        #region Data Access - Create

        /// <summary>
        /// Create method, used when a new AvailabilityEntity object is being created
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<AvailabilityEntity, Guid> criteria)
        {
            // RunLocal lets this create run in the calling process. The method touches no
            // database, only in-memory state.
            InitializeIdentityFields();
            this.InitializeLists();
            // LoadProperty sets the ID without firing rules or marking the field dirty, so the ID
            // does not count as a user edit.
            LoadProperty(AvailabilityIdProperty, criteria.Value);
            // The snapshot is taken before any user edits, so OriginalValues holds the empty start
            // and end dates of a new record.
            SetupChangeTracking();
            // Running all rules now means a new object starts invalid, since its required dates
            // and description are empty. This is why it cannot be saved before being filled in.
            this.BusinessRules.CheckRules();
        }

        #endregion

        #region Data Access - Select

        /// <summary>
        /// Select method, used when an existing AvailabilityEntity object is being loaded
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<AvailabilityEntity, Guid> criteria)
        {
            // Same setup order as Create, followed by the single-row read. Change tracking and a
            // full rule check run only after the row is loaded.
            InitializeIdentityFields();
            this.InitializeLists();
            // Fetch reads outside any transaction. The WITH (NOLOCK) hints let the read proceed
            // without waiting on writers.
            SqlDatabase database = CPUtilities.CreateDatabase();
            var sqlStatement = new StringBuilder();

            // The selected column names must match the names used by the private Fetch method,
            // including the iLocked alias and the CreatedBy/UpdatedBy name columns.
            sqlStatement.Append("SELECT ra.ResourceId, ");
            sqlStatement.Append("       ra.AvailabilityId, ");
            sqlStatement.Append("       ra.[Description], ");
            sqlStatement.Append("       ra.ResourceAvailabilityDate, ");
            sqlStatement.Append("       ra.Available, ");
            sqlStatement.Append("       ra.FullDay, ");
            sqlStatement.Append("       ra.StartTime, ");
            sqlStatement.Append("       ra.EndTime, ");
            sqlStatement.Append("       ra.Flexible, ");
            sqlStatement.Append("       ra.Comments, ");
            sqlStatement.Append("       ra.CreatedOn, ");
            sqlStatement.Append("       ra.CreatedBy, ");
            sqlStatement.Append("       ra.UpdatedOn, ");
            sqlStatement.Append("       ra.UpdatedBy, ");


            #region additional

            sqlStatement.Append("       ra.EndDate, ");
            sqlStatement.Append("       ra.WeekendOn, ");
            sqlStatement.Append("       ra.Reference, ");
            // Aliased so the reader fills the iLocked property. The Locked property is left at its
            // default.
            sqlStatement.Append("       ra.Locked as iLocked, ");
            sqlStatement.Append("       ra.ReferenceId, ");
            sqlStatement.Append("       ra.MultidaysID, ");

            // Resolves the linked item's name in SQL from the one-letter Reference code. Fetch
            // does not read this column; ReferenceName is set afterwards from
            // ReferenceNameCommand.
            sqlStatement.Append("       ReferenceName = ");
            sqlStatement.Append("            CASE ra.Reference ");
            sqlStatement.Append("                WHEN 'P' THEN (SELECT P.FullName FROM Project P WHERE P.ProjectId = ra.ReferenceId) ");
            sqlStatement.Append("                WHEN 'E' THEN (SELECT E.FullName FROM Engagement E WHERE E.EngagementId = ra.ReferenceId) ");
            sqlStatement.Append("                WHEN 'O' THEN (SELECT O.FullName FROM Opportunity O WHERE O.OpportunityId = ra.ReferenceId) ");
            sqlStatement.Append("                ELSE '' ");
            sqlStatement.Append("            END,    ");
            sqlStatement.Append("       ra.NonWorkingDay, ");
            sqlStatement.Append("       CB.Name          CreatedByName, ");
            sqlStatement.Append("       CB.AlternateName CreatedByAlternateName, ");
            sqlStatement.Append("       UB.Name          UpdatedByName, ");
            sqlStatement.Append("       UB.AlternateName UpdatedByAlternateName ");

            // LEFT OUTER JOINs keep the row even when the creator or updater no longer exists in
            // Resources. Their name columns then come back null.
            sqlStatement.Append("FROM   ResourceAvailability ra WITH (nolock) ");
            sqlStatement.Append("       LEFT OUTER JOIN Resources CB WITH (NOLOCK) ");
            sqlStatement.Append("         ON ra.CreatedBy = CB.ResourceId ");
            sqlStatement.Append("       LEFT OUTER JOIN Resources UB WITH (NOLOCK) ");
            sqlStatement.Append("         ON ra.UpdatedBy = UB.ResourceId ");

            #endregion


            // AvailabilityId is unique per row, so at most one row is expected. Only the first row
            // is read.
            sqlStatement.Append("WHERE  ra.AvailabilityId = @AvailabilityId ");


            using (var command = CPUtilities.GetSqlStringCommand(database, sqlStatement.ToString()))
            {
                // The ID is bound as a parameter, not concatenated into the SQL text.
                database.AddInParameter(command, "@AvailabilityId", DbType.Guid, criteria.Value);

                // Both the command and the reader are disposed by the using blocks, including when
                // RecordNotFoundException is thrown.
                using (var reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    // A single Read takes the first row. Any further rows would be ignored.
                    if (reader.Read())
                    {

                        Fetch(reader);
                    }
                    else
                    {
                        // No row means no object: callers of GetAvailability get this exception
                        // instead of an empty entity.
                        throw new RecordNotFoundException();
                    }
                }
            }
            // The snapshot is taken after loading, so OriginalValues holds the stored dates, and a
            // fetched record may already show broken rules from its stored data.
            SetupChangeTracking();
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Fetch method, populates parameters based on values within Data Reader
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty puts database values in place without running rules or marking fields
            // dirty. The column names here must match the SELECT aliases in DataPortal_Fetch.
            LoadProperty(ResourceIdProperty, reader.GetGuid("ResourceId"));
            LoadProperty(AvailabilityIdProperty, reader.GetGuid("AvailabilityId"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            // Reads the aliased Locked column. A byte read here must match a tinyint-compatible
            // column type.
            LoadProperty(iLockedProperty, reader.GetByte("iLocked"));
            LoadProperty(ResourceAvailabilityDateProperty, reader.GetSmartDate("ResourceAvailabilityDate"));
            LoadProperty(AvailableProperty, reader.GetBoolean("Available"));
            LoadProperty(FullDayProperty, reader.GetBoolean("FullDay"));
            LoadProperty(StartTimeProperty, reader.GetSmartDate("StartTime"));
            LoadProperty(EndTimeProperty, reader.GetSmartDate("EndTime"));
            LoadProperty(FlexibleProperty, reader.GetBoolean("Flexible"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            // Builds the identity from the ID column and the two name columns that the query joins
            // from Resources.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            // The nullable variant allows UpdatedBy to be null in the row.
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(EndDateProperty, reader.GetSmartDate("EndDate"));
            LoadProperty(WeekendOnProperty, reader.GetBoolean("WeekendOn"));
            LoadProperty(ReferenceProperty, reader.GetString("Reference"));
            LoadProperty(ReferenceIdProperty, reader.GetGuid("ReferenceId"));
            // Nullable read, so records without a multi-day group keep MultidaysID as null.
            LoadProperty(MultidaysIDProperty, reader.GetNullableGuid("MultidaysID"));
            LoadProperty(NonWorkingDayProperty, reader.GetByte("NonWorkingDay"));

            #region load new reference name

            // Runs after Reference and ReferenceId are loaded, because the command needs both.
            // This makes a second database call for every fetched record.
            var referenceName = ReferenceNameCommand.GetReferenceName(ReferenceId, Reference);
            LoadProperty(ReferenceNameProperty, referenceName.ReferenceName);

            #endregion

        }

        #endregion

        #region Data Access - Insert

        /// <summary>
        /// Insert method, used when a new AvailabilityEntity object is being saved to the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            //// Population the "created by" and "updated by" fields.
            //// It is better to put here rather than the upper layers.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            // Both audit users come from the "LoggedInUser" global context value. If that value is
            // missing or not a valid Guid, this throws before any SQL is run.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // Recomputed from the current ResourceId on every insert, so the saved value follows
            // the resource, not whatever a caller set.
            ConversionToDay = PlanningInDays.GetConversionToDay(ReadProperty(ResourceIdProperty));
            SqlDatabase database = CPUtilities.CreateDatabase();
            var sqlCommand = new StringBuilder();
            // The column list and the VALUES list are in the same order. Adding a column means
            // adding it in both lists and binding its parameter below.
            sqlCommand.Append("INSERT INTO  [ResourceAvailability] (");
            sqlCommand.Append("             ResourceId ");
            sqlCommand.Append("            ,AvailabilityId ");
            sqlCommand.Append("            ,Description ");
            sqlCommand.Append("            ,ResourceAvailabilityDate ");
            sqlCommand.Append("            ,Available ");
            sqlCommand.Append("            ,FullDay ");
            sqlCommand.Append("            ,StartTime ");
            sqlCommand.Append("            ,EndTime ");
            sqlCommand.Append("            ,Flexible ");
            sqlCommand.Append("            ,Comments ");
            sqlCommand.Append("            ,CreatedOn ");
            sqlCommand.Append("            ,CreatedBy ");
            sqlCommand.Append("            ,UpdatedOn ");
            sqlCommand.Append("            ,UpdatedBy ");

            #region additional

            sqlCommand.Append("            ,EndDate ");
            sqlCommand.Append("            ,WeekendOn ");
            sqlCommand.Append("            ,Reference ");
            sqlCommand.Append("            ,ReferenceId ");
            sqlCommand.Append("            ,NonWorkingDay ");
            sqlCommand.Append("            ,MultidaysID ");
            // ConversionToDay is stored here, but the Fetch query does not read it back.
            sqlCommand.Append("            ,ConversionToDay ");
            #endregion
            sqlCommand.Append(") VALUES (");
            sqlCommand.Append("             @ResourceId ");
            sqlCommand.Append("            ,@AvailabilityId ");
            sqlCommand.Append("            ,@Description ");
            sqlCommand.Append("            ,@ResourceAvailabilityDate ");
            sqlCommand.Append("            ,@Available ");
            sqlCommand.Append("            ,@FullDay ");
            sqlCommand.Append("            ,@StartTime ");
            sqlCommand.Append("            ,@EndTime ");
            sqlCommand.Append("            ,@Flexible ");
            sqlCommand.Append("            ,@Comments ");
            // CreatedOn and UpdatedOn take the database server's clock, not the object's CreatedOn
            // and UpdatedOn values.
            sqlCommand.Append("            ,GetDate() ");
            sqlCommand.Append("            ,@CreatedBy ");
            sqlCommand.Append("            ,GetDate() ");
            sqlCommand.Append("            ,@UpdatedBy ");

            #region additional

            sqlCommand.Append("            ,@EndDate ");
            sqlCommand.Append("            ,@WeekendOn ");
            sqlCommand.Append("            ,@Reference ");
            sqlCommand.Append("            ,@ReferenceId ");
            sqlCommand.Append("            ,@NonWorkingDay ");
            sqlCommand.Append("            ,@MultidaysID ");
            sqlCommand.Append("            ,@ConversionToDay ");
            #endregion
            sqlCommand.Append(")");


            // A dedicated connection and transaction wrap the insert and any child updates, so
            // they commit or roll back together.
            using (var sqlConnection = (SqlConnection)database.CreateConnection())
            {
                sqlConnection.Open();

                // The transaction is not in a using block. The catch below is what rolls it back
                // on failure.
                var transaction = sqlConnection.BeginTransaction();

                try
                {
                    using (var command = CPUtilities.GetSqlStringCommand(database, sqlCommand.ToString()))
                    {
                        // The command is built from the database object, so it must be tied to
                        // this connection and transaction explicitly, or it would run outside the
                        // transaction.
                        command.Connection = sqlConnection;
                        command.Transaction = transaction;

                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                        database.AddInParameter(command, "@AvailabilityId", DbType.Guid, ReadProperty(AvailabilityIdProperty));
                        database.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        // DBValue turns an empty SmartDate into a database null, so unset dates
                        // and times are stored as NULL.
                        database.AddInParameter(command, "@ResourceAvailabilityDate", DbType.DateTime, ReadProperty(ResourceAvailabilityDateProperty).DBValue);
                        database.AddInParameter(command, "@Available", DbType.Boolean, ReadProperty(AvailableProperty));
                        database.AddInParameter(command, "@FullDay", DbType.Boolean, ReadProperty(FullDayProperty));
                        database.AddInParameter(command, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty).DBValue);
                        database.AddInParameter(command, "@EndTime", DbType.DateTime, ReadProperty(EndTimeProperty).DBValue);
                        database.AddInParameter(command, "@Flexible", DbType.Boolean, ReadProperty(FlexibleProperty));
                        database.AddInParameter(command, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        database.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        database.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(command, "@EndDate", DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
                        database.AddInParameter(command, "@WeekendOn", DbType.Boolean, ReadProperty(WeekendOnProperty));
                        // AnsiString sends the code as non-Unicode text.
                        database.AddInParameter(command, "@Reference", DbType.AnsiString, ReadProperty(ReferenceProperty));
                        database.AddInParameter(command, "@ReferenceId", DbType.Guid, ReadProperty(ReferenceIdProperty));
                        database.AddInParameter(command, "@NonWorkingDay", DbType.Byte, ReadProperty(NonWorkingDayProperty));
                        // Passes the nullable Guid as is, so a null MultidaysID becomes a NULL
                        // column value.
                        database.AddInParameter(command, "@MultidaysID", DbType.Guid, ReadProperty(MultidaysIDProperty));
                        database.AddInParameter(command, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

                        command.ExecuteNonQuery();
                    }

                    // update child objects
                    FieldManager.UpdateChildren(transaction);
                    // The commit runs only after the main row and the children are written. Insert
                    // publishes no demand change, unlike Update and Delete.
                    transaction.Commit();
                }
                catch (Exception)
                {
                    // Any failure in the insert or child updates undoes the whole transaction, and
                    // rethrowing keeps the original exception for the caller.
                    transaction.Rollback();
                    throw;
                }

                sqlConnection.Close();
            }
        }
        #endregion

        #region Data Acesss - Update

        /// <summary>
        /// Update method, used when an existing AvailabilityEntity object is being saved to the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            // Only UpdatedBy is refreshed; CreatedBy is not part of the UPDATE. The same
            // "LoggedInUser" requirement as Insert applies, with a throw before any SQL.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            // Recomputed on each update, so a change of resource configuration is picked up the
            // next time the record is saved.
            ConversionToDay = PlanningInDays.GetConversionToDay(ReadProperty(ResourceIdProperty));
            SqlDatabase database = CPUtilities.CreateDatabase();
            using (var sqlConnection = (SqlConnection)database.CreateConnection())
            {
                sqlConnection.Open();

                var transaction = sqlConnection.BeginTransaction();

                try
                {

                    // ResourceId appears only in the WHERE clause. It narrows the row but is never
                    // changed by this statement, and the affected-row count is not inspected.
                    using (var command = CPUtilities.GetSqlStringCommand(
                        database,
            "UPDATE  [ResourceAvailability] \r\n" +
            "SET     Description = @Description\r\n" +
            "        ,ResourceAvailabilityDate = @ResourceAvailabilityDate \r\n" +
            "        ,Available = @Available \r\n" +
            "        ,FullDay = @FullDay \r\n" +
            "        ,StartTime = @StartTime \r\n" +
            "        ,EndTime = @EndTime \r\n" +
            "        ,Flexible = @Flexible \r\n" +
            "        ,Comments = @Comments \r\n" +
            "        ,UpdatedOn = GetDate() \r\n" +
            "        ,UpdatedBy = @UpdatedBy \r\n" +
            "        ,EndDate = @EndDate \r\n" +
            "        ,WeekendOn = @WeekendOn \r\n" +
            "        ,Reference = @Reference \r\n" +
            "        ,ReferenceId = @ReferenceId \r\n" +
            "        ,MultidaysID = @MultidaysID \r\n" +
            "        ,NonWorkingDay = @NonWorkingDay \r\n" +
            "        ,ConversionToDay = @ConversionToDay \r\n" +
            "WHERE   ResourceId = @ResourceId\r\n" +
            "AND AvailabilityId = @AvailabilityId;"))
                    {
                        command.Connection = sqlConnection;
                        command.Transaction = transaction;

                        // Every parameter in the statement is bound, including @ResourceId and
                        // @AvailabilityId for the WHERE clause.
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                        database.AddInParameter(command, "@AvailabilityId", DbType.Guid, ReadProperty(AvailabilityIdProperty));
                        database.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        database.AddInParameter(command, "@ResourceAvailabilityDate", DbType.DateTime, ReadProperty(ResourceAvailabilityDateProperty).DBValue);
                        database.AddInParameter(command, "@Available", DbType.Boolean, ReadProperty(AvailableProperty));
                        database.AddInParameter(command, "@FullDay", DbType.Boolean, ReadProperty(FullDayProperty));
                        database.AddInParameter(command, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty).DBValue);
                        database.AddInParameter(command, "@EndTime", DbType.DateTime, ReadProperty(EndTimeProperty).DBValue);
                        database.AddInParameter(command, "@Flexible", DbType.Boolean, ReadProperty(FlexibleProperty));
                        database.AddInParameter(command, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                        database.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        database.AddInParameter(command, "@EndDate", DbType.DateTime, ReadProperty(EndDateProperty).DBValue);
                        database.AddInParameter(command, "@WeekendOn", DbType.Boolean, ReadProperty(WeekendOnProperty));
                        database.AddInParameter(command, "@Reference", DbType.AnsiString, ReadProperty(ReferenceProperty));
                        database.AddInParameter(command, "@ReferenceId", DbType.Guid, ReadProperty(ReferenceIdProperty));
                        database.AddInParameter(command, "@MultidaysID", DbType.Guid, ReadProperty(MultidaysIDProperty));
                        database.AddInParameter(command, "@NonWorkingDay", DbType.Byte, ReadProperty(NonWorkingDayProperty));
                        database.AddInParameter(command, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

                        // An empty result from the WHERE clause raises no error here.
                        command.ExecuteNonQuery();
                    }

                    // update child objects
                    FieldManager.UpdateChildren(transaction);
                    // Children are written inside the same transaction before the commit, as in
                    // Insert.
                    transaction.Commit();

                    // Runs after the commit, so only saved changes are published. It runs within
                    // DataPortal_Update, while the field dirty flags still show which properties
                    // were edited.
                    PublishDemandChanges(ChangeType.Edit, AvailabilityId);
                }
                catch (Exception)
                {
                    // Undoes the update and child writes on failure, then rethrows the original
                    // exception.
                    transaction.Rollback();
                    throw;
                }
            }
        }


        #endregion

        /// <summary>
        /// Publishes the demand changes.
        /// </summary>
        /// <param name="changeType">Type of the change.</param>
        /// <param name="entityId">The entity identifier.</param>
        private void PublishDemandChanges(ChangeType changeType, Guid entityId)
        {
            // Deletes always publish. Edits publish only if one of the scheduling fields is dirty:
            // EndDate, ResourceAvailabilityDate, FullDay, StartTime, EndTime, WeekendOn or
            // NonWorkingDay. A change to Description or Comments alone publishes nothing.
            if (changeType == ChangeType.Delete || (changeType == ChangeType.Edit && (FieldManager.IsFieldDirty(EndDateProperty) || FieldManager.IsFieldDirty(ResourceAvailabilityDateProperty) || FieldManager.IsFieldDirty(FullDayProperty) || FieldManager.IsFieldDirty(StartTimeProperty) || FieldManager.IsFieldDirty(EndTimeProperty) || FieldManager.IsFieldDirty(WeekendOnProperty) || FieldManager.IsFieldDirty(NonWorkingDayProperty))))
            {
                Guid userId;
                // Uses TryParse with null-conditional access, so a missing or malformed user or
                // session value leaves the default Guid instead of throwing. This differs from the
                // strict parsing in Insert and Update.
                Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out userId);
                Guid sessionId;
                Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(), out sessionId);

                // Outside a web request HttpContext.Current is null, so the URL passed is null.
                // One DemandChange for this entity is sent under the Resource demand type.
                DemandChangePublisher.PublishDemandChanges(userId, sessionId, HttpContext.Current?.Request.Url, new List<DemandChange> { new DemandChange(changeType, entityId) }, DemandType.Resource);
            }
        }

        /// <summary>
        /// Clones the new.
        /// </summary>
        /// <returns></returns>
        public AvailabilityEntity CloneNew()
        {
            // The copy gets a new AvailabilityId from NewAvailability, so saving it inserts a new
            // row instead of overwriting the source.
            AvailabilityEntity obj = AvailabilityEntity.NewAvailability();
            // Values are assigned through the public setters, so each assignment marks the field
            // dirty and triggers the rules and PropertyHasChanged re-checks on the copy.
            obj.ResourceAvailabilityDate = ResourceAvailabilityDate;
            obj.EndDate = EndDate;
            obj.Description = Description;
            obj.Available = Available;
            obj.Comments = Comments;
            obj.EndTime = EndTime;
            obj.Flexible = Flexible;
            obj.FullDay = FullDay;
            obj.MultidaysID = MultidaysID;
            obj.WeekendOn = WeekendOn;
            obj.NonWorkingDay = NonWorkingDay;
            obj.Reference = Reference;
            obj.ReferenceId = ReferenceId;
            // ReferenceName is copied directly. The copy does not look it up again from Reference
            // and ReferenceId.
            obj.ReferenceName = ReferenceName;
            obj.ResourceId = ResourceId;
            obj.ResPlanningUpdated = ResPlanningUpdated;
            obj.StartTime = StartTime;
            // CreatedBy, UpdatedBy, iLocked, Locked and ConversionToDay are not copied. On insert
            // the audit users and ConversionToDay are set again, and the server clock replaces the
            // copied dates.
            obj.UpdatedOn = UpdatedOn;
            obj.CreatedOn = CreatedOn;
            return obj;
        }

        #region Data Access - Delete

        /// <summary>
        /// Self deleting method
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Deleting the object itself reuses the criteria-based delete with the object's own
            // ID, so both paths run the same SQL and the same publish step.
            DataPortal_Delete(new SingleCriteria<AvailabilityEntity, Guid>(ReadProperty(AvailabilityIdProperty)));
        }

        /// <summary>
        /// Self delete method, deletes an existing AvailabilityEntity object from the database, based on a primary key
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<AvailabilityEntity, Guid> criteria)
        {
            // Unlike Insert and Update, the delete runs without an explicit transaction, and no
            // child objects are handled.
            var db = CPUtilities.CreateDatabase();
            using (var sqlConnection = (SqlConnection)db.CreateConnection())
            {
                sqlConnection.Open();

                // Deletes by AvailabilityId only, so the row goes whatever its ResourceId is.
                // Deleting an ID that no longer exists raises no error.
                using (var command = CPUtilities.GetSqlStringCommand(db, "DELETE [ResourceAvailability] WHERE AvailabilityId = @AvailabilityId;"))
                {
                    command.Connection = sqlConnection;
                    db.AddInParameter(command, "@AvailabilityId", DbType.Guid, criteria.Value);

                    command.ExecuteNonQuery();
                }
            }
            // Publishes after the connection is disposed. A Delete is published even when no row
            // was removed.
            PublishDemandChanges(ChangeType.Delete, criteria.Value);
        }

        #endregion

        #region IChangeTracking Members

        /// <summary>
        /// Gets or sets the original values.
        /// </summary>
        /// <value>
        /// The original values.
        /// </value>
        public MobileDictionary<string, IDataField> OriginalValues
        {
            // Filled only by SetupChangeTracking. It stays null until Create or Fetch has run.
            get;
            set;
        }

        /// <summary>
        /// Setups the change tracking.
        /// </summary>
        public void SetupChangeTracking()
        {
            // store the original values.
            OriginalValues = new MobileDictionary<string, IDataField>();
            // A fresh dictionary is built on each call, so calling again replaces the earlier
            // snapshot instead of adding to it.
            DataField<SmartDate> add = new DataField<SmartDate>(ReadProperty(ResourceAvailabilityDateProperty));
            // The start date is stored under the key "StartDate", not under its property name.
            // Readers of OriginalValues must use this key.
            OriginalValues.Add("StartDate", add);
            DataField<SmartDate> c = new DataField<SmartDate>(ReadProperty(EndDateProperty));
            OriginalValues.Add("EndDate", c);
        }

        /// <summary>
        /// Creates the trace history record for insert.
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
        }

        /// <summary>
        /// Generates the trace for insert.
        /// </summary>
        /// <returns>
        /// A string containing the trace string for new object insertion.
        /// </returns>
        public string GenerateTraceForInsert()
        {
            // Returns an empty string: no trace text is produced for inserts.
            StringBuilder returnValue = new StringBuilder();

            return returnValue.ToString();
        }

        /// <summary>
        /// Creates the trace history record for update.
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
        }

        /// <summary>
        /// Generates the trace for update.
        /// </summary>
        /// <returns></returns>
        public string GenerateTraceForUpdate()
        {
            // Returns an empty string for updates as well, whatever has changed.
            StringBuilder returnValue = new StringBuilder();

            return returnValue.ToString();
        }

        #endregion

        #region IPropertyTracking Members

        /// <summary>
        /// Setups the property tracking.
        /// </summary>
        public void SetupPropertyTracking()
        {
        }

        #endregion

        #region IRecordLock implementation

        /// <summary>
        /// Gets the record lock.
        /// </summary>
        /// <value>
        /// The record lock.
        /// </value>
        public RecordLockEntity RecordLock
        {
            get
            {
                // Null until AquireLock or ReadLock has loaded a lock entity into the property.
                return GetProperty(RecordLockProperty);
            }
        }

        /// <summary>
        /// Gets the record lock property.
        /// </summary>
        /// <value>
        /// The record lock property.
        /// </value>
        public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);

        /// <summary>
        /// Aquires the lock.
        /// </summary>
        public void AquireLock()
        {
            // Locks this record under the "CAL" lock type with its ID and Description. The
            // returned lock is kept in RecordLock for callers to inspect.
            LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("CAL", this.AvailabilityId, this.Description));
        }

        /// <summary>
        /// Aquires the lock.
        /// </summary>
        /// <param name="itemId">The item identifier.</param>
        /// <param name="itemDescription">The item description.</param>
        public static void AquireLock(Guid itemId, string itemDescription)
        {
            // Static form for callers that have only an ID. The returned lock entity is discarded,
            // so nothing records it locally.
            Albezo.CommonServices.Locking.RecordLockEntity.LockRecord("CAL", itemId, itemDescription);
        }

        /// <summary>
        /// Releases the lock.
        /// </summary>
        public void ReleaseLock()
        {
            // Releases the "CAL" lock for this ID, then re-reads it so RecordLock shows the state
            // after the release instead of the stale lock.
            Albezo.CommonServices.Locking.RecordLockEntity.UnLockRecord("CAL", this.AvailabilityId, "", false);
            // The re-read must come after UnLockRecord. Reading first would leave the old lock in
            // RecordLock.
            ReadLock();
        }

        /// <summary>
        /// Releases the lock.
        /// </summary>
        /// <param name="itemId">The item identifier.</param>
        public static void ReleaseLock(Guid itemId)
        {
            // Static release by ID. No entity holds a RecordLock to refresh, so no read follows.
            Albezo.CommonServices.Locking.RecordLockEntity.UnLockRecord("CAL", itemId, "", false);
        }

        /// <summary>
        /// Reads the lock.
        /// </summary>
        public void ReadLock()
        {
            // Loads the current lock for this record's ID under the "CAL" type into RecordLock,
            // replacing any value held before.
            LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("CAL", this.AvailabilityId));
        }
        #endregion
    }
}

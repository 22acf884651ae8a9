/*
 * Holds one configured field's metadata as a read-only CSLA object. The list's fetch calls GetItem
 * once for each DTO the repository returns, GetItem goes through DataPortal.FetchChild to
 * Child_Fetch, and Fetch copies the DTO's values into registered properties that have only
 * getters. Fetch also stamps the caller's ITD flag and language onto every item and builds two
 * lookup keys from Entity and Field, which the list's indexer searches. In template mode the
 * mandatory, not-editable and locked flags are cleared, except on the Request entity's Resource
 * and Function fields. The helper methods turn the "1"-valued string flags into booleans and the
 * mandatory marker.
 */
using Albezo.CommonServices.BO;
using Csla;
using System;
using System.Data;
using System.Data.SqlClient;

namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    /// Marked serializable so the CSLA data portal can carry instances, and the list that holds
    /// them, across a process boundary.
    /// </summary>
    [Serializable]
    public class MetaDataEntity : CPReadOnlyBase<MetaDataEntity>
    {
        /// <summary>
        /// Each property is registered once, statically, with CSLA's field manager. Values are
        /// written only by LoadProperty in Fetch and read by ReadProperty, so callers cannot change
        /// an item after it is fetched.
        /// </summary>
        public static readonly PropertyInfo<string> Index1Property = RegisterProperty<string>(c => c.Index1);
        public static readonly PropertyInfo<string> Index2Property = RegisterProperty<string>(c => c.Index2);
        public static readonly PropertyInfo<string> ITDFlagProperty = RegisterProperty<string>(c => c.ITDFlag);
        public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>(c => c.Entity);
        public static readonly PropertyInfo<string> FieldProperty = RegisterProperty<string>(c => c.Field);
        public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>(c => c.Language);
        public static readonly PropertyInfo<int> PageContentIdProperty = RegisterProperty<int>(c => c.PageContentId);
        public static readonly PropertyInfo<string> FieldCaptionProperty = RegisterProperty<string>(c => c.FieldCaption);
        public static readonly PropertyInfo<string> SystemMandatoryProperty = RegisterProperty<string>(c => c.SystemMandatory);
        public static readonly PropertyInfo<string> MandatoryProperty = RegisterProperty<string>(c => c.Mandatory);
        public static readonly PropertyInfo<string> NotEditableProperty = RegisterProperty<string>(c => c.NotEditable);
        public static readonly PropertyInfo<string> LockedAfterEntryProperty = RegisterProperty<string>(c => c.LockedAfterEntry);
        public static readonly PropertyInfo<decimal> MinimumProperty = RegisterProperty<decimal>(c => c.Minimum);
        public static readonly PropertyInfo<decimal> MaximumProperty = RegisterProperty<decimal>(c => c.Maximum);
        public static readonly PropertyInfo<string> DuplicateCheckProperty = RegisterProperty<string>(c => c.DuplicateCheck);
        public static readonly PropertyInfo<string> TableNameProperty = RegisterProperty<string>(c => c.TableName);
        public static readonly PropertyInfo<string> ColumnNameProperty = RegisterProperty<string>(c => c.ColumnName);
        public static readonly PropertyInfo<int> SystemMaximumProperty = RegisterProperty<int>(c => c.SystemMaximum);
        public static readonly PropertyInfo<byte> FieldFormatProperty = RegisterProperty<byte>(c => c.FieldFormat);
        public static readonly PropertyInfo<string> HiddenProperty = RegisterProperty<string>(c => c.Hidden);
        public static readonly PropertyInfo<bool> MultiSelectProperty = RegisterProperty<bool>(c => c.MultiSelect);
        public static readonly PropertyInfo<bool> AllowWFProperty = RegisterProperty<bool>(c => c.AllowWF);
        public static readonly PropertyInfo<bool> ResetWFProperty = RegisterProperty<bool>(c => c.ResetWF);
        public static readonly PropertyInfo<bool> FilteredConditionFieldProperty = RegisterProperty<bool>(c => c.FilteredConditionField);
        public static readonly PropertyInfo<bool> HistoryTrackingProperty = RegisterProperty<bool>(c => c.HistoryTracking);
        public static readonly PropertyInfo<byte> RowsNumberProperty = RegisterProperty<byte>(c => c.RowsNumber);
        public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
        public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(c => c.UpdatedBy);
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(c => c.UpdatedOn);
        public static readonly PropertyInfo<string> BONameProperty = RegisterProperty<string>(c => c.BOName);
        public static readonly PropertyInfo<string> BOPropertyNameProperty = RegisterProperty<string>(c => c.BOPropertyName);
        public static readonly PropertyInfo<int> MetadataTypeProperty = RegisterProperty<int>(c => c.MetadataType);
        public static readonly PropertyInfo<string> FieldTypeProperty = RegisterProperty<string>(c => c.FieldType);
        public static readonly PropertyInfo<string> FormatProperty = RegisterProperty<string>(c => c.Format);
        public static readonly PropertyInfo<string> ConditionalFilterFieldNameProperty = RegisterProperty<string>(c => c.ConditionalFilterFieldName);
        public static readonly PropertyInfo<bool> SystemReadOnlyProperty = RegisterProperty<bool>(c => c.SystemReadOnly);


        /// <summary>
        /// Entity and Field joined with no separator, for example "Request" and "Status" give
        /// "RequestStatus". The list's indexer accepts this key or Index2.
        /// </summary>
        public string Index1
        {
            get { return ReadProperty(Index1Property); }
        }

        /// <summary>
        /// Entity and Field joined by a pipe, for example "Request|Status". The separator keeps
        /// pairs such as "AB"+"C" and "A"+"BC" apart, although both give the same Index1.
        /// </summary>
        public string Index2
        {
            get { return ReadProperty(Index2Property); }
        }

        public string ITDFlag
        {
            get { return ReadProperty(ITDFlagProperty); }
        }

        public string Entity
        {
            get { return ReadProperty(EntityProperty); }
        }

        public string Field
        {
            get { return ReadProperty(FieldProperty); }
        }

        public string Language
        {
            get { return ReadProperty(LanguageProperty); }
        }

        public int PageContentId
        {
            get { return ReadProperty(PageContentIdProperty); }
        }

        public string FieldCaption
        {
            get { return ReadProperty(FieldCaptionProperty); }
        }

        /// <summary>
        /// Like Mandatory, NotEditable, LockedAfterEntry and Hidden, this string flag counts as set
        /// only when it equals "1". Any other value, including null, means not set.
        /// </summary>
        public string SystemMandatory
        {
            get { return ReadProperty(SystemMandatoryProperty); }
        }

        public string Mandatory
        {
            get { return ReadProperty(MandatoryProperty); }
        }

        public string NotEditable
        {
            get { return ReadProperty(NotEditableProperty); }
        }

        public string LockedAfterEntry
        {
            get { return ReadProperty(LockedAfterEntryProperty); }
        }

        public decimal Minimum
        {
            get { return ReadProperty(MinimumProperty); }
        }

        public decimal Maximum
        {
            get { return ReadProperty(MaximumProperty); }
        }

        public string DuplicateCheck
        {
            get { return ReadProperty(DuplicateCheckProperty); }
        }

        public string TableName
        {
            get { return ReadProperty(TableNameProperty); }
        }

        public string ColumnName
        {
            get { return ReadProperty(ColumnNameProperty); }
        }

        public int SystemMaximum
        {
            get { return ReadProperty(SystemMaximumProperty); }
        }

        public byte FieldFormat
        {
            get { return ReadProperty(FieldFormatProperty); }
        }

        public string Hidden
        {
            get { return ReadProperty(HiddenProperty); }
        }

        public bool MultiSelect
        {
            get { return ReadProperty(MultiSelectProperty); }
        }

        public bool AllowWF
        {
            get { return ReadProperty(AllowWFProperty); }
        }

        public bool ResetWF
        {
            get { return ReadProperty(ResetWFProperty); }
        }

        public bool FilteredConditionField
        {
            get { return ReadProperty(FilteredConditionFieldProperty); }
        }

        public bool HistoryTracking
        {
            get { return ReadProperty(HistoryTrackingProperty); }
        }

        public byte RowsNumber
        {
            get { return ReadProperty(RowsNumberProperty); }
        }

        public Guid CreatedBy
        {
            get { return ReadProperty(CreatedByProperty); }
        }

        public SmartDate CreatedOn
        {
            get { return ReadProperty(CreatedOnProperty); }
        }

        public Guid UpdatedBy
        {
            get { return ReadProperty(UpdatedByProperty); }
        }

        public SmartDate UpdatedOn
        {
            get { return ReadProperty(UpdatedOnProperty); }
        }

        public string BOName
        {
            get { return ReadProperty(BONameProperty); }
        }

        public string BOPropertyName
        {
            get { return ReadProperty(BOPropertyNameProperty); }
        }

        public int MetadataType
        {
            get { return ReadProperty(MetadataTypeProperty); }
        }

        public string FieldType
        {
            get { return ReadProperty(FieldTypeProperty); }
        }

        public string Format
        {
            get { return ReadProperty(FormatProperty); }
        }

        public string ConditionalFilterFieldName
        {
            get { return ReadProperty(ConditionalFilterFieldNameProperty); }
        }

        public bool SystemReadOnly
        {
            get { return ReadProperty(SystemReadOnlyProperty); }
        }

        public bool IsFieldMandatory()
        {
            // True if either flag is "1". In template mode both are loaded as "0" unless the field
            // is Request's Resource or Function, so this returns false for every other templated
            // field.
            return SystemMandatory == "1" || Mandatory == "1";
        }

        /// <summary>
        /// Add '* ' for mandatory fields.
        /// </summary>
        public string IsMandatory()
        {
            // A mandatory field that is also hidden gets no marker: Mandatory "1" with Hidden "1"
            // returns an empty string, and with Hidden "0" returns "* ".
            if (IsFieldMandatory() && this.Hidden != "1")
            {
                return "* ";
            }
            return string.Empty;
        }

        /// <summary>
        /// Get a Boolean implication the field should be disabled based on the
        ///     field's  LockedAfterEntry and NotEditable values and table's record count.
        /// </summary>
        /// <remarks>
        /// Fields that are associated with tables that have more than zero
        /// rows must be locked after entry.</remarks>
        public bool IsDisabled(int iLength)
        {
            // NotEditable "1" disables the field whatever iLength is. Otherwise LockedAfterEntry
            // "1" disables it only when iLength is above zero: iLength 3 gives true and iLength 0
            // gives false. A negative iLength behaves like zero.
            return NotEditable == "1" || (LockedAfterEntry == "1" && iLength > 0);
        }

        /// <summary>
        /// Gets a Boolean implying the field is hidden.
        /// </summary>
        public bool IsHidden()
        {
            // A null or any other non-"1" value counts as visible.
            return this.Hidden == "1";
        }

        internal static MetaDataEntity GetItem(MetaDataEntityDTO item, string itdflag, string language, bool template)
        {
            // FetchChild creates a new instance and invokes its Child_Fetch with these same four
            // arguments. The list adds each result while its read-only flag is lifted.
            return DataPortal.FetchChild<MetaDataEntity>(item, itdflag, language, template); 
        }

        #region Data Access

        protected void Child_Fetch(MetaDataEntityDTO item, string itdflag, string language, bool template)
        {
            // CSLA's child fetch entry point; it only forwards to Fetch, which does all the
            // loading.
            Fetch(item, itdflag, language, template);
        }

        protected void Fetch(MetaDataEntityDTO item, string itdflag, string language, bool template)
        {
            // Entity is dereferenced by Equals below, so a DTO with a null Entity throws a
            // NullReferenceException. A null Field joins into the index keys as an empty string.
            string entity = item.Entity;
            string field = item.Field;
            // The ITD flag and language come from the fetch criteria, not from the DTO, so every
            // item in one list carries the same values.
            this.LoadProperty<string>(ITDFlagProperty, itdflag);
            this.LoadProperty<string>(LanguageProperty, language);
            this.LoadProperty<string>(EntityProperty, entity);
            this.LoadProperty<string>(FieldProperty, field);
            this.LoadProperty<string>(Index1Property, entity + field);
            this.LoadProperty<string>(Index2Property, entity + "|" + field);
            // The comparison ignores case, so "request" with "RESOURCE" also matches. These two
            // fields keep their stored flags even in template mode, and their Minimum and Maximum
            // are always loaded as 0, whatever the DTO holds.
            if (entity.Equals("Request", StringComparison.InvariantCultureIgnoreCase) 
                && (field.Equals("Resource", StringComparison.InvariantCultureIgnoreCase) || field.Equals("Function", StringComparison.InvariantCultureIgnoreCase)))
            {
                this.LoadProperty<string>(SystemMandatoryProperty, item.SystemMandatory);
                this.LoadProperty<string>(NotEditableProperty, item.NotEditable);
                this.LoadProperty<string>(LockedAfterEntryProperty, item.LockedAfterEntry);
                this.LoadProperty<decimal>(MinimumProperty, 0);
                this.LoadProperty<decimal>(MaximumProperty, 0);
                this.LoadProperty<string>(DuplicateCheckProperty, item.DuplicateCheck);
                this.LoadProperty<byte>(FieldFormatProperty, item.FieldFormat);
                this.LoadProperty<string>(HiddenProperty, item.Hidden);
                this.LoadProperty<string>(FieldCaptionProperty, item.FieldCaption);
                this.LoadProperty<string>(MandatoryProperty, item.Mandatory);
            }
            else
            {
                // For template lists the editability and mandatory flags are forced to "0", so
                // IsFieldMandatory returns false and IsDisabled returns false for any iLength.
                // Hidden, caption, format and duplicate-check settings are still copied from the
                // DTO.
                if (template == true)
                {
                    this.LoadProperty<string>(SystemMandatoryProperty, "0");
                    this.LoadProperty<string>(NotEditableProperty, "0");
                    this.LoadProperty<string>(LockedAfterEntryProperty, "0");
                    this.LoadProperty<decimal>(MinimumProperty, this.Minimum);
                    this.LoadProperty<decimal>(MaximumProperty, item.Maximum);
                    this.LoadProperty<string>(DuplicateCheckProperty, item.DuplicateCheck);
                    this.LoadProperty<byte>(FieldFormatProperty, item.FieldFormat);
                    this.LoadProperty<string>(HiddenProperty, item.Hidden);
                    this.LoadProperty<string>(FieldCaptionProperty, item.FieldCaption);
                    this.LoadProperty<string>(MandatoryProperty, "0");
                }
                else
                {
                    // Outside template mode every flag and bound is copied from the DTO unchanged.
                    this.LoadProperty<string>(SystemMandatoryProperty, item.SystemMandatory);
                    this.LoadProperty<string>(NotEditableProperty, item.NotEditable);
                    this.LoadProperty<string>(LockedAfterEntryProperty, item.LockedAfterEntry);
                    this.LoadProperty<decimal>(MinimumProperty, item.Minimum);
                    this.LoadProperty<decimal>(MaximumProperty, item.Maximum);
                    this.LoadProperty<string>(DuplicateCheckProperty, item.DuplicateCheck);
                    this.LoadProperty<byte>(FieldFormatProperty, item.FieldFormat);
                    this.LoadProperty<string>(HiddenProperty, item.Hidden);
                    this.LoadProperty<string>(FieldCaptionProperty, item.FieldCaption);
                    this.LoadProperty<string>(MandatoryProperty, item.Mandatory);
                }
            }
            // The remaining properties load the same way in every branch, whether or not template
            // mode applies.
            this.LoadProperty<int>(PageContentIdProperty, item.PageContentId);
            this.LoadProperty<string>(TableNameProperty, item.TableName);
            this.LoadProperty<string>(ColumnNameProperty, item.ColumnName);
            this.LoadProperty<int>(SystemMaximumProperty, item.SystemMaximum);
            this.LoadProperty<bool>(MultiSelectProperty, item.MultiSelect);
            this.LoadProperty<bool>(AllowWFProperty, item.AllowWF);
            this.LoadProperty<bool>(ResetWFProperty, item.ResetWF);
            this.LoadProperty<bool>(FilteredConditionFieldProperty, item.FilteredConditionField);
            this.LoadProperty<bool>(HistoryTrackingProperty, item.HistoryTracking);
            this.LoadProperty<byte>(RowsNumberProperty, item.RowsNumber);
            this.LoadProperty<Guid>(CreatedByProperty, item.CreatedBy);
            // The DTO carries a DateTime, which is converted to a CSLA SmartDate here, as it is
            // for UpdatedOn.
            this.LoadProperty<SmartDate>(CreatedOnProperty, item.CreatedOn);
            this.LoadProperty<Guid>(UpdatedByProperty, item.UpdatedBy);
            this.LoadProperty<SmartDate>(UpdatedOnProperty, item.UpdatedOn);
            this.LoadProperty<string>(BONameProperty, item.BOName);
            this.LoadProperty<string>(BOPropertyNameProperty, item.BOPropertyName);
            this.LoadProperty<int>(MetadataTypeProperty, item.MetadataType);
            this.LoadProperty<string>(FormatProperty, item.Format);
            this.LoadProperty<string>(ConditionalFilterFieldNameProperty, item.ConditionalFilterFieldName);
            this.LoadProperty<bool>(SystemReadOnlyProperty, item.SystemReadOnly);
        }
        #endregion

        /// <summary>
        /// Sets the field type based on what the field is. Applicable when looking at
        /// the Text and Code fields, but not for any others, which use the same code
        /// field type.
        /// </summary>
        private void SetFieldType()
        {
            if (String.Compare(Field, "Text", true) == 0)
            {
                LoadProperty<String>(FieldTypeProperty, "Text");
                return;
            }
            else if (String.Compare(Field, "Code", true) == 0)
            {
                LoadProperty<String>(FieldTypeProperty, "Code");
                return;
            }
            LoadProperty<String>(FieldTypeProperty, Field);
        }
    }
}

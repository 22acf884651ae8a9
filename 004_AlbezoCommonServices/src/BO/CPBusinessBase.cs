using System;
using System.Collections.Generic;
using System.Reflection;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// A base Albezo Business object
    /// </summary>
    [Serializable]
    public abstract class CPBusinessBase<T> : BusinessBase<T>, IGetAllBrokenRules, IMetaDataCheck, IExternalClient, IFieldManager
    where T : CPBusinessBase<T>
    {
        #region Constructors

        /// <summary>
        ///     Initializes a new instance of the <see cref="CPBusinessBase{T}" /> class.
        /// </summary>
        protected internal CPBusinessBase()
        {
            // A new instance gets its own empty map rather than sharing the default instance
            // passed to RegisterProperty.
            OriginalValueMaps = new MobileDictionary<string, IDataField>();
            LoadProperty(BusinessRulesCheckPropertiesProperty, new MobileDictionary<string, string>());
        }

        #endregion

        /// <summary>
        ///     Gets or sets a value indicating whether [suppress rule check].
        /// </summary>
        /// <value><c>true</c> if [suppress rule check]; otherwise, <c>false</c>.</value>
        public bool SuppressRuleCheck
        {
            get { return GetProperty(SuppressRuleCheckProperty); }
            set
            {
                // The stored flag is written before the cascade so that the getter already returns
                // the new value while SetupSuppressRuleCheck runs.
                SetProperty(SuppressRuleCheckProperty, value);
                // Because this also calls CheckRules and walks the children, every set of the
                // property, including setting the same value again, costs a full rule pass over
                // the object graph.
                this.SetupSuppressRuleCheck(value);
            }
        }

        /// <summary>
        /// Gets or sets a hashmap of all the fields specified in the propertySet to register 
        /// business rule checks when the specified field name is loaded or a property is changed
        /// For preformance purpose we only do business rule checks for areas that need to be in sync with the client.
        /// which are particular property set fields that are specific for a screen and property set name.
        /// </summary>
        /// <value>
        /// The business rules check properties.
        /// </value>
        public MobileDictionary<string, string> BusinessRulesCheckProperties
        {
            get { return GetProperty(BusinessRulesCheckPropertiesProperty); }
            set { SetProperty(BusinessRulesCheckPropertiesProperty, value); }
        }

        /// <summary>
        ///     Gets or sets a value indicating whether original value track should be enabled.
        /// </summary>
        /// <value><c>true</c> if [enable origianl value track]; otherwise, <c>false</c>.</value>
        public bool EnableOrigianlValueTrack
        {
            get { return GetProperty(EnableOrigianlValueTrackProperty); }
            set { SetProperty(EnableOrigianlValueTrackProperty, value); }
        }

        /// <summary>
        ///     Gets or sets a value indicating whether [external client].
        /// </summary>
        /// <value><c>true</c> if [external client]; otherwise, <c>false</c>.</value>
        public bool ExternalClient
        {
            // ReadProperty and LoadProperty bypass authorization, rules and change tracking, so
            // this flag never marks the object dirty.
            get { return ReadProperty(ExternalClientProperty); }
            set { LoadProperty(ExternalClientProperty, value); }
        }

        public CPMetadataCheck MetaDataCheck
        {

            get { return ReadProperty(MetaDataCheckProperty); }
            set { LoadProperty(MetaDataCheckProperty, value); }
        }

        public void SetMetaDataCheck(CPMetadataCheck metaDataCheck)
        {
            this.MetaDataCheck = metaDataCheck;
            // Editable child objects get the check assigned directly. Child collections are sent
            // through SetMetaDataCheck instead, so that they can pass it on to their own items.
            foreach (object manager in this.FieldManager.GetChildren())
            {
                if ((manager is IEditableBusinessObject) && (manager is IMetaDataCheck))
                {
                    ((IMetaDataCheck)manager).MetaDataCheck = metaDataCheck;
                }
                else if ((manager is IEditableCollection) && (manager is IMetaDataCheck))
                {
                    ((IMetaDataCheck)manager).SetMetaDataCheck(metaDataCheck);
                }
            }
            // Rules are checked again only after every child has the new check, so rules that read
            // MetaDataCheck see the new value throughout.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Gets a value indicating whether the user can execute this method.
        /// </summary>
        /// <returns>
        /// This base class always returns true, granting
        /// permission to execute any method.
        /// </returns>
        public override bool CanExecuteMethod(IMemberInfo method)
        {
            // Every authorization check in this class always grants access, so any restriction has
            // to be added by a subclass that overrides these methods.
            return true;
        }

        /// <summary>
        /// Gets a value indicating whether the user can execute this method.
        /// </summary>
        /// <param name="methodName"></param>
        /// <returns>
        /// This base class always returns true, granting
        /// permission to execute any method.
        /// </returns>
        public override bool CanExecuteMethod(string methodName)
        {
            return true;
        }

        /// <summary>
        /// Gets a value indicating whether the user can
        /// read the specified property.
        /// </summary>
        /// <param name="property"></param>
        /// <returns>
        /// This base class always returns true, granting
        /// permission to read any property.
        /// </returns>
        public override bool CanReadProperty(IPropertyInfo property)
        {
            return true;
        }

        /// <summary>
        /// Gets a value indicating whether the user can
        /// change the specified property.
        /// </summary>
        /// <param name="property"></param>
        /// <returns>
        /// This base class always returns true, granting
        /// permission to change any property.
        /// </returns>
        public override bool CanWriteProperty(IPropertyInfo property)
        {
            return true;
        }

        /// <summary>
        /// Save this business object.
        /// </summary>
        /// <returns></returns>
        public virtual T Save()
        {
            try
            {
                //After saving a child controller the original value maps collection will be wiped
                OriginalValueMaps = new MobileDictionary<string, IDataField>();

                // Saving with false means the save is not forced to an update. The map is replaced
                // before this call, so it is empty even if the save throws.
                return base.Save(false);
            }
            catch (AggregateException ex)
            {
                // The first inner exception of an AggregateException is rethrown so that callers
                // catch the real failure instead of the wrapper. Any further inner exceptions are
                // dropped, and the stack trace of the rethrown exception starts here.
                if (ex.InnerExceptions.Count > 0)
                {
                    throw ex.InnerExceptions[0];
                }
                else
                {
                    // An AggregateException with no inner exceptions is rethrown unchanged.
                    throw;
                }
            }
        }

        /// <summary>
        /// Returns the broken rules of this object together with those of its child objects and of
        /// the items of its child collections, all the way down the graph.
        /// </summary>
        public Csla.Rules.BrokenRulesCollection GetAllBrokenRules()
        {
            var allBrokenRules = new Csla.Rules.BrokenRulesCollection();
            foreach (var rule in this.BrokenRulesCollection)
            {
                allBrokenRules.Add(rule);
            }

            foreach (object child in this.FieldManager.GetChildren())
            {
                var items = child is IGetAllBrokenRules ? new[] { child } : child as System.Collections.IEnumerable;
                if (items == null)
                {
                    continue;
                }

                foreach (object item in items)
                {
                    if (item is IGetAllBrokenRules itemRules)
                    {
                        foreach (var rule in itemRules.GetAllBrokenRules())
                        {
                            allBrokenRules.Add(rule);
                        }
                    }
                }
            }

            return allBrokenRules;
        }

        /// <summary>
        /// Setups the suppress rule check.
        /// </summary>
        /// <param name="bSuppressRuleCheck">if set to <c>true</c> [b suppress rule check].</param>
        public void SetupSuppressRuleCheck(bool bSuppressRuleCheck)
        {
            //set suppress rule
            this.BusinessRules.SuppressRuleChecking = bSuppressRuleCheck;

            //Cascade suppress rule
            foreach (object manager in this.FieldManager.GetChildren())
            {
                if ((manager is IEditableBusinessObject) && (manager is IMetaDataCheck))
                {
                    // Children are reached by name through CPUtilities.CallByName rather than
                    // through an interface, so any child that passes these type tests must expose
                    // a public SetupSuppressRuleCheck(bool) method.
                    CPUtilities.CallByName(manager, "SetupSuppressRuleCheck", CallType.Method, new object[] { bSuppressRuleCheck });
                }
                else if ((manager is IEditableCollection) && (manager is IMetaDataCheck))
                {
                    CPUtilities.CallByName(manager, "SetupSuppressRuleCheck", CallType.Method, new object[] { bSuppressRuleCheck });
                }
            }

            //Call private instance method to clear all the broken rules.
            if (bSuppressRuleCheck)
            {
                // The private broken-rules field is set to null by reflection so that rules which
                // were already broken do not stay reported once checking is suppressed. This
                // relies on BusinessRules holding an instance field named "_brokenRules"; if that
                // name is not found, fi is null and SetValue throws.
                FieldInfo fi = this.BusinessRules.GetType().GetField("_brokenRules", BindingFlags.NonPublic | BindingFlags.Instance);
                fi.SetValue(this.BusinessRules, null);
            }
            // Runs after suppression has been set here and cascaded to the children, so the check
            // sees the new setting on the whole object graph.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Adds the business rule check properties.
        /// </summary>
        /// <param name="PropertySetName">Name of the property set.</param>
        protected internal virtual void AddBusinessRuleCheckProperties(string PropertySetName)
        {
            if (BusinessRulesCheckProperties == null)
            {
                // Creates the dictionary only when it is missing, so entries that already exist
                // are kept.
                BusinessRulesCheckProperties = new MobileDictionary<string, string>();
            }
        }

        /// <summary>
        /// Child_s the on data portal exception.
        /// </summary>
        /// <param name="e">The e.</param>
        /// <param name="ex">The ex.</param>
        protected override void Child_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            //If this exception is not a warning exception then need to log as an exception
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                // The policy is given the outer exception. Its return value is ignored, so the
                // base handler below always runs.
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.Child_OnDataPortalException(e, ex);
        }

        /// <summary>
        /// DataPortal_s the on data portal exception.
        /// </summary>
        /// <param name="e">The e.</param>
        /// <param name="ex">The ex.</param>
        protected override void DataPortal_OnDataPortalException(DataPortalEventArgs e, Exception ex)
        {
            //If this exception is not a warning exception then need to log as an exception
            if (!ex.InnerException.GetType().BaseType.Equals(typeof(WarningException)))
            {
                // Follows the same warning rule as Child_OnDataPortalException, applied to root
                // data portal calls.
                ExceptionPolicy.HandleException(ex, "Business Object Policy");
            }

            base.DataPortal_OnDataPortalException(e, ex);
        }

        /// <summary>
        /// Initialize all the Identity fields to empty.
        /// </summary>
        protected void InitializeIdentityFields()
        {
            // Only properties whose type is exactly one of the five IdentityField types handled
            // below are reset. Other properties, and subclasses of IdentityField, are left as they
            // are.
            List<IPropertyInfo> propList = FieldManager.GetRegisteredProperties();
            foreach (IPropertyInfo prop in propList)
            {
                if (prop.Type.Equals(typeof(IdentityField<string>)))
                {
                    // LoadProperty is used so that resetting does not raise change events or add
                    // entries to OriginalValueMaps.
                    LoadProperty((PropertyInfo<IdentityField<string>>)prop, new IdentityField<string>(string.Empty));
                }
                else if (prop.Type.Equals(typeof(IdentityField<Guid>)))
                {
                    LoadProperty((PropertyInfo<IdentityField<Guid>>)prop, new IdentityField<Guid>(Guid.Empty));
                }
                else if (prop.Type.Equals(typeof(IdentityField<Guid?>)))
                {
                    // A nullable Guid identity is set to Guid.Empty rather than null, while a
                    // nullable int identity is built with the parameterless constructor.
                    LoadProperty((PropertyInfo<IdentityField<Guid?>>)prop, new IdentityField<Guid?>(Guid.Empty));
                }
                else if (prop.Type.Equals(typeof(IdentityField<int>)))
                {
                    LoadProperty((PropertyInfo<IdentityField<int>>)prop, new IdentityField<int>(0));
                }
                else if (prop.Type.Equals(typeof(IdentityField<int?>)))
                {
                    LoadProperty((PropertyInfo<IdentityField<int?>>)prop, new IdentityField<int?>());
                }
            }
        }

        /// <summary>
        /// Runs when setting a <see cref="T:System.Reflection.PropertyInfo`1" /> to indicate that the
        /// value is about to be changed.
        /// </summary>
        /// <param name="propertyInfo"></param>
        protected override void OnPropertyChanging(IPropertyInfo propertyInfo)
        {
            //Call base class to fire the event
            base.OnPropertyChanging(propertyInfo);

            //Check if it is a special property that we need to skip
            if (string.Compare("MetaDataCheck", propertyInfo.Name, true) != 0 &&
                string.Compare("ExternalClient", propertyInfo.Name, true) != 0 &&
                string.Compare("webPassword", propertyInfo.Name, true) != 0 &&
                string.Compare("PropertySetName", propertyInfo.Name, true) != 0 &&
                string.Compare("SuppressRuleCheck", propertyInfo.Name, true) != 0)
            {
                // The map can be null at this point, for example after something sets
                // OriginalValueMaps to null.
                if (OriginalValueMaps == null)
                {
                    OriginalValueMaps = new MobileDictionary<string, IDataField>();
                }

                if (EnableOrigianlValueTrack)
                {
                    if (!OriginalValueMaps.ContainsKey(propertyInfo.Name))
                    {
                        // Double-checked locking: the outer ContainsKey skips the lock when the
                        // name is already recorded, and this inner check stops two threads that
                        // both passed it from adding the same key twice, which would throw. The
                        // lock is static, so it is shared by every instance of every closed
                        // generic type built from this class.
                        lock (_threadLock)
                        {
                            // Only the first change is recorded while tracking is on, so later
                            // edits never overwrite the value the property held before any change.
                            if (!OriginalValueMaps.ContainsKey(propertyInfo.Name))
                            {
                                OriginalValueMaps.Add(propertyInfo.Name, GetDataField(propertyInfo));
                            }
                        }
                    }
                }
                else
                {
                    // With tracking off, the value just before the latest change replaces any
                    // earlier entry, so the map holds at most one step of history per property.
                    if (OriginalValueMaps.ContainsKey(propertyInfo.Name))
                    {
                        OriginalValueMaps[propertyInfo.Name] = GetDataField(propertyInfo);
                    }
                    else
                    {
                        lock (_threadLock)
                        {
                            if (!OriginalValueMaps.ContainsKey(propertyInfo.Name))
                            {
                                OriginalValueMaps.Add(propertyInfo.Name, GetDataField(propertyInfo));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Handle exceptions that are thrown in asynchronous event handlers.
        /// </summary>
        /// <param name="error">Event args</param>
        protected override void OnUnhandledAsyncException(ErrorEventArgs error)
        {
            // Asynchronous failures are always sent to the policy first, with no warning filter,
            // before the base handler runs.
            ExceptionPolicy.HandleException(error.Error, "Business Object Policy");
            base.OnUnhandledAsyncException(error);
        }

        /// <summary>
        /// Runs after a PropertyInfo has been set to notify
        /// interested objects that the value has changed.
        /// </summary>
        /// <param name="property">Property name</param>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // An identity field whose Id ends up equal to its recorded original is treated as
            // unchanged, so its entry is dropped. IsIdentityFieldIdEqual indexes OriginalValueMaps
            // directly, so this assumes OnPropertyChanging has already added an entry for this
            // property; the skipped names never get one.
            if (IsIdentityField(property) && IsIdentityFieldIdEqual(property))
            {
                OriginalValueMaps.Remove(property.Name);
            }

            //If the normal property has the original value assigned then remove it from the original value map
            if (!EnableOrigianlValueTrack && OriginalValueMaps.ContainsKey(property.Name))
            {
                OriginalValueMaps.Remove(property.Name);
            }

            //Call base to fire the event
            base.PropertyHasChanged(property);
        }

        #region Private Methods

        /// <summary>
        /// Gets the data field.
        /// </summary>
        /// <param name="propertyInfo">The property info.</param>
        /// <returns>IDataField.</returns>
        private IDataField GetDataField(IPropertyInfo propertyInfo)
        {
            // Types not listed below give null, and null is then stored in the map as the original
            // value for that property.
            IDataField returnValue = null;
            object readField = ReadProperty(propertyInfo);
            Type type = propertyInfo.Type;

            // Identity fields are stored by reference to the existing IdentityField object. Other
            // types are wrapped in a new DataField holding the value read now.
            if (!IsIdentityField(propertyInfo))
            {
                if (type.Equals(typeof(string)))
                {
                    returnValue = new DataField<string>((string)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(DateTime)))
                {
                    returnValue = new DataField<DateTime>((DateTime)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(DateTime?)))
                {
                    returnValue = new DataField<DateTime?>((DateTime?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(SmartDate)))
                {
                    returnValue = new DataField<SmartDate>((SmartDate)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(Guid)))
                {
                    returnValue = new DataField<Guid>((Guid)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(Guid?)))
                {
                    returnValue = new DataField<Guid?>((Guid?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(byte)))
                {
                    returnValue = new DataField<byte>((byte)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(byte?)))
                {
                    returnValue = new DataField<byte?>((byte?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(short)))
                {
                    returnValue = new DataField<short>((short)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(short?)))
                {
                    returnValue = new DataField<short?>((short?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(int)))
                {
                    returnValue = new DataField<int>((int)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(int?)))
                {
                    returnValue = new DataField<int?>((int?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(long)))
                {
                    returnValue = new DataField<long>((long)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(long?)))
                {
                    returnValue = new DataField<long?>((long?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(decimal)))
                {
                    returnValue = new DataField<decimal>((decimal)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(decimal?)))
                {
                    returnValue = new DataField<decimal?>((decimal?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(float)))
                {
                    returnValue = new DataField<float>((float)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(float?)))
                {
                    returnValue = new DataField<float?>((float?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(double)))
                {
                    returnValue = new DataField<double>((double)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(double?)))
                {
                    returnValue = new DataField<double?>((double?)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(bool)))
                {
                    returnValue = new DataField<bool>((bool)ReadProperty(propertyInfo));
                }
                else if (type.Equals(typeof(bool?)))
                {
                    returnValue = new DataField<bool?>((bool?)ReadProperty(propertyInfo));
                }
            }
            else
            {
                if (type.Equals(typeof(IdentityField<string>)))
                {
                    returnValue = new DataField<IdentityField<string>>((IdentityField<string>)readField);
                }
                else if (type.Equals(typeof(IdentityField<Guid>)))
                {
                    returnValue = new DataField<IdentityField<Guid>>((IdentityField<Guid>)readField);
                }
                else if (type.Equals(typeof(IdentityField<Guid?>)))
                {
                    returnValue = new DataField<IdentityField<Guid?>>((IdentityField<Guid?>)readField);
                }
                else if (type.Equals(typeof(IdentityField<int>)))
                {
                    returnValue = new DataField<IdentityField<int>>((IdentityField<int>)readField);
                }
                else if (type.Equals(typeof(IdentityField<int?>)))
                {
                    returnValue = new DataField<IdentityField<int?>>((IdentityField<int?>)readField);
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Determines whether [is identity field] [the specified property].
        /// </summary>
        /// <param name="property">The property.</param>
        /// <returns>bool.</returns>
        private bool IsIdentityField(IPropertyInfo property)
        {
            object readField = ReadProperty(property);
            Type type = property.Type;

            if (type.Equals(typeof(IdentityField<string>)) ||
                type.Equals(typeof(IdentityField<Guid>)) ||
                type.Equals(typeof(IdentityField<Guid?>)) ||
                type.Equals(typeof(IdentityField<int>)) ||
                type.Equals(typeof(IdentityField<int?>)))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Determines whether [is identity field id equal] [the specified property].
        /// </summary>
        /// <param name="property">The property.</param>
        /// <returns>bool.</returns>
        private bool IsIdentityFieldIdEqual(IPropertyInfo property)
        {
            object readField = ReadProperty(property);
            Type type = property.Type;

            if (type.Equals(typeof(IdentityField<string>)))
            {
                // Two identity values are equal when both are null, or when both are present and
                // have equal Ids. A null on only one side means they are not equal.
                if (((IdentityField<string>)readField) != null && ((IdentityField<string>)OriginalValueMaps[property.Name].Value) != null)
                {
                    return (((IdentityField<string>)readField).Id == ((IdentityField<string>)OriginalValueMaps[property.Name].Value).Id);
                }
                else
                {
                    if (((IdentityField<string>)readField) == null && ((IdentityField<string>)OriginalValueMaps[property.Name].Value) == null)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            else if (type.Equals(typeof(IdentityField<Guid>)))
            {
                if (((IdentityField<Guid>)readField) != null && ((IdentityField<Guid>)OriginalValueMaps[property.Name].Value) != null)
                {
                    return (((IdentityField<Guid>)readField).Id == ((IdentityField<Guid>)OriginalValueMaps[property.Name].Value).Id);
                }
                else
                {
                    if (((IdentityField<Guid>)readField) == null && ((IdentityField<Guid>)OriginalValueMaps[property.Name].Value) == null)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }

            }
            else if (type.Equals(typeof(IdentityField<Guid?>)))
            {
                if (((IdentityField<Guid?>)readField) != null && ((IdentityField<Guid?>)OriginalValueMaps[property.Name].Value) != null)
                {
                    var thisId = ((IdentityField<Guid?>)readField).Id;
                    var originalId = ((IdentityField<Guid?>)OriginalValueMaps[property.Name].Value).Id;

                    // For nullable Guid Ids, a missing value on both sides counts as equal, and a
                    // missing value on one side only does not. For example, null compared with
                    // Guid.Empty gives false.
                    if (thisId.HasValue != originalId.HasValue) return false;      // one has a value, the other doesn't
                    if (!thisId.HasValue) return true;    // neither has a value

                    return (thisId.GetValueOrDefault() == originalId.GetValueOrDefault());
                }
                else
                {
                    if (((IdentityField<Guid?>)readField) == null && ((IdentityField<Guid?>)OriginalValueMaps[property.Name].Value) == null)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            else if (type.Equals(typeof(IdentityField<int>)))
            {
                if (((IdentityField<int>)readField) != null && ((IdentityField<int>)OriginalValueMaps[property.Name].Value) != null)
                {
                    return (((IdentityField<int>)readField).Id == ((IdentityField<int>)OriginalValueMaps[property.Name].Value).Id);
                }
                else
                {
                    if (((IdentityField<int>)readField) == null && ((IdentityField<int>)OriginalValueMaps[property.Name].Value) == null)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            else if (type.Equals(typeof(IdentityField<int?>)))
            {
                if (((IdentityField<int?>)readField) != null && ((IdentityField<int?>)OriginalValueMaps[property.Name].Value) != null)
                {
                    var thisId = ((IdentityField<int?>)readField).Id;
                    var originalId = ((IdentityField<int?>)OriginalValueMaps[property.Name].Value).Id;

                    // HasValue is compared as well as the value, so null and 0 count as different
                    // even though GetValueOrDefault gives 0 for both.
                    return (thisId.GetValueOrDefault() == originalId.GetValueOrDefault() && thisId.HasValue == originalId.HasValue);
                }
                else
                {
                    if (((IdentityField<int?>)readField) == null && ((IdentityField<int?>)OriginalValueMaps[property.Name].Value) == null)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }

            }
            else
            {
                return false;
            }
        }

        #endregion

        #region Albezo Business Rules

        /// <summary>
        /// Exposes the protected FieldManager publicly so callers outside the class hierarchy can
        /// reach the field data.
        /// </summary>
        public Csla.Core.FieldManager.FieldDataManager FieldDataManager {
            get { return base.FieldManager; }
        }
        #endregion

        #region Static Properties

        protected static PropertyInfo<MobileDictionary<string, string>> BusinessRulesCheckPropertiesProperty =
            RegisterProperty<MobileDictionary<string, string>>(
            c => c.BusinessRulesCheckProperties,
            "BusinessRulesCheckProperties",
            new MobileDictionary<string, string>());

        /// <summary>
        /// Registered with an empty friendly name and a default of true, so unless it is changed,
        /// only the first original value of each property is kept.
        /// </summary>
        protected static PropertyInfo<bool> EnableOrigianlValueTrackProperty =
            RegisterProperty<bool>(c => c.EnableOrigianlValueTrack, "", true);

        protected static PropertyInfo<bool> ExternalClientProperty =
            RegisterProperty<bool>(p => p.ExternalClient);

        protected static PropertyInfo<CPMetadataCheck> MetaDataCheckProperty =
            RegisterProperty<CPMetadataCheck>(p => p.MetaDataCheck);

        protected static PropertyInfo<MobileDictionary<string, IDataField>> OriginalValueMapsProperty =
            RegisterProperty<MobileDictionary<string, IDataField>>(c => c.OriginalValueMaps, "OriginalValueMaps",
                new MobileDictionary<string, IDataField>());

        protected static PropertyInfo<string> PropertySetNameProperty =
            RegisterProperty<string>(c => c.PropertySetName);

        protected static PropertyInfo<bool> SuppressRuleCheckProperty =
            RegisterProperty<bool>(c => c.SuppressRuleCheck);

        #endregion

        #region Properties

        /// <summary>
        ///     Gets or sets a map of the field values.
        /// </summary>
        /// <value>The value.</value>
        public MobileDictionary<string, IDataField> OriginalValueMaps
        {
            get { return GetProperty(OriginalValueMapsProperty); }
            set { SetProperty(OriginalValueMapsProperty, value); }
        }

        /// <summary>
        ///     Gets or sets the name of the property set.
        /// </summary>
        /// <value>The name of the property set.</value>
        public string PropertySetName
        {
            get { return GetProperty(PropertySetNameProperty); }
            set
            {
                SetProperty(PropertySetNameProperty, value);
                // Called after the name is stored. The base version only makes sure
                // BusinessRulesCheckProperties exists; overrides can fill it for the given
                // property set.
                AddBusinessRuleCheckProperties(value);
            }
        }

        /// <summary>
        /// Singleton object for thread locking.
        /// </summary>
        private static readonly object _threadLock = new object();

        #endregion
    }
}

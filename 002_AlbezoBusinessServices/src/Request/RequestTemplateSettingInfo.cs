#region using
using System;
using System.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
#endregion

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// This class contains resource level information about the request templates
    /// </summary>
    [Serializable]
    public class RequestTemplateSettingInfo : CPReadOnlyBase<RequestTemplateSettingInfo>
    {
        #region property registrations
        /// <summary>
        /// The template id is held as an IdentityField so the id and its display name travel
        /// together; see the matching reader call in Child_Fetch.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> RequestTemplateIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.RequestTemplateId);
        public static readonly PropertyInfo<bool> DefaultTemplateProperty = RegisterProperty<bool>(p => p.DefaultTemplate);
        public static readonly PropertyInfo<bool> PromptForTemplateProperty = RegisterProperty<bool>(p => p.PromptForTemplate);
        public static readonly PropertyInfo<bool> DefaultForCreateProperty = RegisterProperty<bool>(p => p.DefaultForCreate);
        public static readonly PropertyInfo<bool> MandatoryForCreateProperty = RegisterProperty<bool>(p => p.MandatoryForCreate);
        /// <summary>
        /// The priorities are held as int although the reader loads them with GetInt16, so the
        /// column type limits them to the Int16 range.
        /// </summary>
        public static readonly PropertyInfo<int> PriorityForCreateProperty = RegisterProperty<int>(p => p.PriorityForCreate);
        public static readonly PropertyInfo<bool> DefaultForEditProperty = RegisterProperty<bool>(p => p.DefaultForEdit);
        public static readonly PropertyInfo<bool> MandatoryForEditProperty = RegisterProperty<bool>(p => p.MandatoryForEdit);
        public static readonly PropertyInfo<int> PriorityForEditProperty = RegisterProperty<int>(p => p.PriorityForEdit);
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public static readonly PropertyInfo<bool> IsSystemLevelProperty = RegisterProperty<bool>(p => p.IsSystemLevel);
        public static readonly PropertyInfo<bool> IsResourceCanDefaultProperty = RegisterProperty<bool>(p => p.IsResourceCanDefault);
        public static readonly PropertyInfo<bool> HideRequestDetailsProperty = RegisterProperty<bool>(p => p.HideRequestDetails);
        public static readonly PropertyInfo<string> DescriptionMappingUdFfieldProperty = RegisterProperty<string>(p => p.DescriptionMappingUDFfield);
        #endregion

        #region properties
        /// <summary>
        /// Gets the Id of the request template
        /// </summary>
        public IdentityField<Guid> RequestTemplateId
        {
            get { return GetProperty<IdentityField<Guid>>(RequestTemplateIdProperty); }
        }

        /// <summary>
        /// Gets value of the flag for the request template that is a default one for administrator
        /// </summary>
        public bool DefaultTemplate
        {
            get { return GetProperty<bool>(DefaultTemplateProperty); }
        }

        /// <summary>
        /// Gets flag if it is necessary to ask a user to specify a template before the creation
        /// </summary>
        public bool PromptForTemplate
        {
            get { return GetProperty<bool>(PromptForTemplateProperty); }
        }

        /// <summary>
        /// Gets flag if the template can be default for the creation
        /// </summary>
        public bool DefaultForCreate
        {
            get { return GetProperty<bool>(DefaultForCreateProperty); }
        }

        /// <summary>
        /// Gets flag if the template is mandatory for the creation
        /// </summary>
        public bool MandatoryForCreate
        {
            get { return GetProperty<bool>(MandatoryForCreateProperty); }
        }

        /// <summary>
        /// Gets the priority order of the creation
        /// </summary>
        public int PriorityForCreate
        {
            get { return GetProperty<int>(PriorityForCreateProperty); }
        }

        /// <summary>
        /// Gets the flag if the template is default for the edit
        /// </summary>
        public bool DefaultForEdit
        {
            get { return GetProperty<bool>(DefaultForEditProperty); }
        }

        /// <summary>
        /// Gets the flag if the template is mandatory for the edit
        /// </summary>
        public bool MandatoryForEdit
        {
            get { return GetProperty<bool>(MandatoryForEditProperty); }
        }

        /// <summary>
        /// Gets the priority of the edit of the template
        /// </summary>
        public int PriorityForEdit
        {
            get { return GetProperty<int>(PriorityForEditProperty); }
        }

        /// <summary>
        /// Gets the id of the resource for that the properties are changing
        /// </summary>
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty<IdentityField<Guid>>(ResourceIdProperty); }
        }

        /// <summary>
        /// Gets if template is a trans-project template
        /// </summary>
        public bool IsSystemLevel
        {
            get { return GetProperty<bool>(IsSystemLevelProperty); }
        }

        /// <summary>
        /// Gets if user/resource can set this template as default fot own 
        /// </summary>
        public bool IsResourceCanDefault
        {
            get { return GetProperty<bool>(IsResourceCanDefaultProperty); }
        }

        /// <summary>
        /// Gets if the request detail should be hidden
        /// </summary>
        public bool HideRequestDetails
        {
            get { return GetProperty<bool>(HideRequestDetailsProperty); }
        }

        /// <summary>
        /// Gets a mapping between the description of the request and a udf field for the request
        /// </summary>
        public string DescriptionMappingUDFfield
        {
            get { return GetProperty<string>(DescriptionMappingUdFfieldProperty); }
        }
        #endregion

        #region fetch
        /// <summary>
        /// This internal method created to Fetch a new object with this child
        /// </summary>
        /// <param name="reader">The <see cref="CPSafeDataReader"/> containing the information about the state of the object</param>
        /// <returns>An object representing the <see cref="RequestTemplateSettingInfo"/></returns>
        internal static RequestTemplateSettingInfo GetRequestTemplateInfo(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<RequestTemplateSettingInfo>(reader);
        }

        /// <summary>
        /// This method loads a new RequestTemplateSettings child object.
        /// </summary>
        /// <param name="reader">The <see cref="CPSafeDataReader"/> containing the information about the state of the object</param>
        /// <remarks>This method fetch information about a current templates that is applicable for the user and possibility 
        /// to setup the template settings such as default temaplte, priority, Default/Mandatory for create and other ones</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // The identity field pairs the RequestTemplateId column with TemplateName, so both
            // columns must be present in the result set.
            LoadProperty(RequestTemplateIdProperty, reader.GetIdentityField("RequestTemplateId", "TemplateName"));
            LoadProperty(DefaultTemplateProperty, reader.GetBoolean("DefaultTemplate"));
            LoadProperty(PromptForTemplateProperty, reader.GetBoolean("PromptForTemplate"));
            LoadProperty(DefaultForCreateProperty, reader.GetBoolean("DefaultForCreate"));
            LoadProperty(MandatoryForCreateProperty, reader.GetBoolean("MandatoryForCreate"));
            // This is read with GetInt16, so the column must be a smallint-compatible type; a
            // wider integer column would make this read fail.
            LoadProperty(PriorityForCreateProperty, reader.GetInt16("PriorityForCreate"));
            LoadProperty(DefaultForEditProperty, reader.GetBoolean("DefaultForEdit"));
            LoadProperty(MandatoryForEditProperty, reader.GetBoolean("MandatoryForEdit"));
            LoadProperty(PriorityForEditProperty, reader.GetInt16("PriorityForEdit"));
            // The resource identity is built from three columns, ResourceId, Name and
            // AlternateName, and all three must be present in every row.
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "Name", "AlternateName"));
            // The column name IsSystemLevelTemplate differs from the property name IsSystemLevel;
            // keep both the same when the query changes.
            LoadProperty(IsSystemLevelProperty, reader.GetBoolean("IsSystemLevelTemplate"));
            LoadProperty(IsResourceCanDefaultProperty, reader.GetBoolean("IsResourceCanDefault"));
            LoadProperty(HideRequestDetailsProperty, reader.GetBoolean("HideRequestDetails"));
            // Column names here must match the stored procedure output exactly, including the
            // casing used in DescriptionMappingUDFfield.
            LoadProperty(DescriptionMappingUdFfieldProperty, reader.GetString("DescriptionMappingUDFfield"));
        }
        #endregion
    }
}

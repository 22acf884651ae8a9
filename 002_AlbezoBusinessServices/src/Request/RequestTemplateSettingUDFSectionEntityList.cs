#region using
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
#endregion

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// The list holds the hide/show settings for the UDF sections of one request template.
    /// </summary>
    [Serializable]
    public class RequestTemplateSettingUDFSectionEntityList : CPBusinessListBase<RequestTemplateSettingUDFSectionEntityList, RequestTemplateSettingUDFSectionEntity>
    {
        #region constructors
        /// <summary>
        /// Create a new RequestTemplateSettingUDFSectionEntityList child object.
        /// </summary>
        public RequestTemplateSettingUDFSectionEntityList()
        {
            // Marked as a child, so the list is saved only as part of its parent template.
            MarkAsChild();
        }
        #endregion

        #region create
        /// <summary>
        /// This method is called when a new RequestTemplateSettingUDFSectionEntityList child object is being created.
        /// </summary>
        /// <returns>A new <see cref="RequestTemplateSettingUDFSectionEntity" />.</returns>
        public RequestTemplateSettingUDFSectionEntity NewRequestTemplateUDFSection()
        {
            // Parent is cast to RequestTemplateSettingEntity, so this works only while the list
            // belongs to such a parent; any other parent throws an InvalidCastException.
            RequestTemplateSettingUDFSectionEntity item = DataPortal.CreateChild<RequestTemplateSettingUDFSectionEntity>(new SingleCriteria<RequestTemplateSettingUDFSectionEntity, RequestTemplateSettingEntity>((RequestTemplateSettingEntity)Parent));
            Add(item);
            return item;
        }

        /// <summary>
        /// This method is called when a new RequestTemplateSettingUDFSectionEntityList child object is being created.
        /// </summary>
        /// <returns>A  <see cref="RequestTemplateSettingUDFSectionEntityList" /> containing the empty list</returns>
        internal static RequestTemplateSettingUDFSectionEntityList NewRequestTemplateUDFSectionList()
        {
            return new RequestTemplateSettingUDFSectionEntityList();
        }
        #endregion

        #region methods
        /// <summary>
        /// Finds the UDF Section by id
        /// </summary>
        /// <param name="id">The id of the <see cref="RequestTemplateSettingUDFSectionEntity"/></param>
        /// <returns>A <see cref="RequestTemplateSettingUDFSectionEntity"/> object with the indicated id</returns>
        public RequestTemplateSettingUDFSectionEntity FindItemByUDFSection(Guid id)
        {
            // A linear scan that returns the first match, or null when no section has the given
            // id.
            foreach (RequestTemplateSettingUDFSectionEntity udfSection in this)
            {
                if (udfSection.UDFSection.Id.Equals(id))
                {
                    return udfSection;
                }
            }
            return null;
        }
        #endregion

        #region fetch
        /// <summary>
        /// This internal method created to Fetch a new object with this child list
        /// </summary>
        /// <param name="reader">The <see cref="SafeDataReader"/> containing the information about the state of the object</param>
        /// <returns>An object representing the <see cref="RequestTemplateSettingUDFSectionEntityList"/></returns>
        internal static RequestTemplateSettingUDFSectionEntityList GetRequestTemplateUDFSections(SafeDataReader reader)
        {
            // The parameter type is SafeDataReader, but Child_Fetch takes CPSafeDataReader, so the
            // reader passed in must be the CPSafeDataReader type.
            return DataPortal.FetchChild<RequestTemplateSettingUDFSectionEntityList>(reader);
        }

        /// <summary>
        /// This method loads a new RequestTemplateSettingUDFSectionEntityList child object.
        /// </summary>
        /// <param name="reader">The <see cref="CPSafeDataReader"/> containing the information about the state of the object</param>
        /// <remarks>This method fetches a UDF sections setting for the request template</remarks>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Change events are off while loading and come back on afterwards; unlike the info
            // list, this list stays editable.
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(RequestTemplateSettingUDFSectionEntity.GetRequestTemplateUDFSection(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}

using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a System.Collections.Generic.IList&lt;T&gt; of mapping UDF
    /// objects.
    /// </summary>
    [Serializable()]
    public class MappingUDFNameValueList : CPNameValueListBase<string, string>
    {
        #region Factory Methods

        /// <summary>
        /// Returns all MappingUDFNameValueList. 
        /// </summary>
        /// <param name="entity">Entity.</param>
        /// <param name="fields">Fields</param>   
        /// <param name="language">Language of caption</param>  
        /// <param name="bITDFlag">Is it for IT Management</param> 
        /// <param name="resourceId">ResourceId of the resource currently logged in</param>  
        public static MappingUDFNameValueList GetList(string entity, string fields, string language, Boolean bITDFlag, Guid resourceId, string entityType)
        {
            // entityType is passed through to the stored procedure as it is; which rows come back
            // for each flag and value is decided there, not in this class.
            return DataPortal.Fetch<MappingUDFNameValueList>(new CriteriaGetList(entity, fields, language, bITDFlag, resourceId, entityType));
        }

        #endregion

        #region Data Access

        /// <summary>
        /// Called by Csla.DataPortal when fetching an object.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetList criteria)
        {
            // turn off list-changed events
            this.RaiseListChangedEvents = false;
            // temporarily allow changes
            this.IsReadOnly = false;
            String sCaption;
            var db = CPUtilities.CreateDatabase();
            // All filtering by entity, fields, language, flag, resource and entity type happens
            // inside GetValidUDFFieldAttributes; this method only maps the rows it returns.
            using (var cmd = CPUtilities.GetStoredProcCommand(db, "GetValidUDFFieldAttributes"))
            {

                db.AddInParameter(cmd, "@entity", System.Data.DbType.String, criteria.Entity);
                db.AddInParameter(cmd, "@fields", System.Data.DbType.String, criteria.Fields);
                db.AddInParameter(cmd, "@language", System.Data.DbType.String, criteria.Language);
                db.AddInParameter(cmd, "@bITDFlag", System.Data.DbType.Boolean, criteria.BITDFlag);
                db.AddInParameter(cmd, "@resourceId", System.Data.DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@entityType", System.Data.DbType.String, criteria.EntityType);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        // An empty caption falls back to the field name, so every entry shows some
                        // text even when no caption exists for the requested language.
                        if (dr.GetString("Caption") != "")
                        {
                            sCaption = dr.GetString("Caption");
                        }
                        else
                        {
                            sCaption = dr.GetString("Field");
                        }
                        // The field name is the key, so callers look captions up by field.
                        this.Add(new NameValuePair(dr.GetString("Field"), sCaption));

                    }
                }
            }
            // allow change notification
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Critiria

        /// <summary>
        /// Criteria required to get the list for IT Management. 
        /// </summary>       
        /// <param name="entity">entity. N/A</param>
        /// <param name="fields">fields. </param>  
        /// <param name="language">language. Language of caption</param>  
        /// <param name="bITDFlag">BITD flag. Is it for IT Management</param> 
        [Serializable()]
        protected internal class CriteriaGetList : CPCriteriaBase<CriteriaGetList>
        {
            #region Properties


            /// <summary>
            /// The entity.
            /// </summary>
            public static readonly PropertyInfo<string> EntityProperty = RegisterProperty<string>((Expression<Func<CriteriaGetList, object>>)(c => c.Entity));

            /// <summary>
            /// The fields.
            /// </summary>
            public static readonly PropertyInfo<string> FieldsProperty = RegisterProperty<string>((Expression<Func<CriteriaGetList, object>>)(c => c.Fields));

            /// <summary>
            /// The language.
            /// </summary>
            public static readonly PropertyInfo<string> LanguageProperty = RegisterProperty<string>((Expression<Func<CriteriaGetList, object>>)(c => c.Language));

            /// <summary>
            /// Is IT Managment.
            /// </summary>
            public static readonly PropertyInfo<bool> BITDFlagProperty = RegisterProperty<Boolean>((Expression<Func<CriteriaGetList, object>>)(c => c.BITDFlag));

            /// <summary>
            /// The Resource Id.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>((Expression<Func<CriteriaGetList, object>>)(c => c.ResourceId));

            /// <summary>
            /// The entity type.
            /// </summary>
            public static readonly PropertyInfo<string> EntityTypeProperty = RegisterProperty<string>((Expression<Func<CriteriaGetList, object>>)(c => c.EntityType));


            #endregion

            #region Property Get & Set


            /// <summary>
            /// The entity.
            /// </summary>
            internal string Entity
            {
                get { return ReadProperty(EntityProperty); }
                set { LoadProperty(EntityProperty, value); }
            }

            /// <summary>
            /// The fields.
            /// </summary>
            internal string Fields
            {
                get { return ReadProperty(FieldsProperty); }
                set { LoadProperty(FieldsProperty, value); }
            }

            /// <summary>
            /// The langauge for the caption.
            /// </summary>
            internal string Language
            {
                get { return ReadProperty(LanguageProperty); }
                set { LoadProperty(LanguageProperty, value); }
            }

            /// <summary>
            /// Is IT Managment.
            /// </summary>
            internal Boolean BITDFlag
            {
                get { return ReadProperty(BITDFlagProperty); }
                set { LoadProperty(BITDFlagProperty, value); }
            }

            /// <summary>
            /// The Resource Id.
            /// </summary>
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// The EntityType is it for PRoject or Resource.
            /// </summary>
            internal string EntityType
            {
                get { return ReadProperty(EntityTypeProperty); }
                set { LoadProperty(EntityTypeProperty, value); }
            }

            #endregion
            #region Constructors

            /// <summary>
            /// Creates a criteria. (DO NOT USE this default constructor)
            /// </summary>
            internal CriteriaGetList()
            {

            }

            /// <summary>
            /// The common criteria.
            /// </summary>
            /// <param name="entity">Entity. N/A</param>
            /// <param name="fields">Fields</param>   
            /// <param name="language">Language of caption</param>  
            /// <param name="bITDFlag">BITD flag. Is it for IT Management</param>   
            internal CriteriaGetList(string entity, string fields, string language, Boolean bITDFlag, Guid resourceId, string entityType)
            {
                // Every value is stored through LoadProperty, so setting them here runs no
                // business rules and does not mark the criteria as changed.
                Entity = entity;
                Fields = fields;
                Language = language;
                BITDFlag = bITDFlag;
                ResourceId = resourceId;
                EntityType = entityType;

            }
            #endregion
        }
        #endregion
    }
}

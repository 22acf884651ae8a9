using Albezo.CommonServices.BO;
using Albezo.CommonServices.Extensions;
using Csla;
using Csla.Data;
using Csla.Rules.CommonRules;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography.X509Certificates;


namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    ///  This entity represent the title definition object in server side
    ///  When initializing the Child List "TitleDefinitionEntityList" in the service
    ///  Manager will retrieve all the accessible title in type of title definition object
    ///  Which contains, Title just for the title definition object
    /// </summary>
    [Serializable]
    public class TitleDefinitionEntity : CPBusinessBase<TitleDefinitionEntity>
    {
        /// <summary>
        /// Title definition primary key
        /// </summary>
        public static readonly PropertyInfo<string> FieldProperty = RegisterProperty<string>(p => p.Field); //Since the overriding does not have a setter, we can not use the code gen method
        /// <summary>
        /// The Title definition attribute
        /// </summary>
        public string Field
        {
            get { return GetProperty<string>(FieldProperty); }
        }

        /// <summary>
        /// Title definition value for prefered language
        /// </summary>
        public static readonly PropertyInfo<string> CaptionProperty = RegisterProperty<string>(p => p.Caption);
        /// <summary>
        /// Title definition value for prefered language
        /// </summary>
        public string Caption
        {
            get { return GetProperty<string>(CaptionProperty); }
        }
        /// <summary>
        /// Return wherther this title definition is mandatory
        /// </summary>
        public static readonly PropertyInfo<bool> MandatoryProperty = RegisterProperty<bool>(p => p.Mandatory);
        /// <summary>
        /// Return wherther this title definition is mandatory
        /// </summary>
        public bool Mandatory
        {
            get { return GetProperty<bool>(MandatoryProperty); }
        }
        /// <summary>
        /// Return wherther this tile definition is unused
        /// </summary>
        public static readonly PropertyInfo<bool> UnUsedProperty = RegisterProperty<bool>(p => p.UnUsed);
        /// <summary>
        /// Return wherther this tile definition is unused
        /// </summary>
        public bool UnUsed
        {
            get { return GetProperty<bool>(UnUsedProperty); }
        }
        /// <summary>
        /// Return wherther this tile definition is calculated
        /// </summary>
        public static readonly PropertyInfo<bool> IsCalculatedProperty = RegisterProperty<bool>(p => p.IsCalculated);
        /// <summary>
        /// Return wherther this tile definition is calculated
        /// </summary>
        public bool IsCalculated
        {
            get { return GetProperty<bool>(IsCalculatedProperty); }
        }

        /// <summary>
        /// whether the property is mandatory 
        /// </summary>
        public string IsMandatory()
        {
            // Returns the "* " marker only for a field that is mandatory and also in use. A field
            // flagged both mandatory and unused gets an empty string, so no required marker is
            // shown for a field the profile does not use.
            if (Mandatory == true && UnUsed == false)
            {
                return "* ";
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        ///  whether the property is unused by itd flag
        /// </summary>
        public bool IsUnUsed()
        {
            return this.UnUsed;
        }
        /// <summary>
        /// Builds an entity from a repository row. The properties have no setters, so LoadProperty
        /// is the only way values get in.
        /// </summary>
        internal static TitleDefinitionEntity CreateTitleDefinitionItem(TitleDefinitionEntityDTO item)
        {
            TitleDefinitionEntity tedTitle = new TitleDefinitionEntity();
            tedTitle.LoadProperty(TitleDefinitionEntity.FieldProperty, item.Field);
            tedTitle.LoadProperty(TitleDefinitionEntity.CaptionProperty, item.Caption);
            tedTitle.LoadProperty(TitleDefinitionEntity.MandatoryProperty, item.Mandatory);
            tedTitle.LoadProperty(TitleDefinitionEntity.UnUsedProperty, item.Unused);
            tedTitle.LoadProperty(TitleDefinitionEntity.IsCalculatedProperty, item.IsCalculated);
            // MarkOld flags the item as an existing, unchanged record rather than a new one.
            // Without it the list would hold objects that look new to CSLA.
            tedTitle.MarkOld();
            return tedTitle;
        }


    }

}

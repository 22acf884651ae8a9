using System.ComponentModel;
using System.Linq;

using Csla;
using Csla.Rules;
using Csla.Core;
using Albezo.CommonServices.DataTypes;
using Albezo.CommonServices.Shared;

using CodeContracts = System.Diagnostics.Contracts;
using CommonServices = Albezo.CommonServices;
using CommonServicesShared = Albezo.CommonServices.Shared;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// IChangeTracking interface exposing set up and creation of history records
    /// </summary>
    public interface IChangeTracking : IPropertyTracking
    {
        /// <summary>Generates a History Insert record.</summary>
        void CreateTraceHistoryRecordForInsert();

        /// <summary>Generates a History Insert Expression Trace.</summary>
        /// <returns>A string containing the Insert Expression Trace text</returns>
        string GenerateTraceForInsert();

        /// <summary>Generates a History Update record.</summary>
        void CreateTraceHistoryRecordForUpdate();

        /// <summary>Generates a History Update Expression Trace</summary>
        /// <returns>A string containing the Update Expression Trace text</returns>
        string GenerateTraceForUpdate();
    }

    /// <summary>
    /// Interface for returning all BrokenRulesCollection items.
    /// </summary>
    public interface IGetAllBrokenRules
    {
        /// <summary>
        /// Method to return all BrokenRulesCollection from this object and all child objects in the graph.
        /// </summary>
        /// <returns>All branches of the broken rules collection for the business object tree.</returns>
        BrokenRulesCollection GetAllBrokenRules();
    }

    /// <summary>
    /// Interfaced that is fullfilled by any object that has the capability to 
    /// allow you to get and set the MetaData Check info for the given object.
    /// </summary>
    // ReSharper disable once InconsistentNaming
    internal interface IMetaDataCheck
    {
        /// <summary>
        /// Gets / sets the meta data check mode.
        /// </summary>
        // ReSharper disable once InconsistentNaming
        CPMetadataCheck MetaDataCheck { get; set; }

        /// <summary>
        /// Specific set method for setting the MetaDataCheck mode.
        /// </summary>
        /// <param name="metaDataCheck">The value to which the MetaDataCheck is set.</param>
        // ReSharper disable once InconsistentNaming
        void SetMetaDataCheck(CPMetadataCheck metaDataCheck);
    }

    /// <summary>
    /// Interface to implement a standard pattern for dirty state changes.
    /// </summary>
    public interface IPropertyTracking
    {
        /// <summary>
        /// Gets or sets a Collection of OriginalValues
        /// </summary>
        /// <value>Collection of OriginalValues</value>
        MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Sets up Property Tracking
        /// </summary>
        void SetupPropertyTracking();
    }

    /// <summary>
    /// Interface exposing Metadata.
    /// </summary>
    public interface IMetadata
    {
        /// <summary>
        /// MetaData property
        /// </summary>
        CommonServices.MetaDataV2.MetaDataEntityList MetaData { get; }
    }

    /// <summary>
    /// Interface exposing PND Metadata.
    /// </summary>
    public interface IPNDMetadata
    {
        /// <summary>
        /// PNDUnitType - PO number
        /// </summary>
        string PNDUnitType { get; set; }
    }

    /// <summary>
    /// Interface allowing access to the management of Fields.
    /// </summary>
    public interface IFieldManager
    {
        /// <summary>
        /// Returns the FieldManager object for this object.
        /// </summary>
        Csla.Core.FieldManager.FieldDataManager FieldDataManager { get; }
    }

    /// <summary>
    /// Interface required when having to implement external client logic.
    /// </summary>
    public interface IExternalClient
    {
        /// <summary>
        /// Indicator to determine if Metadata validation should be performed.
        /// </summary>
        bool ExternalClient { get; }
    }
}

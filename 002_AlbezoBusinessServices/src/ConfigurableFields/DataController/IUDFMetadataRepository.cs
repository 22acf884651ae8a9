namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;


    /// <summary>
    /// Contract for loading the metadata of user defined fields, selected by the supplied
    /// arguments.
    /// </summary>
    public interface IUDFMetadataRepository
    {
        UDFMetadataDTO Get(UDFMetadataArgs args);
    }

    /// <summary>
    /// Type of condition: filters for an attribute of an UDF, or compares a field to a value
    /// </summary>
    /// <remarks>Equivalent to an enum in ProjectServer.</remarks>
    public enum UDFConditionType
    {
        /// <summary>
        /// Compares a field against a literal value.
        /// </summary>
        Value = 0,
        /// <summary>
        /// Filters on an attribute of the field itself.
        /// </summary>
        Property = 1,
    }

    /// <summary>
    /// Determine edit or profile rule.
    /// </summary>
    /// <remarks>Equivalent to an enum in ProjectServer.</remarks>
    public enum UDFFormat
    {
        Edit = 0,
        Profile = 1,
    }

    /// <summary>
    /// The different user interfaces that exist, with an associated enum value.
    /// </summary>
    /// <remarks>Equivalent to an enum in ProjectServer.</remarks>
    public enum UserInterface
    {
        /// <summary>
        /// These numeric values are meant to match the ProjectServer enum, so existing members must
        /// keep their numbers.
        /// </summary>
        Albezo = 0,
        SystemManager = 1,
        ClientPortal = 2,
        Portal = 3,
        Mobile = 4,
        ExternalClient = 5,
    }
}

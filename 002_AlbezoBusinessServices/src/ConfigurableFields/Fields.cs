using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.CommonServices;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.ConfigurableFields
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Xml.Linq;

    /// <summary>
    ///   Fields controller allows for retrieval and storing of User Defined Fields for
    ///   any entity and resource
    /// </summary>
    /// <remarks>
    ///   Albezo.BusinessServices.dll<br />
    /// </remarks>
    public class Fields
    {
        /// <summary>
        /// Both repositories fall back to their default implementations when the constructor gets
        /// null, so callers only pass them to substitute their own.
        /// </summary>
        private readonly Albezo.BusinessServices.ConfigurableFields.DataController.IUDFMetadataRepository _metadataRepository;
        private readonly IFieldsRespository _fieldsRepository;

        public Fields(IFieldsRespository fieldsRespository = null,
            Albezo.BusinessServices.ConfigurableFields.DataController.IUDFMetadataRepository metadataRepository = null)
        {
            _fieldsRepository = fieldsRespository ?? new FieldsRepository();
            _metadataRepository = metadataRepository ?? new Albezo.BusinessServices.ConfigurableFields.DataController.UDFMetadataRepository();
        }

        /// <summary>
        /// Retrieves the raw xml containing the UDF data.
        /// </summary>
        /// <param name="udfDataAccessInitializers">
        /// A collection of values describing the resource, an existing udf if it is possible, and more.
        /// </param>
        /// <returns>
        /// A dictionary where the key is the entity id, and the value is the xml containing data about
        /// field values and massaged metadata.
        /// </returns>
        public Dictionary<Guid, XElement> GetRawUdf(IEnumerable<UDFDataAccessInitializer> udfDataAccessInitializers)
        {
            // The input is materialized once because it is both checked for emptiness and handed
            // on, and a lazy sequence would otherwise run twice.
            var initializers = udfDataAccessInitializers.ToList();
            if (initializers.Any())
            {
                // Preloading fills each initializer's Preload table, which the data access call
                // below is given through the same initializer objects; an empty list skips the
                // repository calls.
                this.PreloadTable(initializers);
            }

            return UDFDataAccess.GetRaw(initializers);
        }

        /// <summary>
        /// Gets the FieldValueCollection for all requested entities.
        /// </summary>
        /// <param name="udfDataAccessInitializers">
        /// A collection of values describing the resource, an existing udf if it is possible, and more.
        /// </param>
        /// <returns>
        /// A dictionary where FieldValueCollection is a collection of all the field values in a consumable way for the entity.
        /// </returns>
        public Dictionary<Guid, string> Get(IEnumerable<UDFDataAccessInitializer> udfDataAccessInitializers)
        {
            var initializers = udfDataAccessInitializers.ToList();
            if (initializers.Any())
            {
                this.PreloadTable(initializers);
            }

            return UDFDataAccess.Get(initializers);
        }

        /// <summary>
        /// Sets the field information for the entity that is requested to be updated.
        /// </summary>
        /// <param name="udfDataAccessInitializers">
        /// A collection of values describing the resource, an existing udf if it is possible, and more.
        /// Range checking, mandatory field checking, and other validation can be accessed by populating the FieldValues paramter.
        /// Values for non set fields are populated using default metadata.
        /// </param>
        /// <returns>
        /// A dictionary where collection is a collection of entity id to broken rules. Broken rules can be relayed back to the end user for correction.
        /// </returns>
        public Dictionary<Guid, IEnumerable<BrokenRule>> Set(IEnumerable<UDFDataAccessInitializer> udfDataAccessInitializers)
        {
            var initializers = udfDataAccessInitializers.ToList();
            if (initializers.Any())
            {
                this.PreloadTable(initializers);
            }

            // An empty or null result for an entity gives null XML, which is passed on as is
            // rather than parsed.
            return UDFDataAccess.Set(initializers).ToDictionary(
                    x => x.Key,
                    x => UDFDataAccess.ConvertMetadataViolationsToBrokenRules(string.IsNullOrEmpty(x.Value) ? null : XElement.Parse(x.Value)));
        }

        /// <summary>
        /// Fills one structure row from the stored value and returns the index the caller's loop
        /// continues from. For a multi-choice lookup with extra choices it inserts one copied row
        /// per extra choice right after the current one, moves the index past them and raises
        /// totalRows by the same count, so three choices give two inserted rows and an index two
        /// higher.
        /// </summary>
        private static int PreloadRow(
            bool isNew,
            DataRow row,
            FieldValue fieldValue,
            DataTable table,
            int rowIndex,
            ref int totalRows,
            ConfigurableFields.DataController.UDFMetadata metadata)
        {
            Action<bool, DataRow, FieldValue, ConfigurableFields.DataController.UDFMetadata> setDefaultValues = (n, r, v, m) =>
            {
                var hasValues = v != null;
                r[ColumnIndexes.HasValues] = hasValues;

                // An existing entry that already has a value is locked once the field is locked after entry.
                if (!n && hasValues && (bool)r[ColumnIndexes.LockedAfterEntry])
                {
                    r[ColumnIndexes.SysReadOnly] = true;
                }

                // Without column metadata only HasValues and the lock are set; ReadOnly keeps its
                // current value.
                if (m == null)
                {
                    return;
                }

                r[ColumnIndexes.ReadOnly] = m.NotEditable;
            };

            if (fieldValue == null)
            {
                setDefaultValues(isNew, row, null, metadata);
                return rowIndex;
            }

            switch ((FieldFormat)(byte)row[ColumnIndexes.FieldFormat])
            {
                case FieldFormat.Code:
                    var codeValues = fieldValue.CodeValues;
                    var sharedCodeValues = fieldValue.SharedCodeValues;
                    // A lookup value is taken to carry at least one code; First throws if
                    // CodeValues is empty.
                    var codeUdfId = codeValues.First().Key;
                    row[ColumnIndexes.UDFCode] = codeValues.First().Key;
                    row[ColumnIndexes.UDFDescription] = codeValues.First().Value;
                    if (sharedCodeValues != null && sharedCodeValues.Count > 0)
                    {
                        var sharedCodeUdf = sharedCodeValues.FirstOrDefault(c => c.Key.Equals(codeUdfId));
                        // FirstOrDefault returns an all-default pair when no entry matches, which
                        // is how the no-match case is detected here.
                        if (!sharedCodeUdf.Equals(default(KeyValuePair<Guid, Guid>)))
                        {
                            row[ColumnIndexes.SharedCodeDetail] = sharedCodeUdf.Value;
                        }
                    }

                    // Runs before the rows are copied, so every extra choice row inherits the same
                    // HasValues, lock and read-only flags.
                    setDefaultValues(isNew, row, fieldValue, metadata);
                    // Extra choices are dropped unless the field allows multiple values; only the
                    // first code is then kept.
                    if (codeValues.Count > 1 && (bool)row[ColumnIndexes.Multiple])
                    {
                        foreach (var cv in codeValues.Skip(1))
                        {
                            var newRow = table.NewRow();
                            // Copying the whole item array gives the new row the field's settings;
                            // only code, description and shared detail are changed afterwards.
                            newRow.ItemArray = row.ItemArray;

                            codeUdfId = cv.Key;
                            newRow[ColumnIndexes.UDFCode] = cv.Key;
                            newRow[ColumnIndexes.UDFDescription] = cv.Value;
                            if (sharedCodeValues != null && sharedCodeValues.Count > 0)
                            {
                                var sharedCodeUdf = sharedCodeValues.FirstOrDefault(c => c.Key.Equals(codeUdfId));
                                if (!sharedCodeUdf.Equals(default(KeyValuePair<Guid, Guid>)))
                                {
                                    newRow[ColumnIndexes.SharedCodeDetail] = sharedCodeUdf.Value;
                                }
                            }
                            // Inserting at the incremented index keeps the added rows in choice
                            // order right after the original row.
                            table.Rows.InsertAt(newRow, ++rowIndex);
                            totalRows++;
                        }
                    }

                    break;
                case FieldFormat.Text:
                    row[ColumnIndexes.UDFText] = fieldValue.TextValue;
                    break;
                case FieldFormat.Number:
                    row[ColumnIndexes.UDFNumber] = fieldValue.NumericValue;
                    break;
                case FieldFormat.Date:
                    row[ColumnIndexes.UDFDate] = fieldValue.DateValue;
                    break;
                default:
                    // A field format not listed above throws, so a new format needs its own case
                    // here.
                    throw new NotImplementedException();
            }

            // For lookup fields this runs a second time with the same arguments and leaves the
            // original row unchanged.
            setDefaultValues(isNew, row, fieldValue, metadata);
            return rowIndex;
        }

        /// <summary>
        /// Loads stored values, builds one metadata set per distinct resource, entity, language and
        /// additional id, and then fills each entity's structure table in parallel.
        /// </summary>
        private void PreloadTable(IReadOnlyCollection<UDFDataAccessInitializer> initializers)
        {
            var values = _fieldsRepository.GetValues(initializers);
            // The key is the four values joined without a separator; the same string is rebuilt
            // below to find the metadata, so both formats must stay identical.
            var metadataLookup = initializers
                .GroupBy(x => string.Format("{0}{1}{2}{3}", x.ResourceId, x.Entity, x.Language, x.AdditionalId))
                .ToDictionary(x => x.Key, x => x.First())
                .ToDictionary(
                    x => x.Key,
                    x =>
                    new Albezo.BusinessServices.ConfigurableFields.DataController.UDFMetadataCollection(this._metadataRepository)
                    .GetMetadata(new UDFMetadataArgs
                    {
                        ResourceId = x.Value.ResourceId,
                        Entity = x.Value.Entity,
                        Language = x.Value.Language,
                        Itd = x.Value.ITD,
                        RequestType = x.Value.AdditionalId,

                        // Only needed in the conditional fields logic. We may not have the ability/need to handle
                        // the conditional fields entity, so it might not be correct to hardcode it here.
                        BillingOfficeId = x.Value.Entity == UDFEntity.Expense
                            ? (Guid.TryParse(x.Value.AdditionalId, out var value)
                                ? value
                                : Guid.Empty)
                            : Guid.Empty
                    }));

            // intended this way, because it's a dictionary of dataTables, so there can't be a race condition the entity being updated
            // will be accessed on the main thread 'cause no contention with other updates.
            Parallel.ForEach(
                values,
                value =>
                {
                    var entityId = value.Key;
                    var fieldValues = value.Value;
                    // Single throws when the same entity id appears in more than one initializer
                    // or in none.
                    var initializer = initializers.Single(x => x.EntityId == entityId);
                    var metadata = metadataLookup[string.Format("{0}{1}{2}{3}", initializer.ResourceId, initializer.Entity, initializer.Language, initializer.AdditionalId)];
                    // For expenses the additional id is parsed as a guid for the structure lookup;
                    // anything that does not parse falls back to Guid.Empty, as does every other
                    // entity.
                    initializer.Preload =
                        this._fieldsRepository.GetFieldStructure(
                            initializer.Entity,
                            initializer.Entity == UDFEntity.Expense
                                ? (Guid.TryParse(initializer.AdditionalId, out var udfSource)
                                    ? udfSource
                                    : Guid.Empty)
                                : Guid.Empty);

                    // remove the set of inaccessible fields
                    RemoveInaccessibleFields(metadata, initializer.Preload);
                    // rowCount is passed by reference because PreloadRow inserts rows, and the
                    // loop bound must grow so the inserted rows are counted without being
                    // processed again as fields.
                    for (int rowCount = initializer.Preload.Rows.Count, rowIndex = 0; rowIndex < rowCount; rowIndex++)
                    {
                        var row = initializer.Preload.Rows[rowIndex];
                        fieldValues.TryGetValue((string)row["Item"], out var fieldValue);
                        // The indexer is expected to find every field still in the table, since
                        // fields missing from the metadata were removed just before.
                        var columnMetadata = metadata[(string)row["Field"]];
                        rowIndex = PreloadRow(initializer.IsNew, row, fieldValue, initializer.Preload, rowIndex, ref rowCount, columnMetadata);
                    }

                    // Accepting changes leaves the filled table with no pending row states before
                    // it is handed on.
                    initializer.Preload.AcceptChanges();
                });
        }

        /// <summary>
        /// Deletes every row whose field name is not in the metadata collection, so only fields
        /// present there remain.
        /// </summary>
        private static void RemoveInaccessibleFields(
            IEnumerable<Albezo.BusinessServices.ConfigurableFields.DataController.UDFMetadata> metadataCollection,
            DataTable table)
        {
            var accesibleFields = new HashSet<string>(metadataCollection.Select(x => x.Field));
            // The matching rows are copied to an array first, because deleting while enumerating
            // the rows collection would change it during the loop.
            foreach (var row
                        in table.Rows.Cast<DataRow>().Where(x => !accesibleFields.Contains((string)x["Field"])).ToArray())
            {
                row.Delete();
            }

            // Accepting changes removes the deleted rows from the table, so later index loops see
            // only the remaining ones.
            table.AcceptChanges();
        }
    }
}

namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// The configurable fields one resource may use on one entity, in the order the repository
    /// returns them. The indexer finds a field by its name without the entity prefix ("Text1"),
    /// ignoring case, and gives null for a field that is not accessible.
    /// </summary>
    public class UDFMetadataCollection : IEnumerable<UDFMetadata>
    {
        private readonly IUDFMetadataRepository _repository;
        private readonly List<UDFMetadata> _fields = new List<UDFMetadata>();
        private readonly Dictionary<string, UDFMetadata> _byField = new Dictionary<string, UDFMetadata>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// A null repository falls back to the SQL Server one.
        /// </summary>
        public UDFMetadataCollection(IUDFMetadataRepository repository)
        {
            _repository = repository ?? new UDFMetadataRepository();
        }

        public int Count => _fields.Count;

        public UDFMetadata this[string field] => field != null && _byField.TryGetValue(field, out var metadata) ? metadata : null;

        /// <summary>
        /// Replaces the contents with the metadata the arguments select and returns this collection.
        /// </summary>
        public UDFMetadataCollection GetMetadata(UDFMetadataArgs args)
        {
            if (args == null)
            {
                throw new ArgumentNullException(nameof(args));
            }

            Load(_repository.Get(args)?.Fields ?? Enumerable.Empty<UDFMetadata>());
            return this;
        }

        public IEnumerator<UDFMetadata> GetEnumerator() => _fields.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        private void Load(IEnumerable<UDFMetadata> fields)
        {
            _fields.Clear();
            _byField.Clear();
            foreach (var field in fields.Where(x => x != null && !string.IsNullOrEmpty(x.Field)))
            {
                // A field listed twice keeps its first row.
                if (!_byField.ContainsKey(field.Field))
                {
                    _byField.Add(field.Field, field);
                    _fields.Add(field);
                }
            }
        }
    }
}

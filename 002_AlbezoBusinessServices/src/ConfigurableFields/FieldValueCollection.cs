namespace Albezo.BusinessServices.ConfigurableFields
{
    using System;
    using System.Collections;
    using System.Collections.Generic;

    /// <summary>
    /// A value object representing a set of field values.
    /// </summary>
    public class FieldValueCollection : IDictionary<string, FieldValue>
    {
        /// <summary>
        /// All members forward to this private dictionary, so key rules and duplicate key errors
        /// are those of Dictionary with the default string comparer, which is case sensitive.
        /// </summary>
        private readonly IDictionary<string, FieldValue> _fieldValueCollection = new Dictionary<string, FieldValue>();

        /// <summary>
        /// The number of fields included in this collection
        /// </summary>
        public int Count => this._fieldValueCollection.Count;

        /// <summary>
        /// Whether the dictionary is read only.
        /// </summary>
        public bool IsReadOnly => this._fieldValueCollection.IsReadOnly;

        /// <summary>
        /// The collection of keys to field values. Key is the name of the field.
        /// </summary>
        public ICollection<string> Keys => this._fieldValueCollection.Keys;

        /// <summary>
        /// The collection of field values in the dictionary.
        /// </summary>
        public ICollection<FieldValue> Values => this._fieldValueCollection.Values;

        /// <summary>
        /// Acts a wrapper around Dictionary[string]
        /// </summary>
        /// <param name="key"></param>
        public FieldValue this[string key]
        {
            // Reading a missing key throws KeyNotFoundException; use TryGetValue where a field may
            // be absent.
            get => this._fieldValueCollection[key];
            set => this._fieldValueCollection[key] = value;
        }

        /// <summary>
        /// Adds a key value pair to the dictionary.
        /// </summary>
        /// <param name="item">key value pair to insert.</param>
        public void Add(KeyValuePair<string, FieldValue> item) => this._fieldValueCollection.Add(item.Key, item.Value);

        /// <summary>
        /// Adds a key value pair to the dictionary.
        /// </summary>
        /// <param name="key">key to use as the indexer.</param>
        /// <param name="value">value to insert into the dictionary with the supplied key.</param>
        public void Add(string key, FieldValue value) => this._fieldValueCollection.Add(key, value);

        /// <summary>
        /// Clears out the dictionary.
        /// </summary>
        public void Clear() => this._fieldValueCollection.Clear();

        /// <summary>
        /// Whether the dictionary contains the supplied key.
        /// </summary>
        /// <param name="item">key value pair.</param>
        /// <returns>True, when the dictionary contains the key and the value matches. Otherwise false</returns>
        public bool Contains(KeyValuePair<string, FieldValue> item)
            => this._fieldValueCollection.TryGetValue(item.Key, out var value)
                   && EqualityComparer<FieldValue>.Default.Equals(value, item.Value);

        /// <summary>
        /// Determines whether the dictionary contains the key.
        /// </summary>
        /// <param name="key">key to check against the dictionary.</param>
        /// <returns>True, when the dictionary contains the key. Otherwise false</returns>
        public bool ContainsKey(string key) => this._fieldValueCollection.ContainsKey(key);

        /// <summary>
        /// Copies the contents of the dictionary into the target array.
        /// </summary>
        /// <param name="array">The target array to copy to.</param>
        /// <param name="arrayIndex">The index of where to copy the values too. All previous values
        /// will be overridden.</param>
        public void CopyTo(KeyValuePair<string, FieldValue>[] array, int arrayIndex)
            => this._fieldValueCollection.CopyTo(array, arrayIndex);

        /// <summary>
        /// Gets the enumerator for the dictionary.
        /// </summary>
        /// <returns>Enumerator containing key value pairs.</returns>
        public IEnumerator<KeyValuePair<string, FieldValue>> GetEnumerator() => this._fieldValueCollection.GetEnumerator();

        /// <summary>
        /// Explicit non-generic enumerator required by IEnumerable, returning the same pairs as the
        /// generic one.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator() => ((IEnumerable)this._fieldValueCollection).GetEnumerator();

        /// <summary>
        /// Removes the key value pair from the dictionary.
        /// </summary>
        /// <param name="item">key value pair to remove.</param>
        /// <returns>True, when the item is removed. Otherwise false</returns>
        public bool Remove(KeyValuePair<string, FieldValue> item) => this.Contains(item) && this._fieldValueCollection.Remove(item.Key);

        /// <summary>
        /// Removes the entry found at key.
        /// </summary>
        /// <param name="key">Key of the entry to remove.</param>
        /// <returns>True, when the item is removed. Otherwise false</returns>
        public bool Remove(string key) => this._fieldValueCollection.Remove(key);

        /// <summary>
        /// Gets the value at key.
        /// </summary>
        /// <param name="key">key index for the dictionary.</param>
        /// <param name="value">the value at key.</param>
        /// <returns>True, when the dictionary contains the key specified. Otherwise false</returns>
        /// <remarks>Value will be null when the dictionary doesn't contain the specified key.</remarks>
        public bool TryGetValue(string key, out FieldValue value) => this._fieldValueCollection.TryGetValue(key, out value);
    }
}

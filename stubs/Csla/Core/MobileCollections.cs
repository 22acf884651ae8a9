// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: MobileList<T> and
// MobileDictionary<K, V>, the serializable list and dictionary the suite keeps in managed
// properties and criteria.
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Csla.Core
{
    /// <summary>A serializable List.</summary>
    [Serializable]
    public class MobileList<T> : List<T>
    {
        public MobileList()
        {
        }

        public MobileList(int capacity)
            : base(capacity)
        {
        }

        public MobileList(IEnumerable<T> collection)
            : base(collection)
        {
        }
    }

    /// <summary>A serializable Dictionary.</summary>
    [Serializable]
    public class MobileDictionary<K, V> : Dictionary<K, V>
    {
        public MobileDictionary()
        {
        }

        public MobileDictionary(int capacity)
            : base(capacity)
        {
        }

        public MobileDictionary(IDictionary<K, V> dictionary)
            : base(dictionary)
        {
        }

        public MobileDictionary(IEqualityComparer<K> comparer)
            : base(comparer)
        {
        }

        protected MobileDictionary(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}

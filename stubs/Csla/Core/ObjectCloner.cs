// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: ObjectCloner, the deep copy
// behind Clone() and the data portal's save of a copy (binary serialization of the object graph).
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

namespace Csla.Core
{
    /// <summary>Deep copies a serializable object graph.</summary>
    public static class ObjectCloner
    {
        public static object Clone(object obj)
        {
            if (obj == null)
                return null;
            using (var buffer = new MemoryStream())
            {
                var formatter = new BinaryFormatter();
                formatter.Serialize(buffer, obj);
                buffer.Position = 0;
                return formatter.Deserialize(buffer);
            }
        }
    }
}

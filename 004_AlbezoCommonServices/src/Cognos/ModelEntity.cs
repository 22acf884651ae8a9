/*
 * Holds one published model version, filled by hand or from a data row, and formats it as text for
 * display.
 */
using System.Data;

namespace Albezo.CommonServices.Cognos
{
    public class ModelEntity
    {
        public ModelEntity()
        {
        }

        /// <summary>
        /// Reads columns by position 0 to 6, so the query's column order must match these
        /// assignments; a null in the int, bool or DateTime columns makes Field throw.
        /// </summary>
        public ModelEntity(DataRow row) : this()
        {
            Id = row.Field<int>(0);
            Version = row.Field<string>(1);
            BaseVersion = row.Field<bool>(2);
            Comments = row.Field<string>(3);
            PublishedOn = row.Field<System.DateTime>(4);
            PublishedBy = row.Field<string>(5);
            Imported = row.Field<bool>(6);
        }


        public bool BaseVersion { get; set; }
        public string Comments { get; set; }
        public int Id { get; set; }
        public bool Imported { get; set; }
        public string PublishedBy { get; set; }
        public System.DateTime PublishedOn { get; set; }
        public string Version { get; set; }

        public override string ToString()
        {
            // For example, Id 3, Version "2.1" and a base version give "3 - 2.1 - Base Version "
            // with a trailing space, while other versions give "3 - 2.1".
            if (BaseVersion)
            {
                return string.Format("{0} - {1} - Base Version ", Id.ToString(), Version);
            }
            else
            {
                return string.Format("{0} - {1}", Id.ToString(), Version);
            }
        }
    }
}

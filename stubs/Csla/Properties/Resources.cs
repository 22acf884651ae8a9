// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: the message texts the suite
// reads from Csla.Properties.Resources (NoSaveInvalidException, NoSaveEditingException,
// BusyObjectsMayNotBeSaved) and those this replacement throws itself.
namespace Csla.Properties
{
    /// <summary>
    /// Every text here is fixed English returned by a getter, whereas CSLA reads these strings
    /// through a ResourceManager, so they follow the current UI culture there.
    /// </summary>
    public static class Resources
    {
        public static string NoSaveInvalidException
        {
            get { return "Object is not valid and can not be saved"; }
        }

        public static string NoSaveEditingException
        {
            get { return "Object is still being edited and can not be saved"; }
        }

        public static string BusyObjectsMayNotBeSaved
        {
            get { return "Objects that are marked busy may not be saved"; }
        }

        internal static string NoSaveChildException
        {
            get { return "Can not directly save a child object"; }
        }

        internal static string PropertySetNotAllowed
        {
            get { return "Property set not allowed: {0}"; }
        }

        internal static string InsertNotSupportedException
        {
            get { return "Invalid operation - insert not allowed"; }
        }

        internal static string UpdateNotSupportedException
        {
            get { return "Invalid operation - update not allowed"; }
        }

        internal static string DeleteNotSupportedException
        {
            get { return "Invalid operation - delete not allowed"; }
        }

        internal static string ExecuteNotSupportedException
        {
            get { return "Invalid operation - execute not allowed"; }
        }

        internal static string ChangeReadOnlyListException
        {
            get { return "Can not change a read only list"; }
        }

        internal static string StringToDateException
        {
            get { return "String value can not be converted to a date"; }
        }

        internal static string ValueNotSmartDateException
        {
            get { return "Value is not a SmartDate"; }
        }
    }
}

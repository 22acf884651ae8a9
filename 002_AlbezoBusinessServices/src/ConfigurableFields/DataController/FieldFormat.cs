/*
 * Byte-backed enum of four field value formats, numbered from one.
 */
namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    public enum FieldFormat : byte
    {
        Code = 1,
        Text = 2,
        Number = 3,
        Date = 4
    }
}

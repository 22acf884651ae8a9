/*
 * Levels of user access, with None as the default value.
 */
namespace Albezo.BusinessServices.Task
{
    public enum UserAccess
    {
        None,
        Role,
        Workgroup,
        GlobalWorkgroup
    }
}

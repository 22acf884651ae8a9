/*
 * Access flags on an entity. None is 0, and View | Edit is 3.
 */
using System;

namespace Albezo.WebApi.Models.EntityAccess
{
    [Flags]
    public enum AccessActions : short
    {
        None = 0,

        View = 1 << 0,

        Edit = 1 << 1
    }
}

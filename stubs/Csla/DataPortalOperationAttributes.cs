// Part of the CSLA stand-in: the data portal operation markers [Insert], [Update] and [DeleteSelf] that child
// methods carry. The stand-in's data portal finds the Child_Insert / Child_Update / Child_DeleteSelf methods by
// name, so the markers carry no behaviour of their own.
using System;

namespace Csla
{
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class InsertAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Method)]
    public sealed class UpdateAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Method)]
    public sealed class DeleteSelfAttribute : Attribute
    {
    }
}

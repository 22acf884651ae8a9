using System;

namespace Albezo.BusinessServices
{
    /// <summary>
    /// Names the page content key of a property's caption.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class AlbezoLocalizableFieldAttribute : Attribute
    {
        public AlbezoLocalizableFieldAttribute(string contentKey)
        {
            ContentKey = contentKey;
        }

        public string ContentKey { get; }
    }
}

namespace Albezo.CommonServices
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// A licence check failed for want of free licences (the guest access of a contact takes one);
    /// a LicenseException, so callers catching that see it too.
    /// </summary>
    [Serializable]
    public class InsufficientLicenseException : LicenseException
    {
        public InsufficientLicenseException() : base("There are not enough licenses available.")
        {
        }

        public InsufficientLicenseException(string message) : base(message)
        {
        }

        protected InsufficientLicenseException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}

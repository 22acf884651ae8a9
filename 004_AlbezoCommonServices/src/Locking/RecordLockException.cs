using System;

namespace Albezo.CommonServices.Locking
{
    /// <summary>
    /// Signals that a save was refused because another user holds the record's lock.
    /// </summary>
    [Serializable()]
    public class RecordLockException : Exception
    {
        private static string _message = "The record is locked by another user.";

        public RecordLockException() :
            base(_message)
        { }

        public RecordLockException(Exception inner) :
            base(_message, inner)
        { }
    }
}

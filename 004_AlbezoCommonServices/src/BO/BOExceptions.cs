using System;

namespace Albezo.CommonServices.BO
{
    /// <summary>
    /// Thrown when calculated configurable fields fail to update; the message is fixed and any
    /// cause travels as the inner exception.
    /// </summary>
    [Serializable()]
    public class UDFCalculationException : Exception
    {
        private static string _message = "An exception occurred updating calculated configurable fields.";

        public UDFCalculationException() :
            base(_message) { }
        public UDFCalculationException(Exception inner) : 
            base(_message, inner) { }        
    }

    /// <summary>
    /// Thrown when saving configurable fields fails; the message is fixed so callers can tell this
    /// failure apart by type alone.
    /// </summary>
    [Serializable()]
    public class UDFSaveException : Exception
    {
        private static string _message = "An exception occurred while trying to save configurable fields.";

        public UDFSaveException() :
            base(_message)
        { }

        public UDFSaveException(Exception inner) :
            base(_message, inner)
        { }

    }

    /// <summary>
    /// Signals that the current user lacks the view right on an entity; only the exception type
    /// distinguishes it from the edit case.
    /// </summary>
    [Serializable()]
    public class NOViewEntityRightException : Exception
    {
        private static string _message = "There is no view etity right.";

        public NOViewEntityRightException() :
            base(_message)
        { }

        public NOViewEntityRightException(Exception inner) :
            base(_message, inner)
        { }

    }

    /// <summary>
    /// Signals that the current user lacks the edit right on an entity.
    /// </summary>
    [Serializable()]
    public class NOEditEntityRightException : Exception
    {
        private static string _message = "There is no edit etity right.";

        public NOEditEntityRightException() :
            base(_message)
        { }

        public NOEditEntityRightException(Exception inner) :
            base(_message, inner)
        { }

    }

    /// <summary>
    /// Signals that a fetch found no record for the criteria it was given.
    /// </summary>
    [Serializable()]
    public class RecordNotFoundException : Exception
    {
        private static string _message = "The record was not found.";

        public RecordNotFoundException() :
            base(_message)
        { }

        public RecordNotFoundException(Exception inner) :
            base(_message, inner)
        { }
    }

    /// <summary>
    /// Signals a company profile flag other than ITD or PSO.
    /// </summary>
    [Serializable()]
    public class InvalidITDFlagException : Exception
    {
        private static string _message = "The ITD flag must be ITD or PSO.";

        public InvalidITDFlagException() :
            base(_message)
        { }

        public InvalidITDFlagException(Exception inner) :
            base(_message, inner)
        { }
    }

    /// <summary>
    /// Signals that a delete was refused because the record is still in use; the entity stays as
    /// it was.
    /// </summary>
    [Serializable()]
    public class RecordNotDeletedWarning : Exception
    {
        private static string _message = "The record was not deleted.";

        public RecordNotDeletedWarning() :
            base(_message)
        { }

        public RecordNotDeletedWarning(Exception inner) :
            base(_message, inner)
        { }
    }

    /// <summary>
    /// Signals that a fetch meant to find one record found more than one.
    /// </summary>
    [Serializable()]
    public class MaxRecordsException : Exception
    {
        private static string _message = "More than one record was found.";

        public MaxRecordsException() :
            base(_message)
        { }

        public MaxRecordsException(Exception inner) :
            base(_message, inner)
        { }
    }
}

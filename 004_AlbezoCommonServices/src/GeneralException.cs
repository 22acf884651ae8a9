/*
 * Exception type derived from WarningException whose Message comes from its own _message field
 * rather than the base message, and which carries that field through serialization. Because its
 * immediate base is WarningException, the data portal handlers in the CP business object base
 * classes skip the exception policy when it is the inner exception.
 */
namespace Albezo.CommonServices
{
    using System;
    using System.Runtime.Serialization;
    using System.Security.Permissions;

    [Serializable]	
    public class GeneralException : WarningException 
    {
        private string _message;
        
        public override string Message
        {
            get 
            { 
                return _message; 
            }
        }
        
        //Default Constructor for Exception
        public GeneralException() : base()
        {
            // The parameterless constructor gives an empty message rather than null.
            _message = string.Empty;
        }

        //Parameterized constructor for Exception
        public GeneralException(string message)
        {
            _message = message;           
        }

        //Constructor needed for serialization
        //when exception propogates from a remoting server to the client.            

        protected GeneralException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // Reads the value that GetObjectData stored under "_message"; the key must match in
            // both places.
            _message = info.GetString("_message");           
        }

        [SecurityPermissionAttribute(SecurityAction.Demand, 
        	Flags=SecurityPermissionFlag.SerializationFormatter)]
		[SecurityPermissionAttribute(SecurityAction.LinkDemand, 
			Flags=SecurityPermissionFlag.SerializationFormatter)]        
        public override void GetObjectData(SerializationInfo info, 
        	StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("_message",this._message);                   
        }
    }
}

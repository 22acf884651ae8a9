/*
 * Exception type derived from WarningException that reports its own _message field as Message and
 * round-trips it through serialization. Since its immediate base is WarningException, the CP base
 * classes' data portal handlers pass it by the exception policy when it is the inner exception.
 */
namespace Albezo.CommonServices
{
    using System;
    using System.Runtime.Serialization;
    using System.Security.Permissions;
        
    [Serializable]	
    public class LicenseException : WarningException 
    {
        private string _message;

       public override string Message
        {
            // After the parameterless constructor, _message is never set, so this returns null.
            get { return this._message; }
        }
        
        //Default Constructor for LicenseException
        public LicenseException() : base()
        {
        }
        
        
        //Parameterized constructor for LicenseException
        public LicenseException(string message)
        	{
            	this._message = message;
        }

        //Constructor needed for serialization
        //when exception propogates from a remoting server to the client. 
        protected LicenseException(
        	SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // Restores the value that GetObjectData wrote under "_message"; both key names must
            // stay the same.
            this._message = info.GetString("_message");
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

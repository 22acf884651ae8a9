// Stand-in for Amazon.IdentityManagement.AmazonIdentityManagementServiceException (package
// AWSSDK.IdentityManagement, not served here).
using Amazon.Runtime;

namespace Amazon.IdentityManagement
{
    public class AmazonIdentityManagementServiceException : AmazonServiceException
    {
        public AmazonIdentityManagementServiceException(string message) : base(message)
        {
        }
    }
}

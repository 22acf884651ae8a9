// Stand-in for Amazon.IdentityManagement.AmazonIdentityManagementServiceClient (package
// AWSSDK.IdentityManagement, not served here). GetUser without a user name answers with the IAM
// user the access key belongs to; the served STS client does that work (GetCallerIdentity returns
// the caller's ARN, arn:aws:iam::<account>:user[/path]/<name>).
using System;
using Amazon.IdentityManagement.Model;
using Amazon.SecurityToken;
using Amazon.SecurityToken.Model;

namespace Amazon.IdentityManagement
{
    public class AmazonIdentityManagementServiceClient : IDisposable
    {
        private readonly AmazonSecurityTokenServiceClient _sts;

        public AmazonIdentityManagementServiceClient(string awsAccessKeyId, string awsSecretAccessKey, RegionEndpoint region)
        {
            _sts = new AmazonSecurityTokenServiceClient(awsAccessKeyId, awsSecretAccessKey, region);
        }

        /// <summary>Gets the IAM user whose access key signs the request.</summary>
        public GetUserResponse GetUser()
        {
            GetCallerIdentityResponse identity = _sts.GetCallerIdentity(new GetCallerIdentityRequest());
            return new GetUserResponse { User = User.FromArn(identity.Arn, identity.UserId) };
        }

        public void Dispose() => _sts.Dispose();
    }
}

// Stand-in for Amazon.IdentityManagement.Model.GetUserResponse / User (package
// AWSSDK.IdentityManagement, not served here): the members the suite reads.
using System;

namespace Amazon.IdentityManagement.Model
{
    public class GetUserResponse
    {
        public User User { get; set; }
    }

    public class User
    {
        public string Arn { get; set; }

        public string Path { get; set; }

        public string UserId { get; set; }

        public string UserName { get; set; }

        /// <summary>
        /// Reads an IAM user ARN (arn:aws:iam::&lt;account&gt;:user[/path]/&lt;name&gt;). A caller
        /// that is not an IAM user (a role session, the root account) is refused, as IAM's
        /// GetUser refuses it.
        /// </summary>
        internal static User FromArn(string arn, string userId)
        {
            var resource = arn?.Split(new[] { ':' }, 6);
            if (resource == null || resource.Length != 6 || !resource[5].StartsWith("user/", StringComparison.Ordinal))
            {
                throw new AmazonIdentityManagementServiceException("The caller " + arn + " is not an IAM user.");
            }

            var path = resource[5].Substring("user".Length);
            var slash = path.LastIndexOf('/');
            return new User { Arn = arn, UserId = userId, UserName = path.Substring(slash + 1), Path = path.Substring(0, slash + 1) };
        }
    }
}

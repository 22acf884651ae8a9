namespace Albezo.CommonServices.Tokens
{
    #region Using Directives

    using System;

    using Albezo.CommonServices.WebApi.TokenManager;

    #endregion

    #region AuthToken

    /// <summary>
    /// Security token for authorization for api access
    /// </summary>
    public class AuthToken
    {
        #region Public Properties

        /// <summary>
        /// Id of resources that created this token
        /// </summary>
        public Guid CreatedById { get; set; }

        /// <summary>
        /// Indicates resource name that creates token.
        /// </summary>
        public string CreatedByName { get; set; }

        /// <summary>
        /// When token is created.
        /// </summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>
        /// Description of token.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// When the token will expires
        /// </summary>
        public DateTime ExpiresOn { get; set; }

        /// <summary>
        /// When was the last time this token was used.
        /// </summary>
        public DateTime? LastAccessedOn { get; set; }

        /// <summary>
        /// Signing schema that is used for this token
        /// </summary>
        public TokenSchemes Scheme { get; set; }

        /// <summary>
        /// Token
        /// </summary>
        public string Token { get; set; }

        /// <summary>
        /// Unique id of token. We will not envolve token itself during DB operation.
        /// </summary>
        public Guid TokenId { get; set; }

        #endregion
    }

    #endregion
}

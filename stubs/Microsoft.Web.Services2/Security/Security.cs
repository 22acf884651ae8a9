// Stand-in for WSE 2.0's Security header of a SOAP message (Microsoft.Web.Services2.Security) and its tokens
// (Microsoft.Web.Services2.Security.Tokens): the UsernameToken that WebServicesExtension reads from the
// request's wsse:Security header.
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Web.Services2.Security
{
    /// <summary>The WS-Security header of one message.</summary>
    public class Security
    {
        public Tokens.SecurityTokenCollection Tokens { get; } = new Tokens.SecurityTokenCollection();
    }
}

namespace Microsoft.Web.Services2.Security.Tokens
{
    /// <summary>A token of the security header.</summary>
    public abstract class SecurityToken
    {
        /// <summary>The token's wsu:Id, when it has one.</summary>
        public string Id { get; set; }
    }

    /// <summary>A wsse:UsernameToken: user name and, sent as text, its password (Nothing for a digest).</summary>
    public class UsernameToken : SecurityToken
    {
        public UsernameToken(string username, string password)
        {
            Username = username;
            Password = password;
        }

        public string Username { get; }

        public string Password { get; }
    }

    /// <summary>The tokens of a security header, in document order.</summary>
    public class SecurityTokenCollection : IEnumerable
    {
        private readonly List<SecurityToken> _tokens = new List<SecurityToken>();

        public int Count => _tokens.Count;

        public SecurityToken this[int index] => _tokens[index];

        public void Add(SecurityToken token) => _tokens.Add(token);

        public void Clear() => _tokens.Clear();

        public IEnumerator GetEnumerator() => _tokens.GetEnumerator();
    }
}

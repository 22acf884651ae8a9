/*
 * Gives WIF sessions a sliding two-hour lifetime. Each session token read from the cookie is
 * checked against the current UTC time: an expired token has its cookie deleted, and a token
 * issued more than an hour ago is replaced by a fresh one. A SecurityTokenException thrown while a
 * request is authenticated also clears the cookie instead of reaching the caller.
 */
using System;
using System.IdentityModel.Services;
using System.IdentityModel.Tokens;

namespace Albezo.CommonServices.SSO
{
    public class CPSessionAuthenticationModule : SessionAuthenticationModule
    {

        public CPSessionAuthenticationModule()
            : base()
        { }

        protected override void OnSessionSecurityTokenReceived(SessionSecurityTokenReceivedEventArgs args)
        {
            DateTime now = DateTime.UtcNow;

            DateTime validFrom = args.SessionToken.ValidFrom;
            DateTime validTo = args.SessionToken.ValidTo;

            // Once expired, the cookie is deleted and the method returns before the reissue check,
            // so no new token is made.
            if (now >= validTo)
            {
                DeleteSessionTokenCookie();
                return;
            }

            // Example: a token valid 10:00–12:00 is left alone at 10:30, but at 11:30 it is
            // replaced by one valid 11:30–13:30 and the cookie is rewritten.
            if (now < validTo && now > validFrom.AddHours(1d))
            {

                args.SessionToken = this.CreateSessionSecurityToken(args.SessionToken.ClaimsPrincipal, args.SessionToken.Context, now, now.AddHours(2d), args.SessionToken.IsPersistent);
                args.ReissueCookie = true;
            }

        }

        protected override void OnAuthenticateRequest(object sender, EventArgs eventArgs)
        {
            try
            {
                base.OnAuthenticateRequest(sender, eventArgs);
            }
            catch(SecurityTokenException)
            {
                DeleteSessionTokenCookie();

            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}

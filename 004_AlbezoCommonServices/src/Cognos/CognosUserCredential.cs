namespace Albezo.CommonServices.Cognos
{
    using System;
    using System.Security.Principal;

    public class CognosUserCredential
    {
        private enum AuthInfoType
        {
            GetUserName,GetDomainName
        };

        private string GetUserAuthInfo(AuthInfoType authInfoType)
        {

            String[] userName;
            String returnName = String.Empty;

            char[] delimiterChars = { '\\' };

            // Each call reads the current thread's Windows identity, so the result follows
            // impersonation.
            if (WindowsIdentity.GetCurrent().IsAuthenticated)
            {
                userName = WindowsIdentity.GetCurrent().Name.Split(delimiterChars);
                if (userName.Length > 1)
                {
                    if (authInfoType == AuthInfoType.GetUserName)
                    {
                        returnName = userName[1].ToString().Trim();
                    }
                    else
                    {
                        returnName = userName[0].ToString().Trim();
                    }
                }
            }

            return returnName;
        }

        public String DomainName { get { return GetUserAuthInfo(AuthInfoType.GetDomainName); } }

        public String UserName { get { return GetUserAuthInfo(AuthInfoType.GetUserName); } }

        public bool WinAuthenticated
        {
            get
            {
                return WindowsIdentity.GetCurrent().IsAuthenticated;
            }
        }
    }
}

/*
 * Creates an ISSOUtility by loading the SSO assembly by name at runtime and instantiating its
 * SSOUtility type through a parameterless constructor.
 */
using System;
using System.Reflection;

namespace Albezo.CommonServices.SSO
{
    public class SSOFactory
    {
        public static ISSOUtility CreateSSOUtility()
        {
            Assembly asm = Assembly.Load("Albezo.CommonServices.SSO");
            Type t = asm.GetType("Albezo.CommonServices.SSO.SSOUtility");

            return (ISSOUtility)Activator.CreateInstance(t);
        }
    }
}

namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// A module definition of a module group (see CognosModules).
    /// </summary>
    public class CognosModule
    {
    }
}

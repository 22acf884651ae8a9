namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// Which password protects an exported model archive: each value indexes CognosUtils'
    /// encryption keys (Private for base revisions, Public for custom ones).
    /// </summary>
    public enum EncryptionKey
    {
        Private = 0,
        Public = 1
    }
}

/*
 * Enumerates duplicate-checking levels with fixed values; SimilarWarning follows Reject as three.
 */
namespace Albezo.CommonServices.MetaDataV2
{
    public enum DuplicateChecking
    {
        NoCheck = 0,

        Warning = 1,

        Reject = 2,

        SimilarWarning = 3
    }
}

/*
 * Declares reading the server settings record.
 */
namespace Albezo.CommonServices.Shared
{
    public interface IServerSettingsInfoRepository
    {
        ServerSettingsInfoDTO Get();
    }
}

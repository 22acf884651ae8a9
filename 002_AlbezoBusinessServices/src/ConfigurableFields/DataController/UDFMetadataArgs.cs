namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    public class UDFMetadataArgs
    {
    }
}

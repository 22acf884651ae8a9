using System.Linq;
using cognosdotnet_10_2;

namespace Albezo.CommonServices.Cognos.OData
{
    public partial class ODataFetcher
    {
        /// <summary>
        /// Reads the saved data set with the given store id, with its specification and
        /// ancestors; null when the content store holds no such data set.
        /// </summary>
        private static DataSet LoadDataSet(string dataSetId, contentManagerService1 contentManagerService)
        {
            var path = new searchPathMultipleObject
            {
                Value = "storeID(\"" + dataSetId + "\")"
            };

            var properties = new[]
            {
                propEnum.ancestors, propEnum.defaultName, propEnum.searchPath, propEnum.specification, propEnum.storeID
            };

            var dataSet = contentManagerService.query(path, properties, new sort[] { }, new queryOptions())
                .OfType<dataSet2>().FirstOrDefault();
            return ConvertToDataSet(dataSet);
        }
    }
}

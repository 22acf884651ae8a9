// Stand-in for the report server SDK's data types (cognosdotnet_10_2, not served by any registry):
// the request and reply types of the operations in Services.cs, with the members the suite reads
// and sets, serialized by XmlSerializer in the SDK's XML namespace.
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Serialization;

namespace cognosdotnet_10_2
{
    /// <summary>The session header the server issues at logon; its content is kept as the server sent it.</summary>
    [XmlType(Namespace = BiBusService.Namespace)]
    [XmlRoot(Namespace = BiBusService.Namespace)]
    public class biBusHeader : SoapHeader
    {
        [XmlAnyElement]
        public XmlElement[] Any { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class xmlEncodedXML
    {
        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class searchPathSingleObject
    {
        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class searchPathMultipleObject
    {
        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class specification
    {
        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum propEnum
    {
        ancestors,
        defaultName,
        searchPath,
        specification,
        storeID,
        title
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum orderEnum
    {
        ascending,
        descending
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class sort
    {
        public orderEnum order { get; set; }

        public propEnum propName { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class queryOptions
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class guid
    {
        [XmlText]
        public string Value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class guidProp
    {
        public guid value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class stringProp
    {
        public string value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class tokenProp
    {
        public string value { get; set; }
    }

    /// <summary>An object of the content store; the properties asked for in the query are filled.</summary>
    [XmlType(Namespace = BiBusService.Namespace)]
    public class baseClass
    {
        public tokenProp defaultName { get; set; }

        public stringProp searchPath { get; set; }

        public guidProp storeID { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class report : baseClass
    {
        public stringProp specification { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class dashboard : baseClass
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class module : baseClass
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class folder : baseClass
    {
    }

    /// <summary>An object above another in the content store: its store id, search path, title and class.</summary>
    [XmlType(Namespace = BiBusService.Namespace)]
    public class ancestorInfo
    {
        public string objectClass { get; set; }

        public string searchPath { get; set; }

        public guid storeID { get; set; }

        public string title { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class ancestorInfoArrayProp
    {
        public ancestorInfo[] value { get; set; }
    }

    /// <summary>A saved data set: its report specification and the objects above it.</summary>
    [XmlType(Namespace = BiBusService.Namespace)]
    public class dataSet2 : baseClass
    {
        public ancestorInfoArrayProp ancestors { get; set; }

        public stringProp specification { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public abstract class reportServiceSpecification
    {
        public specification value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class reportServiceReportSpecification : reportServiceSpecification
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum parameterDataTypeEnum
    {
        date,
        dateTime
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class baseParameter
    {
        public string name { get; set; }

        public parameterDataTypeEnum type { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public abstract class parmValueItem
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class simpleParmValueItem : parmValueItem
    {
        public string use { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class parameterValue
    {
        public string name { get; set; }

        public parmValueItem[] value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public abstract class option
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum validateOptionEnum
    {
        validateSeverity
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum validateSeverityEnum
    {
        failure,
        informational,
        restrictedFailure,
        warning
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum runOptionEnum
    {
        acceptPage,
        outputEncapsulation,
        xlinkData,
        xlinkReports
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum outputEncapsulationEnum
    {
        none,
        outputPage
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum asynchOptionEnum
    {
        pollingInterval,
        waitForCompletion
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class runOptionBoolean : option
    {
        public runOptionEnum name { get; set; }

        public bool value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class runOptionStringArray : option
    {
        public runOptionEnum name { get; set; }

        public string[] value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class runOptionOutputEncapsulation : option
    {
        public runOptionEnum name { get; set; }

        public outputEncapsulationEnum value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchOptionInt : option
    {
        public asynchOptionEnum name { get; set; }

        public int value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class validateOptionValidateSeverity : option
    {
        public validateOptionEnum name { get; set; }

        public validateSeverityEnum value { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public enum asynchReplyStatusEnum
    {
        accepted,
        complete,
        conversationComplete,
        failed,
        stillWorking,
        working
    }

    /// <summary>Identifies a running conversation for wait.</summary>
    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchRequest
    {
        [XmlAnyElement]
        public XmlElement[] Any { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchSecondaryRequest
    {
        public string name { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public abstract class asynchDetail
    {
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchDetailParameters : asynchDetail
    {
        public baseParameter[] parameters { get; set; }
    }

    /// <summary>The output of a report run, one string a page.</summary>
    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchDetailReportOutput : asynchDetail
    {
        public string[] outputPages { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchDetailReportValidation : asynchDetail
    {
        public xmlEncodedXML defects { get; set; }
    }

    [XmlType(Namespace = BiBusService.Namespace)]
    public class asynchReply
    {
        public asynchDetail[] details { get; set; }

        public asynchRequest primaryRequest { get; set; }

        public asynchSecondaryRequest[] secondaryRequests { get; set; }

        public asynchReplyStatusEnum status { get; set; }
    }
}

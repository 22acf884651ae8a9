// Stand-in for the report server SDK's service proxies (cognosdotnet_10_2, not served by any
// registry): contentManagerService1 and reportService1 send the operations the suite calls as SOAP
// document requests to the server at Url, carrying the session in the biBusHeader SOAP header that
// logon fills and later calls send back.
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace cognosdotnet_10_2
{
    public abstract class BiBusService : SoapHttpClientProtocol
    {
        public const string Namespace = "http://developer.cognos.com/schemas/bibus/3/";

        /// <summary>The session header; the server returns it on logon and it travels with every later call.</summary>
        public biBusHeader biBusHeaderValue { get; set; }
    }

    /// <summary>
    /// contentManagerService1 here offers only logon, logoff and query, while the SDK's proxy has
    /// many more content manager operations, such as add, update and delete. The classes listed in
    /// XmlInclude are the only baseClass subtypes this stub can read from a reply.
    /// </summary>
    [WebServiceBinding(Name = "ContentManagerService", Namespace = Namespace)]
    [XmlInclude(typeof(report))]
    [XmlInclude(typeof(dashboard))]
    [XmlInclude(typeof(module))]
    [XmlInclude(typeof(folder))]
    [XmlInclude(typeof(dataSet2))]
    public class contentManagerService1 : BiBusService
    {
        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/contentManagerService/201703/logon", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlArray("result")]
        public baseClass[] logon(xmlEncodedXML credentials, searchPathSingleObject[] roles)
        {
            return (baseClass[])Invoke("logon", new object[] { credentials, roles })[0];
        }

        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/contentManagerService/201703/logoff", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public void logoff()
        {
            Invoke("logoff", new object[0]);
        }

        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/contentManagerService/201703/query", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlArray("result")]
        public baseClass[] query(searchPathMultipleObject search, propEnum[] properties, sort[] sortBy, queryOptions options)
        {
            return (baseClass[])Invoke("query", new object[] { search, properties, sortBy, options })[0];
        }
    }

    /// <summary>
    /// reportService1 here offers only runSpecification, getParameters, validate,
    /// validateSpecification and wait, while the SDK's proxy also has other operations, such as
    /// run, release and cancel. A detail or option of a type missing from these XmlInclude lists
    /// cannot be serialized by this stub.
    /// </summary>
    [WebServiceBinding(Name = "ReportService", Namespace = Namespace)]
    [XmlInclude(typeof(asynchDetailParameters))]
    [XmlInclude(typeof(asynchDetailReportValidation))]
    [XmlInclude(typeof(simpleParmValueItem))]
    [XmlInclude(typeof(validateOptionValidateSeverity))]
    [XmlInclude(typeof(reportServiceReportSpecification))]
    [XmlInclude(typeof(asynchDetailReportOutput))]
    [XmlInclude(typeof(runOptionBoolean))]
    [XmlInclude(typeof(runOptionStringArray))]
    [XmlInclude(typeof(runOptionOutputEncapsulation))]
    [XmlInclude(typeof(asynchOptionInt))]
    public class reportService1 : BiBusService
    {
        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/reportService/201703/runSpecification", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public asynchReply runSpecification(reportServiceSpecification specification, parameterValue[] parameterValues, option[] options)
        {
            return (asynchReply)Invoke("runSpecification", new object[] { specification, parameterValues, options })[0];
        }

        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/reportService/201703/getParameters", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public asynchReply getParameters(searchPathSingleObject objectPath, parameterValue[] parameterValues, option[] options)
        {
            return (asynchReply)Invoke("getParameters", new object[] { objectPath, parameterValues, options })[0];
        }

        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/reportService/201703/validate", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public asynchReply validate(searchPathSingleObject objectPath, parameterValue[] parameterValues, option[] options)
        {
            return (asynchReply)Invoke("validate", new object[] { objectPath, parameterValues, options })[0];
        }

        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/reportService/201703/validateSpecification", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public asynchReply validateSpecification(reportServiceSpecification specification, parameterValue[] parameterValues, option[] options)
        {
            return (asynchReply)Invoke("validateSpecification", new object[] { specification, parameterValues, options })[0];
        }

        [SoapHeader("biBusHeaderValue", Direction = SoapHeaderDirection.InOut)]
        [SoapDocumentMethod("http://www.ibm.com/xmlns/prod/cognos/reportService/201703/wait", RequestNamespace = Namespace, ResponseNamespace = Namespace, Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("result")]
        public asynchReply wait(asynchRequest conversation, parameterValue[] parameterValues, option[] options)
        {
            return (asynchReply)Invoke("wait", new object[] { conversation, parameterValues, options })[0];
        }
    }
}

// Stand-in for Enterprise Library's TextExceptionFormatter (ExceptionHandling assembly): the text
// the logging handler writes for an exception: the handling id, then each exception of the chain
// (type, message, source, data, stack trace), outermost first.
using System;
using System.Collections;
using System.Globalization;
using System.Text;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public class TextExceptionFormatter
    {
        readonly Exception exception;
        readonly Guid handlingInstanceId;

        public TextExceptionFormatter(Exception exception, Guid handlingInstanceId)
        {
            this.exception = exception ?? throw new ArgumentNullException(nameof(exception));
            this.handlingInstanceId = handlingInstanceId;
        }

        public string Format()
        {
            var text = new StringBuilder();
            text.AppendLine("HandlingInstanceID: " + handlingInstanceId);
            text.AppendLine($"An exception of type '{exception.GetType().FullName}' occurred and was caught.");
            text.AppendLine(DateTime.Now.ToString("G", CultureInfo.CurrentCulture));

            int depth = 0;
            // Writes only type, message, source, data and stack trace for each exception, whereas
            // Enterprise Library's formatter also writes additional info (machine, app domain,
            // identities) and each exception's other public properties.
            for (Exception current = exception; current != null; current = current.InnerException, depth++)
            {
                string indent = new string('\t', depth);
                if (depth > 0) text.AppendLine(indent + "Inner Exception");
                text.AppendLine(indent + "Type : " + current.GetType().AssemblyQualifiedName);
                text.AppendLine(indent + "Message : " + current.Message);
                text.AppendLine(indent + "Source : " + current.Source);
                foreach (DictionaryEntry item in current.Data)
                {
                    text.AppendLine($"{indent}Data : {item.Key} = {item.Value}");
                }
                text.AppendLine(indent + "Stack Trace : " + current.StackTrace);
            }
            return text.ToString();
        }
    }
}

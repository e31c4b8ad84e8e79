// Stand-in for the Exception Management Application Block (Microsoft.ApplicationBlocks.ExceptionManagement):
// the base exception class and the exception-to-XML serializer, the members its callers use.
using System;
using System.Collections.Specialized;
using System.Runtime.Serialization;
using System.Xml;

namespace Microsoft.ApplicationBlocks.ExceptionManagement
{
    [Serializable]
    public class BaseApplicationException : ApplicationException
    {
        public BaseApplicationException() { }
        public BaseApplicationException(string message) : base(message) { }
        public BaseApplicationException(string message, Exception inner) : base(message, inner) { }
        protected BaseApplicationException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }

    public sealed class ExceptionManager
    {
        private ExceptionManager() { }

        /// <summary>The exception and its inner exceptions, outermost first, as an XML document.</summary>
        public static XmlDocument SerializeToXml(Exception exception, NameValueCollection additionalInfo)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement root = doc.CreateElement("Exception");
            doc.AppendChild(root);
            if (additionalInfo != null)
            {
                XmlElement info = doc.CreateElement("AdditionalInformation");
                foreach (string key in additionalInfo)
                    info.SetAttribute(XmlConvert.EncodeLocalName(key), additionalInfo[key]);
                root.AppendChild(info);
            }
            for (Exception e = exception; e != null; e = e.InnerException)
            {
                XmlElement node = doc.CreateElement("ExceptionInformation");
                node.SetAttribute("ExceptionType", e.GetType().FullName);
                node.SetAttribute("Message", e.Message);
                node.SetAttribute("Source", e.Source ?? "");
                XmlElement trace = doc.CreateElement("StackTrace");
                trace.InnerText = e.StackTrace ?? "";
                node.AppendChild(trace);
                root.AppendChild(node);
            }
            return doc;
        }
    }
}

/*
 * Sends a SOAP 1.1 request built from a hashtable of parameters and collects the text of each
 * result element in the answer. The envelope is built with XmlDocument, so parameter values are
 * escaped as XML text, and it is posted as UTF-8. The answer is parsed with the same namespace
 * that was used for the request elements.
 */
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;

namespace PosSync
{
    /// <summary>
    /// Calls the head office's SOAP 1.1 web service.
    /// </summary>
    public class WebSvcCaller
    {
        /// <summary>
        /// Used for the method and parameter elements, for the SOAPAction header and for the lookup
        /// of Result elements, so all three must match what the service uses.
        /// </summary>
        private const string Namespace = "http://tempuri.org/";

        /// <summary>
        /// Posts methodName with one child element per entry of pars, and returns one PosMsg per
        /// &lt;methodName&gt;Result element of the answer. An answer other than HTTP success throws
        /// WebException.
        /// </summary>
        public static List<PosMsg> QuerySoapWebServiceList(Hashtable pars, string url, string methodName)
        {
            XmlDocument request = new XmlDocument();
            request.LoadXml("<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body/></soap:Envelope>");
            XmlElement method = request.CreateElement(methodName, Namespace);
            // Hashtable order is not defined, so the parameter elements may appear in any order; a
            // null value gives an empty element.
            foreach (DictionaryEntry entry in pars)
            {
                XmlElement par = request.CreateElement(entry.Key.ToString(), Namespace);
                par.InnerText = entry.Value == null ? "" : entry.Value.ToString();
                method.AppendChild(par);
            }
            // The envelope's first child is the empty Body element from the template.
            request.DocumentElement.FirstChild.AppendChild(method);
            byte[] body = Encoding.UTF8.GetBytes(request.OuterXml);

            HttpWebRequest web = (HttpWebRequest)WebRequest.Create(url);
            web.Method = "POST";
            web.ContentType = "text/xml; charset=utf-8";
            // SOAP 1.1 expects the action in double quotes; for DownLoadData it is the namespace
            // followed by DownLoadData.
            web.Headers.Add("SOAPAction", "\"" + Namespace + methodName + "\"");
            web.ContentLength = body.Length;
            using (Stream stream = web.GetRequestStream())
            {
                stream.Write(body, 0, body.Length);
            }

            XmlDocument answer = new XmlDocument();
            using (WebResponse response = web.GetResponse())
            using (Stream stream = response.GetResponseStream())
            {
                answer.Load(stream);
            }
            List<PosMsg> list = new List<PosMsg>();
            // Matched by local name and namespace wherever they sit: DownLoadData collects every
            // DownLoadDataResult element, and an answer with none gives an empty list.
            foreach (XmlNode node in answer.GetElementsByTagName(methodName + "Result", Namespace))
            {
                list.Add(new PosMsg { Value = node.InnerText });
            }
            return list;
        }
    }
}

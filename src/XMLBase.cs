/*
 * Loads one XML file from the application's base directory at construction and answers XPath
 * queries against it. GetServiceConfig turns Service and Event nodes into ServiceModel and
 * EventModel objects, filtering events by Type and TmType, and it reads every text value through
 * GetNodeValue, which gives "" for missing elements. Deserialize works on its own: it turns any
 * XML string into an object of the given type with XmlSerializer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace PosSync
{
    /// <summary>
    /// An XML file of the application folder: the XML config or a mapping file.
    /// </summary>
    public class XMLBase
    {
        /// <summary>
        /// Filled once by the constructor; a missing file or malformed XML makes the constructor
        /// throw.
        /// </summary>
        private XmlDocument doc = new XmlDocument();

        public XMLBase(string fileName)
        {
            using (FileStream fs = File.OpenRead(AppDomain.CurrentDomain.BaseDirectory + fileName))
            {
                doc.Load(fs);
            }
        }

        public XmlNode GetNodeObject(string path)
        {
            // Returns null when the XPath matches nothing.
            return doc.SelectSingleNode(path);
        }

        /// <summary>
        /// The text of the child element name, or "" when the node has none.
        /// </summary>
        public string GetNodeValue(XmlNode node, string name)
        {
            XmlNode child = node == null ? null : node.SelectSingleNode(name);
            return child == null ? "" : child.InnerText;
        }

        /// <summary>
        /// The Service nodes under root with their events of the given Type ("1" interval, "2"
        /// daily) and TmType ("DownLoad" or "Upload"; "" takes both).
        /// </summary>
        public List<ServiceModel> GetServiceConfig(string root, string type, string tmType)
        {
            List<ServiceModel> serviceList = new List<ServiceModel>();
            // root is an XPath prefix: a root of "X" selects every Service child of the X
            // elements.
            foreach (XmlNode serviceNode in doc.SelectNodes(root + "/Service"))
            {
                ServiceModel sm = new ServiceModel();
                sm.Url = GetNodeValue(serviceNode, "WebUrl");
                sm.EventList = new List<EventModel>();
                foreach (XmlNode eventNode in serviceNode.SelectNodes("Event"))
                {
                    // A missing Type element reads as "", so such an event matches only a type of
                    // "".
                    if (GetNodeValue(eventNode, "Type") != type)
                        continue;
                    // An empty tmType skips this filter; otherwise TmType must match exactly,
                    // including case.
                    if (tmType != "" && GetNodeValue(eventNode, "TmType") != tmType)
                        continue;
                    EventModel em = new EventModel();
                    em.TmType = GetNodeValue(eventNode, "TmType");
                    em.ClassName = GetNodeValue(eventNode, "ClassName");
                    em.TableName = GetNodeValue(eventNode, "TableName");
                    em.FunctionName = GetNodeValue(eventNode, "FunctionName");
                    em.DownType = GetNodeValue(eventNode, "DownType");
                    em.SyncHisDay = GetNodeValue(eventNode, "SyncHisDay");
                    // TimerInfo children are kept in document order; an event with none gets an
                    // empty list.
                    em.TimerInfo = new List<string>();
                    foreach (XmlNode timerNode in eventNode.SelectNodes("TimerInfo"))
                    {
                        em.TimerInfo.Add(timerNode.InnerText);
                    }
                    sm.EventList.Add(em);
                }
                // A service is added even when none of its events pass the filters, with an empty
                // EventList.
                serviceList.Add(sm);
            }
            return serviceList;
        }

        public override string ToString()
        {
            return doc.OuterXml;
        }

        /// <summary>
        /// The XML's root element must be one XmlSerializer expects for type, or Deserialize throws
        /// InvalidOperationException.
        /// </summary>
        public static object Deserialize(Type type, string xml)
        {
            using (StringReader sr = new StringReader(xml))
            {
                return new XmlSerializer(type).Deserialize(sr);
            }
        }
    }
}

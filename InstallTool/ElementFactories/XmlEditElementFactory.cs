/*
 * Builds "xmledit" XElements that describe edits to an XML file: deleting a node, adding a node,
 * and setting or deleting an attribute. Every element carries the target filename and an xpath.
 * Only AddNode nests content: it wraps the parsed node in a "parameters" child and records where
 * to put it in an "insert" attribute. The element is only built here, so a bad xpath or filename
 * only shows up wherever the element is later applied.
 */
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
    public static class XmlEditElementFactory
    {
        /// <summary>
        /// Written out through ToString, so the insert attribute holds the member name exactly as
        /// cased here, e.g. "Before".
        /// </summary>
        public enum InsertType
        {
            After,
            Before,
            Into
        }

        internal static XElement DeleteNode(string filename, string xpath)
        { return new XElement("xmledit", 
            new XAttribute("action", "delete"),
            new XAttribute("filename", filename),
            new XAttribute("xpath", xpath));
        }

        internal static XElement AddNode(string filename, InsertType insertType, string outerXml, string xpath)
        {
            // XElement.Parse throws if outerXml is not one well-formed element, so malformed input
            // fails here, while the edit is being built.
            XElement parameters = new XElement("parameters",
                XElement.Parse(outerXml));

            return new XElement("xmledit", 
                new XAttribute("action", "add"),
                new XAttribute("filename", filename),
                new XAttribute("insert", insertType.ToString()),
                new XAttribute("xpath", xpath),
                parameters);
        }

        internal static XElement SetAttribute(string filename, string xpath, string attributeName, string attributeValue)
        {
            return new XElement("xmledit",
                new XAttribute("action", "setattribute"),
                new XAttribute("attributename", attributeName),
                new XAttribute("attributevalue", attributeValue),
                new XAttribute("filename", filename),
                new XAttribute("xpath", xpath));
        }

        internal static XElement DelAttribute(string filename, string xpath, string attributeName)
        {
            return new XElement("xmledit",
                new XAttribute("action", "delattribute"),
                new XAttribute("attributename", attributeName),
                new XAttribute("filename", filename),
                new XAttribute("xpath", xpath));
        }

    }
}

using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace Fendelor.InstallManager.InstallTool.Utility
{
    public static class XmlUtility
    {
        /// <summary>
        /// A positional XPath to the node, such as /config[1]/add[2] or /config[1]/add[2]/@key,
        /// that SelectNodes on the same document finds again. Elements in a namespace are counted
        /// among all element siblings (*[n]).
        /// </summary>
        public static string GetXPathToNode(XmlNode node)
        {
            if (node == null || node.NodeType == XmlNodeType.Document)
            {
                return string.Empty;
            }
            if (node.NodeType == XmlNodeType.Attribute)
            {
                return GetXPathToNode(((XmlAttribute)node).OwnerElement) + "/@" + node.Name;
            }

            bool named = node.NodeType == XmlNodeType.Element && node.NamespaceURI.Length == 0;
            int position = 1;
            for (XmlNode sibling = node.PreviousSibling; sibling != null; sibling = sibling.PreviousSibling)
            {
                if (sibling.NodeType == node.NodeType && (!named || sibling.Name == node.Name))
                {
                    position++;
                }
            }

            string step;
            switch (node.NodeType)
            {
                case XmlNodeType.Element:
                    step = named ? node.Name : "*";
                    break;
                case XmlNodeType.Comment:
                    step = "comment()";
                    break;
                default:
                    step = "text()";
                    break;
            }
            return GetXPathToNode(node.ParentNode) + "/" + step + "[" + position + "]";
        }

        /// <summary>
        /// The same positional path for an element of an XDocument.
        /// </summary>
        public static string GetXPathToNode(XElement element)
        {
            if (element == null)
            {
                return string.Empty;
            }

            bool named = element.Name.NamespaceName.Length == 0;
            int position = (named ? element.ElementsBeforeSelf(element.Name) : element.ElementsBeforeSelf()).Count() + 1;
            return GetXPathToNode(element.Parent) + "/" + (named ? element.Name.LocalName : "*") + "[" + position + "]";
        }
    }
}

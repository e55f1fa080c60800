using System;
using System.Xml;
using System.Text.RegularExpressions;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    /// <summary>
    /// Keeps the inner XML of a parameters element with namespace declarations removed.
    /// </summary>
    public class ParametersCommand : ScriptCommandBase
    {
        public string Tag { get; set; }

        public ParametersCommand(string xml, InstallToolContext context) : base(context)
        {
            _installtype = eInstallType.Parameters;
            PopulateTag(xml);
        }

        private void PopulateTag(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            Tag = StripNameSpaces(doc.ChildNodes[0].InnerXml);
        }

        /// <summary>
        /// As per the Microsoft team, the "InnerXml" property of the XmlDocument object, will retun the XMLNS & XSI namespaces as part of 
        /// the XML. This will cause issues as the xpathNavigator will expect a namespace identifier in the _XPath.
        /// So it is to be removed.
        /// </summary>
        /// <param name="xml">XML to be parsed</param>
        private string StripNameSpaces(string xml)
        {
            var returner = xml;
            var namespacedTag = new Regex(@"<[^>]*((xmlns(:\w+)?)|(xsi(:\w+)?))\s*=\s*(""[^""]*"")[^>]*>");
            var namespaceAttribute = new Regex(@"((xmlns(:\w+)?)|(xsi(:\w+)?))\s*=\s*(""[^""]*"")");
            var match = namespacedTag.Match(returner);

            // Removes the xmlns and xsi attributes one tag at a time, so XPath queries can match
            // without namespace prefixes; each pass searches from the start again.
            while (match.Success)
            {
                returner = returner.Replace(match.Value, namespaceAttribute.Replace(match.Value, ""));
                match = namespacedTag.Match(returner);
            }

            return returner;
        }

    }
}

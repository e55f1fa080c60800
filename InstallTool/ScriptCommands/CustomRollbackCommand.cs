/*
 * Keeps the inner XML of a script element. When started, it substitutes variable values into that
 * XML, passes it to the context's rollback manager through AddCustomCommands, and commits the
 * returned handlers at once.
 */
using System.Xml;
using System.Xml.XPath;
using Fendelor.InstallManager.InstallTool.Rollback;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class CustomRollbackCommand : ScriptCommandBase
    {
        public string InnerXml { get; set; }

        public CustomRollbackCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.CustomRollback;
            PopulateTag(xml);
        }

        private void PopulateTag(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            // Only the content of the root element is kept; the element's own attributes are
            // dropped.
            InnerXml = doc.ChildNodes[0].InnerXml;
        }

        public override void Start()
        {
            RollbackInstance rollback = Context.Rollback.AddCustomCommands(ReplaceVariableValues(InnerXml));
            rollback.Commit();
        }
    }
}

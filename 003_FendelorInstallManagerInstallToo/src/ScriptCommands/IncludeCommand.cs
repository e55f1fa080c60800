using System.Xml.Linq;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    /// <summary>
    /// <code>
    /// <include filename="" />
    /// </code>
    /// Runs the elements under the root of another script file, in this script's context.
    /// </summary>
    public class IncludeCommand : ScriptCommandBase, IScriptCommand
    {
        public IncludeCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Generic;
            ParseXML(xml);
        }

        public override void Start()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);

            foreach (XElement element in XElement.Load(Filename).Elements())
            {
                foreach (IScriptCommand command in ScriptCommandFactory.CreateChildScriptElements(element.ToString(SaveOptions.DisableFormatting), Context))
                {
                    if (Context.QuitFast)
                    {
                        return;
                    }
                    StartCommand(command);
                }
            }

            base.Start();
        }

        private string Filename
        {
            get { return GetParam("filename"); }
        }
    }
}

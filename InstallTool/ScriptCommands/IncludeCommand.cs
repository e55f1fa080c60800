using System.Collections.Generic;
using System.Linq;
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

            // The file is read again on each run, so the groups it registers are dropped after the
            // run; otherwise the next run would register them twice.
            List<string> groupNames = Context.GroupDictionary.Keys.ToList();
            try
            {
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
            }
            finally
            {
                foreach (string name in Context.GroupDictionary.Keys.Except(groupNames).ToList())
                {
                    Context.GroupDictionary.Remove(name);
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

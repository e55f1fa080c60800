/*
 * While script command: sets its install type, then reads its parameters from the supplied XML.
 */
namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class WhileCommand : ScriptCommandBase, IScriptCommand
    {
        public WhileCommand(string xml, InstallToolContext context)
            :base(context)
        {
            _installtype = eInstallType.While;

            ParseXML(xml);
        }
    }
}

/*
 * Script command for a section: on start it logs itself when the configuration enables command
 * logging, then continues with the base start.
 */
namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class SectionCommand : ScriptCommandBase, IScriptCommand 
    {

        public SectionCommand(InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Section;
        }

        public override void Start()
        {
            if (Context.Config.IsCommandLoggingEnabled)
            {
                LogCommand(this);
            }

            base.Start();
        }
    }
}

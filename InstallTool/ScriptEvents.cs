/*
 * Callback shape for InstallToolContext.ScriptEvent, which also logs every raised message as
 * information.
 */
namespace Fendelor.InstallManager.InstallTool
{
    public delegate void ScriptEventHandler(ScriptCommands.EventType eventType, string message);
}

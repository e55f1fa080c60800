/*
 * Kinds of message passed to ScriptEventHandler subscribers.
 */
namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public enum EventType
    {
        Command,
        Info,
        Error
    };
}

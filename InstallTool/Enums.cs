/*
 * Enumerations shared by the install tool: hive choice, each script command's kind (returned by
 * IScriptCommand.InstallType), a command's flow role, and comparison operators.
 */
using System;

namespace Fendelor.InstallManager.InstallTool
{
    public enum HiveType
    {
        LocalMachine,
        CurrentUser
    };
    public enum eInstallType
    {
        CustomRollback,
        Database,
        Directory,
        Else,
        Error,
        Event,
        EventLog,
        File,
        ForEach,
        Generic,
        Group,
        If,
        IIS,
        Logic,
        Parameters,
        Process,
        Quit,
        Registry,
        Section,
        Service,
        Settings,
        TextEdit,
        Wait,
        Watch,
        While,
        Var,
        XmlEdit,
        Zip
    }

    /// <summary>
    /// Type of IScriptCommand.FlowType, which, unlike InstallType, has a setter.
    /// </summary>
    public enum eFlowType { Action, Condition, Loop, Lookup }
    public enum eCompareType { GreaterThan, GreaterThanOrEqual, LessThan, LessThanOrEqual, Equal, NotEqual, StartsWith, Contains }
}

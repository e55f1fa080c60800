/*
 * Contract for a script command node: commands form a tree through Children, are filled from XML
 * through AddChildren and AddParams, and run through Start.
 */
using System.Collections.Generic;
namespace Fendelor.InstallManager.InstallTool
{
    public interface IScriptCommand
    {
        List<IScriptCommand> Children { get; set; }
        bool ContinueOnError { get; }
        bool GenRollback { get; }
        void AddChildren(string xml);
        void AddParams(string xml);
        Dictionary<string, string> Params { get; set; }
        /// <summary>
        /// Returns the appropriate enum for use in InstallEngine
        /// </summary>
        eInstallType InstallType { get; }
        eFlowType FlowType { get; set; }
        string Name { get; set; }
        void Start();
        string GetParam(string param);
    }
}

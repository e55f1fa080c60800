/*
 * Runs the base command once per comma-separated item in "values". Before each run it stores the
 * trimmed item in the variable named by "varout". For example, "a, b" sets the variable to "a" and
 * then to "b". "a,,b" also produces a pass with an empty value.
 */
using System;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class ForEachCommand
        : ScriptCommandBase
    {
        public ForEachCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.ForEach;

            ParseXML(xml);
        }

        public override void Start()
        {
            InstallUtility.ValidateParameter(VarOut, "varout", LineNumber);
            InstallUtility.ValidateParameter(Values, "values", LineNumber);

            // Split keeps empty entries, so a trailing comma adds one more pass with an empty
            // string.
            string[] arr = Values.Split(',');

            // Multiple values identified in the string, loop
            foreach(string val in arr)
            {
                Context.VariableManager.SetVariable(VarOut, val.Trim());

                base.Start();
            }
        }


        private string Values
        {
            get { return GetParam("values"); }
        }
    }

    
    
}

using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Fendelor.Logging;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    /// <summary>
    /// What every script element shares: its attributes (Params), its child commands, the script
    /// line it came from, variable references in attribute text, error reporting and the default
    /// run of the children in order.
    /// </summary>
    public abstract class ScriptCommandBase : IScriptCommand
    {
        /// <summary>
        /// A reference to a variable in attribute text: %name%. An unknown name is left as written.
        /// </summary>
        private static readonly Regex VariableReference = new Regex(@"%([\w.]+)%");

        protected eInstallType _installtype;
        protected string _name = string.Empty;
        protected List<IScriptCommand> _children = new List<IScriptCommand>();

        protected ScriptCommandBase(InstallToolContext context)
        {
            Context = context;
            Params = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        }

        protected InstallToolContext Context { get; private set; }

        public eInstallType InstallType { get { return _installtype; } }

        public eFlowType FlowType { get; set; }

        public Dictionary<string, string> Params { get; set; }

        public List<IScriptCommand> Children
        {
            get { return _children; }
            set { _children = value; }
        }

        /// <summary>
        /// The element name, unless a name attribute gives another.
        /// </summary>
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        /// <summary>
        /// The script line of the element (its LM_ln attribute), or 0.
        /// </summary>
        protected int LineNumber
        {
            get
            {
                int line;
                string value;
                return Params.TryGetValue("LM_ln", out value) && int.TryParse(value, out line) ? line : 0;
            }
        }

        public bool ContinueOnError
        {
            get { return InstallUtility.ParseBoolean(GetParam("continueonerror")); }
        }

        /// <summary>
        /// False (genrollback="false") keeps the command from recording rollback.
        /// </summary>
        public bool GenRollback
        {
            get { return GetParam("genrollback").ToLower() != "false"; }
        }

        protected string Action
        {
            get { return GetParam("action"); }
        }

        protected string VarOut
        {
            get { return GetParam("varout"); }
        }

        protected void ParseXML(string xml)
        {
            AddParams(xml);
            AddChildren(xml);
        }

        /// <summary>
        /// Takes the root element's attributes; the element name is the Name unless a name
        /// attribute is given.
        /// </summary>
        public void AddParams(string xml)
        {
            XElement root = XElement.Parse(xml);
            _name = root.Name.LocalName;
            foreach (XAttribute attribute in root.Attributes())
            {
                Params[attribute.Name.LocalName] = attribute.Value;
            }
            if (Params.ContainsKey("name"))
            {
                _name = Params["name"];
            }
        }

        /// <summary>
        /// Appends one command for each child element of the root.
        /// </summary>
        public void AddChildren(string xml)
        {
            foreach (XElement child in XElement.Parse(xml).Elements())
            {
                _children.AddRange(ScriptCommandFactory.CreateChildScriptElements(child.ToString(SaveOptions.DisableFormatting), Context));
            }
        }

        /// <summary>
        /// The attribute's value (name matched ignoring case) with variable references replaced;
        /// "" when it is missing.
        /// </summary>
        public string GetParam(string param)
        {
            string value;
            return Params.TryGetValue(param, out value) ? ReplaceVariableValues(value) : string.Empty;
        }

        protected string ReplaceVariableValues(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            return VariableReference.Replace(text, match => Context.VariableManager.GetVariableValue(match.Groups[1].Value) ?? match.Value);
        }

        protected void SetVarOut(object value)
        {
            Context.VariableManager.SetVariable(VarOut, value);
        }

        /// <summary>
        /// Sets the variable varout.key, as process does for "pid" and "returncode".
        /// </summary>
        protected void SetComplexVarOut(string key, object value)
        {
            Context.VariableManager.SetVariable(VarOut + "." + key, value);
        }

        protected string ErrorString(string msg)
        {
            return string.Format("Error on line {0}. {1}", LineNumber, msg);
        }

        protected void InvalidAction()
        {
            throw new Exception(ErrorString(string.Format("Invalid action '{0}' for {1}.", Action, _installtype)));
        }

        protected void ReportError(string msg)
        {
            ReportError(msg, null);
        }

        /// <summary>
        /// Throws, or with continueonerror="true" logs the error and goes on.
        /// </summary>
        protected void ReportError(string msg, Exception ex)
        {
            if (ContinueOnError)
            {
                LogAndNotify(ErrorString(msg), ex);
            }
            else
            {
                throw new Exception(ErrorString(msg), ex);
            }
        }

        protected void LogAndNotify(string msg, Exception ex)
        {
            Context.Log(msg, LogSeverity.Error, ex);
            Context.OnScriptEvent(EventType.Error, msg);
        }

        protected void LogCommand(IScriptCommand cmd)
        {
            ScriptCommandBase command = cmd as ScriptCommandBase;
            string message = string.Format("Line {0}: {1} {2} {3}", command == null ? 0 : command.LineNumber, cmd.InstallType, cmd.Name,
                command == null ? string.Empty : command.Action).TrimEnd();
            Context.OnScriptEvent(EventType.Command, message);
        }

        /// <summary>
        /// Runs one command, recording rollback only when the command allows it.
        /// </summary>
        protected void StartCommand(IScriptCommand cmd)
        {
            if (Context.Config.IsCommandLoggingEnabled && cmd.InstallType != eInstallType.Section)
            {
                LogCommand(cmd);
            }

            bool activated = Context.Rollback.Activated;
            Context.Rollback.Activated = activated && cmd.GenRollback;
            try
            {
                cmd.Start();
            }
            finally
            {
                Context.Rollback.Activated = activated;
            }
        }

        /// <summary>
        /// Runs the children in order, leaving out else branches, until a quit. A while element
        /// runs them again and again as long as its condition holds (see Condition).
        /// </summary>
        public virtual void Start()
        {
            do
            {
                if (_installtype == eInstallType.While && !Condition())
                {
                    break;
                }

                foreach (IScriptCommand child in _children)
                {
                    if (Context.QuitFast)
                    {
                        return;
                    }
                    if (child.InstallType != eInstallType.Else)
                    {
                        StartCommand(child);
                    }
                }
            } while (_installtype == eInstallType.While && !Context.QuitFast);
        }

        /// <summary>
        /// The while condition: the variable varname compared with varvalue by ctype (a name of
        /// eCompareType, Equal when empty), or without varvalue, whether varname is set.
        /// </summary>
        private bool Condition()
        {
            string varName = GetParam("varname");
            InstallUtility.ValidateParameter(varName, "varname", LineNumber);
            if (!Params.ContainsKey("varvalue"))
            {
                return Context.VariableManager.ContainsVariable(varName);
            }

            string compare = GetParam("ctype");
            eCompareType compareType = compare == string.Empty ? eCompareType.Equal : (eCompareType)Enum.Parse(typeof(eCompareType), compare, true);
            return InstallUtility.Compare(Context.VariableManager.GetVariableValue(varName), GetParam("varvalue"), compareType, LineNumber);
        }
    }
}

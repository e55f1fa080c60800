using System.Security.Principal;
using Ionic.Zip;
using System.Security.Cryptography;
using System.Security.AccessControl;
using Fendelor.InstallManager.InstallTool.Utility;
using Microsoft.Win32;
using Fendelor.InstallManager.InstallTool.ElementFactories;
using Fendelor.InstallManager.InstallTool.Rollback;
using System.Text.RegularExpressions;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
  /// <summary>
  /// A named block of child commands that runs only when its "execute" parameter allows it.
  /// </summary>
  public class GroupCommand : ScriptCommandBase, IScriptCommand
  {

    #region Constructor/Destructor

    /// <summary>
    /// Create a GroupCommand object and parse the given xml string.
    /// </summary>
    /// <param name="xml">xml representation of a GroupCommand</param>
    /// <param name="context">The current InstallTool context</param>
    public GroupCommand(string xml, InstallToolContext context)
      : base(context)
    {
      _installtype = eInstallType.Group;
      // Sets the install type before parsing so the parser sees the command as a group.
      ParseXML(xml);
    }

    #endregion

    #region Public Methods
    /// <summary>
    /// Perform the actual work the GroupCommand is designed to do
    /// </summary>
    public override void Start()
    {
      // check parameters
      InstallUtility.ValidateParameter(Name, "name", LineNumber);

      // make sure we're really supposed to execute this
      if (Execute)
      {
        base.Start();
      }
    }

    /// <summary>
    /// determines whether or not this grouping is supposed to 
    /// be executed
    /// </summary>
    private bool Execute
    {
      get
      {
        string execute = GetParam("execute");
        // A missing or empty value means run; any text other than "true" or "false"
        // (case-insensitive) makes bool.Parse throw a FormatException.
        return string.IsNullOrEmpty(execute) || bool.Parse(execute);
      }
    }
    #endregion
  }

}

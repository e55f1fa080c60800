/*
 * Ends a script run on purpose: Start throws an Exception whose text is the "message" parameter,
 * or "Script error" when that parameter is empty. Because Start throws and never calls base.Start,
 * nothing queued after it by the base class runs.
 */
using System;
using System.Net.Sockets;
using System.IO;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using Fendelor.InstallManager.InstallTool.Utility;
using Ionic.Zip;
using System.IO.Compression;
using Fendelor.InstallManager.InstallTool.Rollback;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class ErrorCommand
        : ScriptCommandBase
    {
        public ErrorCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Error;
            
            ParseXML(xml);
        }

        public override void Start()
        {
            throw new Exception(Message);
        }

        #region XML properties

        private string Message
        {
            get
            {
                string val = GetParam("message");
                if (val == string.Empty)
                {
                    val = "Script error";
                }
                return val;
            }
        }

        #endregion
    }
}

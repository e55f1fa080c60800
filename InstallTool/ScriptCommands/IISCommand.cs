/*
 * Creates or deletes an IIS website through IISConfigurationManager, based on the lower-cased
 * "action" parameter. Both branches pass the same string from GetParametersValue straight to the
 * manager. An unrecognised action goes to InvalidAction. base.Start is called afterwards for
 * whichever branch returned normally. No rollback step is recorded for either action.
 */
using System;
using System.DirectoryServices;
using Fendelor.InstallManager.InstallTool.Utility;
using Ionic.Zip;
using System.IO.Compression;
using Fendelor.InstallManager.InstallTool.Rollback;
using Fendelor.Configuration.IIS;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class IISCommand
        : ParameterizedScriptCommand
    {
        public IISCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.IIS;
            
            ParseXML(xml);
        }

        public override void Start()
        {
            // Lower-casing lets "CreateWebsite" and "createwebsite" take the same branch.
            switch(Action.ToLower())
            {
                case "createwebsite":
                    CreateWebsite();
                    break;
                case "deletewebsite":
                    DeleteWebsite();
                    break;
                default:
                    InvalidAction();
                    break;
            }

            base.Start();
        }
        
        private void DeleteWebsite()
        {
            string parametersValue = GetParametersValue();
            IISConfigurationManager manager = new IISConfigurationManager();
            manager.DeleteWebSite(parametersValue);
        }

        private void CreateWebsite()
        {
            string parametersValue = GetParametersValue();
            IISConfigurationManager manager = new IISConfigurationManager();
            manager.CreateWebSite(parametersValue);
        }
    }
}

/*
 * Handles the quit, wait and else commands, chosen by the element name at construction; every
 * other name stays Generic. Quit sets Context.QuitFast and wait sleeps, and neither calls
 * base.Start(). All other types, including Else, go to base.Start().
 */
using System;
using System.Threading;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class GenericCommand : ScriptCommandBase, IScriptCommand
    {
        public GenericCommand(string xml, InstallToolContext context)
            : base(context)
        {
 			_installtype = eInstallType.Generic;
            ParseXML(xml);
            switch (_name.ToLower())
            {
                case "quit":
                    _installtype = eInstallType.Quit;
                    break;
                case "wait":
                    _installtype = eInstallType.Wait;
                    break;
                case "else": // Used by IfProductNotInstalled
                    _installtype = eInstallType.Else;
                    break;
            }
        }

        public override void  Start()
        {
            switch (_installtype)
            {
                case eInstallType.Quit:
                    Context.QuitFast = true;
                    break;

             
                case eInstallType.Wait:
                    {
                        int waitTime = 0;

                        // A TimeOut that does not parse skips the wait. Parsed values are clamped
                        // to 1..86400 seconds, so "0" waits 1 second and "100000" waits one day.
                        if (Int32.TryParse(GetParam("TimeOut"), out waitTime))
                        {
                            if (waitTime > 86400)
                            {
                                waitTime = 86400;
                            }
                            if (waitTime <= 0)
                            {
                                waitTime = 1;
                            }
                            // The calling thread is blocked for the whole wait.
                            Thread.Sleep(waitTime * 1000);
                        }
                    }
                    break;

                default:
                    base.Start();
                    break;
            }
        }
    }
}

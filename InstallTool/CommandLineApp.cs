/*
 * Console entry point that turns command-line switches into an InstallToolConfig and runs one
 * install script through an Installer. Main prints a banner, then ProcessArgs fills the static
 * option fields through NDesk.Options. If help was asked for, or the arguments were missing,
 * unparsable or had no section, usage is printed and -1 returned; otherwise DoWork builds the
 * config from those fields and executes it. The static fields are the only link between parsing
 * and config building, so ProcessArgs must run before GetInstallToolConfig. Failures during
 * execution are printed, logged and turned into a -1 exit code after a key press.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

using Fendelor.InstallManager.InstallTool.Utility;

using NDesk.Options;

using Fendelor.Logging;

namespace Fendelor.InstallManager.InstallTool
{
    public class CommandLineApp
    {
        private static string _archivePath = null;
        private static string _sectionName = null;
        private static string _externalScriptPath = null;
        private static string _archivePassword = null;
        private static bool _lemssServerVarsDisabled = false;
        private static bool _inDebugMode = false;
        private static bool _printVars = false;

        /// <summary>
        /// Kept after parsing so ShowHelp can list the option descriptions.
        /// </summary>
        private static OptionSet _optionSet = null;
		private static bool _showHelp = false;

        /// <summary>
        /// Raw text of the -v switch, left unsplit until InitializeVariables parses it into
        /// name/value pairs.
        /// </summary>
        private static string _varString = string.Empty;

        /// <summary>
        /// Used only by LogAndPrint, which logs every message at error severity.
        /// </summary>
        private static LogWrap _logWrap = new LogWrap("InstallTool");

		[STAThread]
		public static int Main(string[] args)
		{
            int returnValue = 0;

            PrintOpeningText();
            ProcessArgs(args);

            if (_showHelp) 
            {
                ShowHelp(_optionSet);
                // The help path exits with -1, the same code DoWork returns on failure.
                returnValue = -1;
            }
            else
            {
                returnValue = DoWork();
            }

            return returnValue;
        }

        private static void PrintOpeningText()
        {
            Console.WriteLine("InstallTool version {0}", Assembly.GetExecutingAssembly().GetName().Version);
            Console.WriteLine("Copyright 2010 Fendelor, Inc.");
            Console.WriteLine();
        }

        private static void ProcessArgs(string[] args)
        {
            // Options ending in "=" require a value; for plain flags NDesk passes a non-null value
            // when the flag is given and null when it is negated with a trailing minus, hence the
            // != null tests.
            OptionSet o = new OptionSet()
                .Add("a|archive=", "Archive {FILENAME} to execute", a =>
                {
                    _archivePath = a;
                })
				.Add("d|debugmode", "Turn on debug mode", a => _inDebugMode = (a != null))
                .Add("h|help", "Show this message and exit", h => _showHelp = (h != null))
                .Add("nolemssservervars", "Exclude LEMSS server variables", l => _lemssServerVarsDisabled = (l != null))
                .Add("p|password=", "Archive {PASSWORD}", p =>
                {
                    _archivePassword = p;
                })
                .Add("printvars", "Print variables after execution", p => _printVars = (p != null))
                .Add("s|section=", "{SECTION} to execute", s =>
                {
                    _sectionName = s;
                })
                .Add("x|script=", "External script named {FILENAME} to execute", x =>
                {
                    _externalScriptPath = x;
                })
				.Add("v|vars=", "{VARIABLES} in name/value format (e.g. name1=value1, name2=value2...)", v =>
                { 
                    _varString = v; 
                });			
            
            _optionSet = o;

            // With no arguments at all, parsing is skipped and help is shown.
            if (args.Length == 0)
            {
                _showHelp = true;
                return;
            }

            try
            {
                _optionSet.Parse(args);
                // The section is the one switch that must be present; without it help is shown
                // instead of running.
                if (_sectionName == null)
                {
                    _showHelp = true;
                }
            }
            catch (Exception)
            {
                // Any parse failure, such as "-a" given with no filename, falls back to help
                // rather than ending the program with an exception.
                _showHelp = true;
            }
        }

		static void ShowHelp(OptionSet optionSet)
        {
            Console.WriteLine("Execute an install script or archive.");
			Console.WriteLine();

            Console.WriteLine("Usage:");
            Console.WriteLine("installtool -section=SECTION -archive=FILENAME [-password=PASSWORD] [-debugmode] [--nolemssservervars] [--printvars]");
            Console.WriteLine();
            Console.WriteLine("installtool -section=SECTION -script=FILENAME [-archive=FILENAME] [-password=PASSWORD] [-debugmode] [--nolemssservervars] [printvars]");
			Console.WriteLine();

            Console.WriteLine("Options:");
			// Relies on ProcessArgs having built the option set, since the descriptions come from
			// it.
			optionSet.WriteOptionDescriptions (Console.Out);
		}

        public static int DoWork()
        {
            int returnValue = 0;
            try
            {
                // The installer is disposed even if ExecuteScript throws, and the config is built
                // inside the try, so a malformed -v string is reported the same way as a script
                // error.
                using (Installer installer = new Installer())
                {
                    InstallToolConfig config = GetInstallToolConfig();
                    
                    installer.ExecuteScript(config);
                    
                    if (_printVars)
                    {
                        PrintVariables(installer);
                    }
                }
            }
            catch (Exception exception)
            {
                Console.WriteLine("Exception(s) encountered.");
                Console.WriteLine();

                // Print stack trace
                LogAndPrint(exception.StackTrace);

                // Print exception strings
                Exception ex = exception;
                // Walks the inner-exception chain, so an exception wrapping one inner exception
                // prints two messages; only the outermost stack trace is printed.
                while (ex != null)
                {
                    Console.WriteLine();
                    if (exception.Message != null)
                    {
                        LogAndPrint(String.Format("Exception message: {0}", ex.Message));
                    }
                    ex = ex.InnerException;
                }
                Console.WriteLine();
                Console.WriteLine("Error in script execution. Press any key to continue.");
                // Blocks until a key is pressed before returning the failure code.
                Console.ReadKey();
                returnValue = -1;
            }

            return returnValue;
        }

        private static void LogAndPrint(string message)
        {
            Console.WriteLine(message);
            _logWrap.Log(message, LogSeverity.Error, LogCategory.Functionality);
        }

        private static void PrintVariables(Installer installTool)
        {
            Console.Out.WriteLine();
            ICollection<string> variableNames = installTool.GetVariableNames();
            foreach (string name in variableNames)
            {
                // Each value is fetched by name from the same installer after the script has run.
                Console.WriteLine("{0} = {1}", name, installTool.GetVariableValue(name));
            }
        }

        private static InstallToolConfig GetInstallToolConfig()
        {
            InstallToolConfig config = new InstallToolConfig
            {
                InitialScriptPath = _externalScriptPath, 
                ArchivePath = _archivePath,
                SectionName = _sectionName, 
                ArchivePassword = _archivePassword, 
                IsDebugMode = _inDebugMode,
                IsCommandLoggingEnabled = true,
                IncludeLEMSSServerVariables = !_lemssServerVarsDisabled,
            };

            // An empty password is passed on as null, so it is treated as no password.
            if (config.ArchivePassword == string.Empty)
            {
                config.ArchivePassword = null;
            }

            // A null or empty section falls back to "install".
            if (string.IsNullOrEmpty(config.SectionName))
            {
                config.SectionName = "install";
            }

            // Script events raised during execution are written to the console by
            // ScriptEventPrinter.
            config.ScriptEventCallback = ScriptEventPrinter;

            // The -v pairs are added to the config's own InitialVariables dictionary.
            InitializeVariables(config.InitialVariables);

            return config;
        }

        /// <summary>
        /// Split the variable string into name value pairs and 
        /// set then in the install tool
        /// </summary>
        public static void InitializeVariables(Dictionary<string, string> variables)
        {
            if (!string.IsNullOrEmpty(_varString))
            {
                // Both commas and semicolons separate pairs, e.g. "a=1; b = 2" yields the pieces
                // "a=1" and " b = 2", stored as a="1" and b="2".
                string[] pairsString = _varString.Split(',', ';');
                foreach (string pairString in pairsString)
                {
                    string[] pair = pairString.Split('=');
                    // Each piece must hold exactly one '=': "a=b=c" throws, and so does a trailing
                    // separator such as "a=1," because it leaves an empty piece.
                    if (pair.Length != 2)
                    {
                        throw new Exception("Variables is in wrong format.  Must be name=value, name2=value...");
                    }

                    string name = pair[0].Trim();
                    string value = pair[1].Trim();
                    // A name repeated in the string, or one already present in the dictionary,
                    // throws instead of overwriting.
                    if (variables.ContainsKey(name))
                    {
                        throw new Exception(string.Format("Redefinition of variable {0}.", name));
                    }
                    variables.Add(name, value);
                }
            }
        }

        static void ScriptEventPrinter(ScriptCommands.EventType eventType, string message)
        {
            // Prints the event type by its enum name along with the message text.
            Console.WriteLine("*** [Script Event] Type:{0} Msg:{1} ***", eventType.ToString(), message);
        }
    }
}

/*
 * Reads or writes one appSettings entry, either in the .config file named by "source" or in this
 * program's own configuration. Start matches the action case-sensitively. A "get" stores the found
 * value in the varout variable, while a "set" saves the file and refreshes the in-memory section.
 * The user-settings type is recognised by parsing but throws NotSupportedException for either
 * action.
 */
using System;
using System.Configuration;
using System.Xml.Serialization;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public partial class SettingsCommand
        : ScriptCommandBase
    {
        public SettingsCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Settings;
            
            ParseXML(xml);
        }

        /// <summary>
        /// Only AppSettings has an implementation; choosing UserSettings reaches a
        /// NotSupportedException.
        /// </summary>
        enum SettingsType { AppSettings, UserSettings };

        public override void Start()
        {
            InstallUtility.ValidateParameter(Action, "action", LineNumber);
            InstallUtility.ValidateParameter(Type, "type", LineNumber);

            // Not lower-cased, so "Get" or "SET" goes to InvalidAction.
            switch (Action)
            {
                case "get":
                    InstallUtility.ValidateParameter(VarOut, "varout", LineNumber);

                    switch (Type)
                    {
                        case SettingsType.AppSettings:
                            GetAppSetting();
                            break;

                        case SettingsType.UserSettings:
                            throw new NotSupportedException();
                    }
                    break;

                case "set":
                    InstallUtility.ValidateParameter(Value, "value", LineNumber);

                    switch (Type)
                    {
                        case SettingsType.AppSettings:
                            SetAppSetting();
                            break;

                        case SettingsType.UserSettings:
                            throw new NotSupportedException();
                    }
                    break;

                default:
                    InvalidAction();
                    break;
            }

            base.Start();
        }

        /// <summary>
        /// Reads the key named by Name with an exact, case-sensitive comparison. A missing key
        /// leaves the result as an empty string. If the mapped file has no content or no
        /// appSettings section, an error is reported and the variable is still set to empty.
        /// </summary>
        private void GetAppSetting()
        {
            string val = string.Empty;

            if (Source != string.Empty)
            {
                InstallUtility.ValidateFile(Source);
                System.Configuration.Configuration cfg = 
                    ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap() { ExeConfigFilename = Source }, ConfigurationUserLevel.None);

                if (cfg.HasFile && cfg.AppSettings != null)
                {
                    foreach (string key in cfg.AppSettings.Settings.AllKeys)
                    {
                        if (key == Name)
                        {
                            val = cfg.AppSettings.Settings[key].Value;
                        }
                    }
                }
                else
                {
                    ReportError("Error reading configuration");
                }
            }
            else
            {
                foreach (string key in ConfigurationManager.AppSettings.AllKeys)
                {
                    if (key == Name)
                    {
                        val = ConfigurationManager.AppSettings[key];
                    }
                }
            }
                        
            // Always runs, so varout is overwritten even when nothing was found.
            Context.VariableManager.SetVariable(VarOut, val );
        }

        /// <summary>
        /// Writes the value under the key into the appSettings of the source .config file, or of
        /// this program's own config, where a later get reads it.
        /// </summary>
        private void SetAppSetting()
        {
            System.Configuration.Configuration cfg;
            if (Source != string.Empty)
            {
                InstallUtility.ValidateFile(Source, LineNumber);
                cfg = ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap() { ExeConfigFilename = Source }, ConfigurationUserLevel.None);
            }
            else
            {
                cfg = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            }

            // Add is used only for a new key; an existing entry has its Value overwritten, so a
            // key never ends up duplicated.
            if (cfg.AppSettings.Settings[Name] == null)
            {
                cfg.AppSettings.Settings.Add(Name, Value);
            }
            else
            {
                cfg.AppSettings.Settings[Name].Value = Value;
            }
            // ConfigurationSaveMode.Modified writes only the changed settings back to the file.
            cfg.Save(ConfigurationSaveMode.Modified);
            // Without this refresh, a later get without "source" would read the cached appSettings
            // and miss the new value.
            ConfigurationManager.RefreshSection("appSettings");
        }

        protected string Source
        {
            get { return GetParam("source"); }
        }

        private SettingsType Type
        {
            get
            {
                // Lower-cased before matching. An empty type means AppSettings; unknown text
                // throws an error that includes the raw parameter.
                switch (GetParam("type").ToLower())
                {
                    case "":
                    case "app":
                    case "appsettings":
                        return SettingsType.AppSettings;

                    case "user":
                    case "usersettings":
                        return SettingsType.UserSettings;

                    default:
                        throw new Exception(ErrorString(string.Format("Unknown type parameter {0}.", GetParam("type"))));
                }
            }
        }

        private string Value
        {
            get { return GetParam("value"); }
        }
        
    }
    
    
}

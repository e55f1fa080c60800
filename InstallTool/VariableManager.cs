/*
 * Stores script variables under lower-cased names. System variables are computed by handler
 * delegates on first lookup and then cached in the same dictionary that holds ordinary variables.
 * The names of system variables are reserved, so SetVariable rejects them even before they have
 * been computed. The "lm_" group exists only when the config enables it. Most of its handlers read
 * LocalMachine registry values using the current 64-bit mode.
 */
namespace Fendelor.InstallManager.InstallTool
{
    using Fendelor.InstallManager.InstallTool.Utility;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;

    public class VariableManager
    {
        private InstallToolConfig _config;
        /// <summary>
        /// Maps each reserved lower-case name to the handler that computes its value.
        /// </summary>
        private Dictionary<string, VariableCalcHandler> _systemVarCalc = new Dictionary<string, VariableCalcHandler>();
        /// <summary>
        /// Holds values set by scripts and system values already computed; every key is
        /// lower-cased.
        /// </summary>
        private Dictionary<string, string> _variableDictionary = new Dictionary<string, string>();

        public VariableManager(InstallToolConfig config)
        {
            this._config = config;
            this._systemVarCalc.Add("sys_is64bit", new VariableCalcHandler(this.Is64BitCalc));
            this._systemVarCalc.Add("sys_mainscriptpath", new VariableCalcHandler(this.MainScriptPathCalc));
            if (config.IncludeLEMSSServerVariables)
            {
                this._systemVarCalc.Add("lm_webpath", new VariableCalcHandler(this.WebPathCalc));
                this._systemVarCalc.Add("lm_installdir", new VariableCalcHandler(this.InstallDirCalc));
                this._systemVarCalc.Add("lm_upccommonconnstring", new VariableCalcHandler(this.UPCCommonConnCalc));
                this._systemVarCalc.Add("lm_plusconnstring", new VariableCalcHandler(this.PlusConnCalc));
                this._systemVarCalc.Add("lm_svcuser", new VariableCalcHandler(this.SvcUserCalc));
                this._systemVarCalc.Add("lm_sqlinstance", new VariableCalcHandler(this.SqlInstanceCalc));
                this._systemVarCalc.Add("lm_svcaccountpwd", new VariableCalcHandler(this.SvcAccountPwdCalc));
                this._systemVarCalc.Add("lm_storagedir", new VariableCalcHandler(this.StorageDirCalc));
            }
        }

        private string Is64BitCalc()
        {
            // bool.ToString produces "True" or "False", which is the text scripts will see.
            return InstallUtility.Is64BitMode.ToString();
        }

        private string InstallDirCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro\Update Server\Setup", "INSTALLDIR", is64Bit);
        }

        /// <summary>
        /// Lower-cases the name and returns a cached value if there is one. Otherwise it runs the
        /// matching handler once and caches the result, so "SYS_Is64Bit" computes "True" or "False"
        /// on first use and reuses it afterwards. Returns null for a name that is neither set nor a
        /// system variable.
        /// </summary>
        public string LookupAndAddSystemVariable(string varname)
        {
            varname = varname.ToLower();
            if (this._variableDictionary.Keys.Contains<string>(varname))
            {
                return this._variableDictionary[varname];
            }
            if (this._systemVarCalc.Keys.Contains<string>(varname))
            {
                string str = this._systemVarCalc[varname]();
                // Add is used rather than the indexer; this is safe because the name was just
                // found absent from the dictionary.
                this._variableDictionary.Add(varname, str);
                return str;
            }
            return null;
        }

        private string MainScriptPathCalc()
        {
            // Yields the folder of the first script, e.g. "C:\scripts\main.xml" gives
            // "C:\scripts".
            return Path.GetDirectoryName(this._config.InitialScriptPath);
        }

        private string PlusConnCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro.com\DistributionService", "PLUSConnectionString", is64Bit);
        }

        public ICollection<string> GetSystemVariableNames()
        {
            // Returns the dictionary's live key collection rather than a copy.
            return this._systemVarCalc.Keys;
        }

        /// <summary>
        /// Returns a copied list of names that have values, including system variables only after
        /// they have been computed.
        /// </summary>
        public ICollection<string> GetVariableNames()
        {
            List<string> list = new List<string>();
            foreach (string str in this._variableDictionary.Keys)
            {
                list.Add(str);
            }
            return list;
        }

        /// <summary>
        /// Lower-cases the name and falls through to a lazy system lookup, so an unknown name
        /// yields null.
        /// </summary>
        public string GetVariableValue(string name)
        {
            name = name.ToLower();
            if (this._variableDictionary.ContainsKey(name))
            {
                return this._variableDictionary[name];
            }
            return this.LookupAndAddSystemVariable(name);
        }

        private string SqlInstanceCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro\Update Server", "SQLServer", is64Bit);
        }

        private string StorageDirCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro.com\Update\ISAPI", "Storage", is64Bit);
        }

        private string SvcAccountPwdCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return InstallUtility.GetServiceAccountPassword(is64Bit);
        }

        private string SvcUserCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro\Update Server", "ServiceUser", is64Bit);
        }

        /// <summary>
        /// Only checks stored values, so a system variable that has not been computed yet reports
        /// false.
        /// </summary>
        public bool ContainsVariable(string name)
        {
            if (!this._variableDictionary.ContainsKey(name.ToLower()))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Stores value.ToString() under the lower-cased name, with null stored as an empty string.
        /// It throws for any reserved system name, whether or not that variable has been computed
        /// yet.
        /// </summary>
        public void SetVariable(string name, object value)
        {
            string str = (value == null) ? string.Empty : value.ToString();
            name = name.ToLower();
            if (this._systemVarCalc.Keys.Contains<string>(name))
            {
                throw new Exception("Illegal attempt to set system variable " + name);
            }
            if (this._variableDictionary.ContainsKey(name))
            {
                this._variableDictionary[name] = str;
            }
            else
            {
                this._variableDictionary.Add(name, str);
            }
        }

        private string UPCCommonConnCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro.com\DistributionService", "UPCCommonConnectionString", is64Bit);
        }

        private string WebPathCalc()
        {
            bool is64Bit = InstallUtility.Is64BitMode;
            return RegistryUtility.GetRegData(HiveType.LocalMachine, @"Software\Draroro\Update Server", "Path", is64Bit);
        }

        /// <summary>
        /// Takes no arguments and returns the text of one system variable.
        /// </summary>
        private delegate string VariableCalcHandler();
    }
}

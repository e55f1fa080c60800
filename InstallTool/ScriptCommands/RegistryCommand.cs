/*
 * Carries out registry actions named in script XML: adding or updating keys and values, deleting
 * them, reading a value into a variable, and adding, clearing or removing access rules on a key.
 * Start validates Action and Key, then dispatches on the lower-cased action, using an empty
 * ValueName to choose key-level over value-level work. The mutating methods share one order: check
 * existence, obtain a RollbackInstance from Context.Rollback.RegistryOps that captures the prior
 * state, make the change, then Commit. If the change throws, the instance is never committed. The
 * Hive, Key, Mode and ValueKind properties re-read their parameters on every access.
 */
using System;
using Microsoft.Win32;
using System.Security.AccessControl;
using System.Data;
using Fendelor.InstallManager.InstallTool.Utility;
using Fendelor.InstallManager.InstallTool.Rollback;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class RegistryCommand
        : ScriptCommandBase, IScriptCommand
    {
        public RegistryCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.Registry;
            
            ParseXML(xml);
        }

        #region Public properties

        public string Account
        { get { return GetParam("account"); } }

        #endregion

        #region Command Methods

        public override void Start()
        {
            InstallUtility.ValidateParameter(Action, "Action", LineNumber);
            InstallUtility.ValidateParameter(Key, "Key", LineNumber);

            // "add" and "update" fall into one branch, so an update of a missing key or value
            // creates it.
            switch (Action.ToLower())
            {
                case "addsecurity":
                    AddSecurity();
                    break;
                case "add":
                case "update":
                    // An empty ValueName means the action targets the key itself rather than a
                    // value under it.
                    if (ValueName == string.Empty)
                    {
                        AddRegistryKey();
                    }
                    else
                    {
                        AddRegistryValue();
                    }
                    break;
                case "clearsecurity":
                    ClearSecurity();
                    break;
                case "delete":
                    if (ValueName == string.Empty)
                    {
                        DeleteRegistrykey();
                    }
                    else
                    {
                        DeleteRegistryValue();
                    }
                    break;
                case "getvalue":
                    GetValue();
                    break;
                case "removesecurity":
                    RemoveSecurity();
                    break;
                default:
                    InvalidAction();
                    break;
            }

            // Reached after whichever action branch returned normally.
            base.Start();
        }

        #endregion

        #region Private Methods

        private void AddRegistryKey()
        {
            AddRegKey(Hive, Key);
        }

        private void DeleteRegistrykey()
        {
            DelRegKey(Hive, Key);
        }

        private void AddRegistryValue()
        {
            SetRegData(Hive, Key, ValueName, ValueData, ValueKind);
        }

        private void DeleteRegistryValue()
        {
            DelRegValue(Hive, Key, ValueName);
        }

        /// <summary>
        /// Unlike the other helpers, this one throws NotSupportedException for any hive other than
        /// CurrentUser or LocalMachine. A missing key returns quietly and records no rollback.
        /// </summary>
        private void DelRegKey(HiveType hive, string subkey)
        {
            RegistryKey hkey = null;

            try
            {
                hkey = Registry.LocalMachine;
                switch (hive)
                {
                        
                    case HiveType.CurrentUser:
                        hkey = Registry.CurrentUser;
                        break;
                        
                    case HiveType.LocalMachine:
                        hkey = Registry.LocalMachine;
                        break;
                        
                    default:
                        throw new NotSupportedException();
                        
                }
                
                if (!RegistryUtility.RegKeyExists(hive, subkey))
                {
                    return;
                }

                // Captured before the delete so that rollback can rebuild the subkey tree as it
                // stood.
                RollbackInstance subRb = Context.Rollback.RegistryOps.RestoreRegistrySubkeyStructureOnRollback(hive, subkey);

                // The whole tree goes, as recorded above; with throwOnMissingSubKey false a key
                // that vanished since the check does not throw.
                hkey.DeleteSubKeyTree(subkey, false);

                // Commit is reached only if DeleteSubKeyTree did not throw.
                subRb.Commit();
            }
            finally
            {
                if (hkey != null)
                {
                    hkey.Close();
                }
            }
        }

        /// <summary>
        /// Any hive other than CurrentUser falls back to LocalMachine. hkey is replaced by the
        /// writable subkey, so the finally block closes that subkey, or the root key if the method
        /// returned early or OpenSubKey gave null.
        /// </summary>
        private void DelRegValue(HiveType hive, string subkey, string name)
        {
            RegistryKey hkey = Registry.LocalMachine;
            switch (hive)
            {
                case HiveType.CurrentUser:
                    hkey = Registry.CurrentUser;
                    break;
                default:
                    hkey = Registry.LocalMachine;
                    break;
            }

            try
            {
                if (!RegistryUtility.RegValueNameExists(hive, subkey, name))
                {
                    return;
                }

                hkey = hkey.OpenSubKey(subkey, true);
                if (hkey != null)
                {
                    // Recorded through the open key before DeleteValue, so rollback gets the value
                    // as it was before removal.
                    RollbackInstance subRb = Context.Rollback.RegistryOps.SetRegistryValueOnRollback(hive, subkey, hkey, name);

                    // With throwOnMissingValue false, a value that vanished after the existence
                    // check does not throw.
                    hkey.DeleteValue(name, false);
                    subRb.Commit();
                }
            }
            finally
            {
                if (hkey != null)
                {
                    hkey.Close();
                }
            }
        }

        /// <summary>
        /// Registry.SetValue needs a full key name, such as "HKEY_LOCAL_MACHINE\" followed by the
        /// subkey, and creates the key if it is missing. The rollback therefore records both any
        /// missing key parts and the prior state of the value.
        /// </summary>
        private void SetRegData(HiveType hive, string subkey, string name, string data, RegistryValueKind kind)
        {
            string fullyqualifiedname = string.Format(@"{0}\{1}", GetHiveName(hive), subkey);

            // Get value for rollback; the key is kept open so rollback reads it as stored
            RegistryKey origKey = (hive == HiveType.CurrentUser ? Registry.CurrentUser : Registry.LocalMachine).OpenSubKey(subkey);
            // Null covers both a missing key and a missing value; either way the value is treated
            // as absent.
            object orig = origKey == null ? null : origKey.GetValue(name);
            
            // Do rollback
            RollbackInstance subrb = new RollbackInstance();
            subrb.Add(Context.Rollback.RegistryOps.DeleteMissingSubkeyPartsOnRollback(hive, subkey));
            // Rollback deletes a value that did not exist before; otherwise it restores the old
            // value read through origKey.
            if (orig == null)
            {
                subrb.Add(Context.Rollback.RegistryOps.DeleteRegistryValueOnRollback(hive, subkey, name));
            }
            else
            {
                subrb.Add(Context.Rollback.RegistryOps.SetRegistryValueOnRollback(hive, subkey, origKey, name));
            }
            if (origKey != null)
            {
                origKey.Close();
            }

            // Do the set
            Registry.SetValue(fullyqualifiedname, name, RegistryUtility.DataToValue(data, kind), kind);

            subrb.Commit();
        }

        /// <summary>
        /// Returns before recording rollback when the key already exists, so rollback never deletes
        /// a key this command did not create.
        /// </summary>
        private void AddRegKey(HiveType hive, string subkey)
        {
            RegistryKey hkey = Registry.LocalMachine;
            switch (hive)
            {
                case HiveType.CurrentUser:
                    hkey = Registry.CurrentUser;
                    break;
                default:
                    hkey = Registry.LocalMachine;
                    break;
            }

            if (RegistryUtility.RegKeyExists(hive, subkey))
            {
                return;
            }

            try
            {
                // Recorded before CreateSubKey so that rollback knows which parts of the path were
                // missing and can remove only those.
                RollbackInstance subRb = Context.Rollback.RegistryOps.DeleteMissingSubkeyPartsOnRollback(hive, subkey);

                // CreateSubKey creates any missing intermediate keys. hkey now holds the new key,
                // so the finally block closes it.
                hkey = hkey.CreateSubKey(subkey);

                subRb.Commit();
            }
            finally
            {
                if (hkey != null)
                {
                    hkey.Close();
                }
            }
        }

        /// <summary>
        /// Removes the access rules from an existing key. A missing key is reported through
        /// ReportError and is not created.
        /// </summary>
        private void ClearSecurity()
        {
            RegistryKey hkey = Registry.LocalMachine;
            switch (Hive)
            {
                case HiveType.CurrentUser:
                    hkey = Registry.CurrentUser;
                    break;
                default:
                    hkey = Registry.LocalMachine;
                    break;
            }

            // Can't change security if the key doesn't exist
            if (!RegistryUtility.RegKeyExists(Hive, Key))
            {
                ReportError("Registry key doesn't exist.");
                return;
            }

            try
            {
                // The key is known to exist, so CreateSubKey here just opens it with write access,
                // which the security change needs.
                hkey = hkey.CreateSubKey(Key);

                // Snapshots the key's current security before it is cleared, so rollback can
                // restore it.
                RollbackInstance subRb = Context.Rollback.RegistryOps.RestoreRegistryKeySecurityOnRollback(Hive, hkey);

                RegistryUtility.ClearSecurity(hkey);

                subRb.Commit();
            }
            finally
            {
                if (hkey != null)
                {
                    hkey.Close();
                }
            }
        }

        /// <summary>
        /// Removes the rule for Account with the parsed rights and access type. Account and
        /// registryrights must both be present.
        /// </summary>
        private void RemoveSecurity()
        {
            InstallUtility.ValidateParameter(Account, "account", LineNumber);
            InstallUtility.ValidateParameter(RegistryRightsString, "registryrights", LineNumber);

            RegistryKey hkey = Registry.LocalMachine;
            switch (Hive)
            {
                case HiveType.CurrentUser:
                    hkey = Registry.CurrentUser;
                    break;
                default:
                    hkey = Registry.LocalMachine;
                    break;
            }

            // Can't change security if the key doesn't exist
            if (!RegistryUtility.RegKeyExists(Hive, Key))
            {
                ReportError("Registry key doesn't exist.");
                return;
            }

            try
            {
                hkey = hkey.CreateSubKey(Key);

                RegistryRights rr = RegistryUtility.ParseRegistryRightsString(RegistryRightsString);
                // On rollback the same rule is added back, rather than a full security snapshot
                // being restored.
                RollbackInstance subRb = Context.Rollback.RegistryOps.AddRegistryKeySecurityOnRollback(Hive, hkey, Account, rr, AccessControlType);

                RegistryUtility.RemoveSecurity(hkey, Account, rr, AccessControlType);

                subRb.Commit();
            }
            finally
            {
                if (hkey != null)
                {
                    hkey.Close();
                }
            }
        }

        /// <summary>
        /// Adds an access rule for Account on an existing key. Unlike RemoveSecurity, the rollback
        /// restores the whole prior security snapshot instead of removing only the added rule.
        /// </summary>
        private void AddSecurity()
        {
            InstallUtility.ValidateParameter(Account, "account", LineNumber);
            InstallUtility.ValidateParameter(RegistryRightsString, "registryrights", LineNumber);

            RegistryKey hkey = Registry.LocalMachine;
            switch (Hive)
            {
                case HiveType.CurrentUser:
                    hkey = Registry.CurrentUser;
                    break;
                default:
                    hkey = Registry.LocalMachine;
                    break;
            }

            // Can't add security if the key doesn't exist
            if (!RegistryUtility.RegKeyExists(Hive, Key))
            {
                ReportError("Registry key doesn't exist.");
                return;
            }

            try
            {
                hkey = hkey.CreateSubKey(Key);

                RegistryRights rr = RegistryUtility.ParseRegistryRightsString(RegistryRightsString);
                RollbackInstance subRb = Context.Rollback.RegistryOps.RestoreRegistryKeySecurityOnRollback(Hive, hkey);

                RegistryUtility.AddSecurity(hkey, Account, rr, AccessControlType);

                subRb.Commit();
            }
            finally
            {
                if (hkey != null)
                {
                    hkey.Close();
                }
            }
        }

        /// <summary>
        /// Gives the root name that Registry.SetValue expects at the start of a full key path. Any
        /// hive other than CurrentUser maps to HKEY_LOCAL_MACHINE.
        /// </summary>
        private string GetHiveName(HiveType hive)
        {
            switch (hive)
            {
                case HiveType.LocalMachine:
                    return "HKEY_LOCAL_MACHINE";
                    
                case HiveType.CurrentUser:
                    return "HKEY_CURRENT_USER";
                    
                default:
                    return "HKEY_LOCAL_MACHINE";
            }
        }
        
        /// <summary>
        /// Writes the registry data into the varout variable. If the value name does not exist, the
        /// variable is set to an empty string and no error is raised.
        /// </summary>
        private void GetValue()
        {
            string val = string.Empty;

            InstallUtility.ValidateParameter(VarOut, "varout", LineNumber);

            if (RegistryUtility.RegValueNameExists(Hive, Key, ValueName))
            {
                val = RegistryUtility.GetRegData(Hive, Key, ValueName, false);
            }

            Context.VariableManager.SetVariable(VarOut.ToLower(), val);
        }

        #endregion

        #region XML Properties

        private AccessControlType AccessControlType
        {
            get
            {
                // Parsed again on each read from the "accesscontroltype" parameter.
                return RegistryUtility.ParseAccessControlType(GetParam("accesscontroltype"));
            }
        }


        /// <summary>
        /// Matched without lower-casing: "64bit" gives SixtyFourBit, but "64Bit" throws the
        /// unknown-mode error. An empty parameter gives Auto.
        /// </summary>
        private RegistryMode Mode
        {
            get
            {
                string mode = GetParam("mode");
                switch (mode)
                {
                    case "":
                    case "auto":
                        return RegistryMode.Auto;

                    case "32":
                    case "32bit":
                        return RegistryMode.ThirtyTwoBit;

                    case "64":
                    case "64bit":
                        return RegistryMode.SixtyFourBit;

                    case "search":
                    case "searchboth":
                        return RegistryMode.SearchBoth;

                    default:
                        throw new Exception(ErrorString(string.Format("Unknown mode parameter {0}.", GetParam("mode"))));
                }
            }
        }

        /// <summary>
        /// Lower-cased before matching. An empty or unrecognised kind falls back to String rather
        /// than raising an error.
        /// </summary>
        protected RegistryValueKind ValueKind {
            get
            {
                switch (GetParam("valuekind").ToLower())
                {
                    case "binary":
                        return RegistryValueKind.Binary;

                    case "dword":
                        return RegistryValueKind.DWord;

                    case "expandstring":
                        return RegistryValueKind.ExpandString;

                    case "multistring":
                        return RegistryValueKind.MultiString;

                    case "qword":
                        return RegistryValueKind.QWord;

                    case "string":
                        return RegistryValueKind.String;

                    case "unknown":
                        return RegistryValueKind.Unknown;

                    default:
                        return RegistryValueKind.String;
                }
            }
        }

        protected string ValueData { get { return GetParam("ValueData"); } }

        /// <summary>
        /// A missing or empty Hive parameter means LocalMachine; anything else goes to ParseHive
        /// along with the line number.
        /// </summary>
        protected HiveType Hive { get {
            string hive = GetParam("Hive");
            if (string.IsNullOrEmpty(hive))
            {
                return HiveType.LocalMachine;
            }
            else
            {
                return RegistryUtility.ParseHive(hive, LineNumber);
            }
            
        } }
        protected string ValueName { get { return GetParam("ValueName"); } }
        /// <summary>
        /// Adjusted through AdjustKey on every read with the current Hive and Mode, so any use of
        /// Key, including the validation in Start, can throw on a bad mode.
        /// </summary>
        protected string Key
        {
            get
            {
                return RegistryUtility.AdjustKey(Hive, GetParam("Key"), Mode);
            }
        }

        private string RegistryRightsString
        {
            get { return GetParam("registryrights"); }
        }

        protected string Type { get { return GetParam("Type"); } }

        #endregion
    }
}

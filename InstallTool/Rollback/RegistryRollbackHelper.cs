namespace Fendelor.InstallManager.InstallTool.Rollback
{
    using System.Security.AccessControl;
    using System.Security.Principal;
    using ElementFactories;
    using Microsoft.Win32;
    using Utility;

    /// <summary>
    /// Records undo steps for registry changes. The rollback file is reversed when it is closed, so
    /// the step queued last runs first during rollback.
    /// </summary>
    public class RegistryRollbackHelper : CommandRollbackHelper
    {
        public RegistryRollbackHelper(RollbackManager manager)
            : base(manager)
        {
        }

        /// <summary>
        /// Add a DeleteSubkey command to be executed at the point of rollback.  Roll forward actions
        /// must be deleted manually.
        /// </summary>
        /// <param name="hive"></param>
        /// <param name="subkey"></param>
        /// <returns></returns>
        public RollbackInstance DeleteRegistrySubKeyOnRollback(HiveType hive, string subkey)
        {
            RollbackInstance result = new RollbackInstance();

            // When rollback is disabled or paused, the instance is returned with no commands.
            if (CanWrite)
            {
                // The lambda defers the write, so the element reaches RollbackWriter only when the
                // command is invoked, not when it is queued.
                result.Commands.Add(() => RegistryElementFactory.DeleteSubkey(hive, subkey).WriteTo(RollbackWriter));
            }

            return result;
        }

        /// <summary>
        /// Add a Remove-RegistryValue command to be executed at the point of rollback.  Roll forward actions
        /// must be deleted manually.
        /// </summary>
        /// <param name="hive"></param>
        /// <param name="keyname"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public RollbackInstance DeleteRegistryValueOnRollback(HiveType hive, string keyname, string name)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                result.Commands.Add(() => RegistryElementFactory.DeleteValue(hive, keyname, name).WriteTo(RollbackWriter));
            }

            return result;
        }

        public RollbackInstance SetRegistryValueOnRollback(HiveType hive, string keyname, string valueName, object value, RegistryValueKind kind)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                // The value is turned into script text only when the command is invoked, so a null
                // value throws then.
                result.Commands.Add(() => RegistryElementFactory.AddValue(hive, keyname, valueName, RegistryUtility.ValueToData(value), kind).WriteTo(RollbackWriter));
            }

            return result;
        }

        public RollbackInstance SetRegistryValueOnRollback(HiveType hive, string subkey, RegistryKey key, string valueName)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                // The value is read as the open key stores it, unexpanded and with its own kind, so
                // an expandable string is restored as one.
                object value = key.GetValue(valueName, null, RegistryValueOptions.DoNotExpandEnvironmentNames);

                result.Add(SetRegistryValueOnRollback(hive, subkey, valueName, value, key.GetValueKind(valueName)));
            }

            return result;
        }

        public RollbackInstance AddRegistrySubkeyOnRollback(HiveType hive, string subkey)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                result.Commands.Add(() => RegistryElementFactory.AddSubkey(hive, subkey).WriteTo(RollbackWriter));
            }

            return result;
        }

        public RollbackInstance RestoreRegistryKeySecurityOnRollback(HiveType hive, RegistryKey key)
        {
            RollbackInstance result = new RollbackInstance();

            // Only explicit rules are read, with accounts given as NTAccount names. The read
            // happens even when CanWrite is false.
            AuthorizationRuleCollection rules = key.GetAccessControl().GetAccessRules(true, false, typeof(NTAccount));

            foreach (RegistryAccessRule rule in rules)
            {
                result.Add(AddRegistryKeySecurityOnRollback(hive, key, rule.IdentityReference.Value, rule.RegistryRights, rule.AccessControlType));
            }

            // Clear is queued after the rules, so after reversal the ACL is cleared first and then
            // the rules are added back.
            result.Add(ClearRegistrySecurityOnRollback(hive, key));

            return result;
        }

        public RollbackInstance ClearRegistrySecurityOnRollback(HiveType hive, RegistryKey key)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                result.Commands.Add(() => RegistryElementFactory.ClearSecurity(hive, key).WriteTo(RollbackWriter));
            }

            return result;
        }

        public RollbackInstance AddRegistryKeySecurityOnRollback(HiveType hive, RegistryKey key, string account, RegistryRights registryRights, AccessControlType accessControlType)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                // The rights string is built now, outside the deferred command.
                string rightsString = RegistryUtility.GetRegistryRightsString(registryRights);

                result.Commands.Add(() => RegistryElementFactory.AddSecurity(hive, key, account, rightsString, accessControlType).WriteTo(RollbackWriter));
            }

            return result;
        }

        /// <summary>
        /// When saving the structure by RestoreRegistrySubkeyStructureOnRollback, this method makes sure any missing keys
        /// between the root of the hive and the desired subkey are restored at rollback prior to restoring
        /// the structure of the desired subkey itself.
        /// </summary>
        /// <param name="hive"></param>
        /// <param name="subkey"></param>
        /// <returns></returns>
        internal RollbackInstance DeleteMissingSubkeyPartsOnRollback(HiveType hive, string subkey)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                // Each prefix ends in a backslash. For "A\B\C", where only "A" exists, deletes are
                // queued for "A\B\" and then "A\B\C\". After reversal "A\B\C\" is removed before
                // its parent.
                string[] keyparts = subkey.Split('\\');

                string keypart = string.Empty;

                foreach (string part in keyparts)
                {
                    keypart += part + @"\";

                    if (!RegistryUtility.RegKeyExists(hive, keypart))
                    {
                        result.Add(DeleteRegistrySubKeyOnRollback(hive, keypart));
                    }
                }
            }

            return result;
        }

        internal RollbackInstance RestoreRegistrySubkeyStructureOnRollback(HiveType hive, string subkey)
        {
            RollbackInstance result = new RollbackInstance();

            if (CanWrite)
            {
                RegistryKey key = null;

                // Any hive other than CurrentUser is treated as LocalMachine.
                if (hive == HiveType.CurrentUser)
                {
                    key = Registry.CurrentUser;
                }
                else
                {
                    key = Registry.LocalMachine;
                }

                // A missing subkey yields null, and then nothing is recorded for it.
                key = key.OpenSubKey(subkey);

                if (key != null)
                {
                    foreach (string subkeyName in key.GetSubKeyNames())
                    {
                        // TrimEnd avoids a doubled backslash when subkey already ends in one.
                        result.Add(RestoreRegistrySubkeyStructureOnRollback(hive, subkey.TrimEnd('\\') + @"\" + subkeyName));
                    }

                    foreach (string valueName in key.GetValueNames())
                    {
                        result.Add(SetRegistryValueOnRollback(hive, subkey, key, valueName));
                    }

                    // The order is children, values, security, then create. After reversal the key
                    // is created first, then its security, its values and its children.
                    result.Add(RestoreRegistryKeySecurityOnRollback(hive, key));
                    result.Add(AddRegistrySubkeyOnRollback(hive, subkey));
                }
            }

            return result;
        }
    }
}

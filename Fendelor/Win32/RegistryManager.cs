using System;
using System.Text;
using Microsoft.Win32;
using Fendelor.Logging;
using Fendelor.Tuple;
using System.Runtime.InteropServices;

namespace Fendelor.Win32
{
    /// <summary>
    /// Simple registry utilties for reading and parsing for get and set key usage.
    /// </summary>
    public class RegistryManager
    {
        // this is what we're up against in parsing keys
        static readonly IntPtr HKEY_CLASSES_ROOT = new IntPtr(unchecked((int)0x80000000));
        static readonly IntPtr HKEY_CURRENT_USER = new IntPtr(unchecked((int)0x80000001));
        static readonly IntPtr HKEY_LOCAL_MACHINE = new IntPtr(unchecked((int)0x80000002));
        static readonly IntPtr HKEY_USERS = new IntPtr(unchecked((int)0x80000003));
        /// <summary>
        /// PERFORMANCE_DATA and DYN_DATA have no case in InitRegistryKey, so the native read
        /// methods reject those hives.
        /// </summary>
        static readonly IntPtr HKEY_PERFORMANCE_DATA = new IntPtr(unchecked((int)0x80000004));
        static readonly IntPtr HKEY_CURRENT_CONFIG = new IntPtr(unchecked((int)0x80000005));
        static readonly IntPtr HKEY_DYN_DATA = new IntPtr(unchecked((int)0x80000006));

        /// <summary>
        /// The values match the registry data type codes that RegQueryValueEx reports in lpType.
        /// </summary>
        public enum KeyTypes
        {
            None = 0,               // Unsupported data type, such as REG_RESOURCE_LIST
            String = 1,             // Null-terminated string
            StringExpand = 2,       // Null-terminated string that contains unexpanded references to environment variables, such as %PATH%
            Binary = 3,             // Binary data in any form
            Dword = 4,              // 32-bit number
            DwordBigEndian = 5,     // 32-bit number, big endian
            Link = 6,               // Symbolic link
            MultiString = 7,        // Multiple Unicode strings
        }
        [Flags]
        public enum RegOption
        {
            NonVolatile = 0x0,		// Key is preserved when system is rebooted
            Volatile = 0x1,		// Key is not preserved when system is rebooted
            CreateLink = 0x2,		// Created key is a symbolic link
            BackupRestore = 0x4,		// Open for backup or restore special access rules privilege required
            OpenLink = 0x8,		    // Open symbolic link
        }
        /// <summary>
        /// These are access masks for the samDesired argument of RegOpenKeyEx. OpenSubKey starts
        /// from Read or Write and may OR in one WOW64 bit.
        /// </summary>
        [Flags]
        public enum RegSAM
        {
            AllAccess = 0x000f003f,	    // Combines the STANDARD_RIGHTS_REQUIRED, KeyQueryValue, KeySetValue, KeyCreateSubKey, KeyEnumerateSubKeys, KeyNotify, and KeyCreateLink access rights.
            CreateSubKey = 0x0004,      // Required to create a subkey of a registry key.
            Notify = 0x0010,            // Required to request change notifications for a registry key or for subkeys of a registry key.
            Read = 0x00020019,	        // Combines the STANDARD_RIGHTS_READ, KeyQueryValue, KeyEnumerateSubKeys, and KeyNotify values.
            SetValue = 0x0002,	        // Required to create, delete, or set a registry value.
            Write = 0x00020006,	        // Combines the STANDARD_RIGHTS_WRITE, KeySetValue, and KeyCreateSubKey access rights.
            EnumerateSubKeys = 0x0008,	// Required to enumerate the subkeys of a registry key.
            WOW64_32KEY = 0x00000200,   // Indicates that an application on 64-bit Windows should operate on the 32-bit registry view.
            WOW64_64KEY = 0x00000100,   // Indicates that an application on 64-bit Windows should operate on the 64-bit registry view.
        }
        public enum RegResult
        {
            CreatedNewKey = 0x00000001,  // New Registry Key created
            OpenedExistingKey = 0x00000002,  // Existing Key opened
        }
        /// <summary>
        /// The bit values equal RegSAM.WOW64_64KEY and WOW64_32KEY. OpenSubKey maps them to those
        /// access bits.
        /// </summary>
        [Flags]
        public enum RegWow64Options
        {
            None = 0x0000,
            KEY_WOW64_64KEY = 0x0100,
            KEY_WOW64_32KEY = 0x0200,
        }

        [DllImport("advapi32.dll", EntryPoint = "RegCloseKey", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
        private static extern Int32 RegCloseKey(
            UIntPtr hKey);
        
        [DllImport("advapi32.dll", EntryPoint = "RegCreateKeyA", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
        private static extern Int32 RegCreateKey(
            Int32 hKey, 
            [MarshalAs(UnmanagedType.VBByRefStr)] ref String lpSubKey, 
            ref Int32 phkResult);

        [DllImport("advapi32.dll", EntryPoint = "RegOpenKeyA", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
        private static extern Int32 RegOpenKey(
            Int32 hKey, 
            [MarshalAs(UnmanagedType.VBByRefStr)] ref String lpSubKey, 
            ref Int32 phkResult);

        /// <summary>
        /// With CharSet.Unicode and no ExactSpelling, the marshaller binds the W entry point and
        /// passes subKey as UTF-16.
        /// </summary>
        [DllImport("advapi32.dll", EntryPoint = "RegOpenKeyEx", CharSet = CharSet.Unicode)]
        private static extern Int32 RegOpenKeyEx(            
            UIntPtr hKey,
            String subKey,
            uint options,
            RegSAM sam,
            ref UIntPtr phkResult);

        /// <summary>
        /// No CharSet means ANSI marshalling and the A entry point, so the sizes reported here are
        /// byte counts of ANSI text.
        /// </summary>
        [DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", SetLastError = true)]
        private static extern Int32 RegQueryValueEx(
            UIntPtr hKey,
            String subKey,
            Int32 lpReserved,
            out uint lpType,
            System.Text.StringBuilder lpData,
            ref uint lpcbData);

        /// <summary>
        /// This declares the same native function a second time, with a byte[] buffer so the data
        /// arrives as raw bytes without string conversion.
        /// </summary>
        [DllImport("advapi32.dll", EntryPoint = "RegQueryValueEx", SetLastError = true)]
        private static extern Int32 RegQueryIntValueEx(
            UIntPtr hKey,
            String subKey,
            Int32 lpReserved,
            out uint lpType,
            byte[] lpData,
            ref uint lpcbData);

        [DllImport("advapi32.dll", EntryPoint = "RegSetValueExA", SetLastError = true, CharSet = CharSet.Ansi, ExactSpelling = true)]
        private static extern Int32 RegSetValueEx(
            Int32 hKey, 
            [MarshalAs(UnmanagedType.VBByRefStr)] ref String lpValueName, 
            Int32 Reserved, 
            Int32 dwType, 
            [MarshalAs(UnmanagedType.VBByRefStr)] ref String lpData, 
            Int32 cbData);


        /// <summary>
        /// Read the value for the registry key.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <returns>The value of the registry key.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static object ReadRegistryKeyValue(string key)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return ReadRegistryKeyValue(parts.First, parts.Second, parts.Third);
        }

        /// <summary>
        /// Read the value for the registry key.
        /// </summary>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name for of the registry key value.</param>
        /// <returns>The value of the registry key.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static object ReadRegistryKeyValue(string keyName, string keyValueName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return ReadRegistryKeyValue(hiveKeyName.First, hiveKeyName.Second, keyValueName);
        }

        /// <summary>
        /// Read the value for the registry key.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name for of the registry key value.</param>
        /// <returns>The value of the registry key.</returns>
        public static object ReadRegistryKeyValue(RegistryHive hive, string keyName, string keyValueName)
        {
            // null stands for a missing key, a missing value, an unknown hive or any exception. An
            // exception is only logged.
            object value = null;

            try
            {
                // get the base key and the sub key based on the hive (single place where this switch occurs)
                RegistryKey baseKey = GetRegistryKeyByHive(hive);
                if (baseKey != null)
                {
                    // open the sub key and read the value
                    RegistryKey regKey = baseKey.OpenSubKey(keyName);
                    // OpenSubKey(keyName) opens read-only and returns null for a missing key.
                    if (regKey != null)
                    {
                        // GetValue returns null for a missing value and expands %VAR% references
                        // in REG_EXPAND_SZ data by default. The result is an int, long, string,
                        // string[] or byte[] depending on the stored type.
                        value = regKey.GetValue(keyValueName);
                        regKey.Close();
                    }

                    // cleanup
                    baseKey.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return value;
        }

        /// <summary>
        /// Read a registry key value that should be a string type.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <returns>The string value of the registry key value. String.Empty if the key value is either null or not a string type.</returns>
        public static string ReadRegistryKeyStringValue(string key)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return ReadRegistryKeyStringValue(parts.First, parts.Second, parts.Third);
        }

        /// <summary>
        /// Read a registry key value that should be a string type.
        /// </summary>
        /// <param name="keyName">The key name query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>The string value of the registry key value. String.Empty if the key value is either null or not a string type.</returns>
        public static string ReadRegistryKeyStringValue(string keyName, string keyValueName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return ReadRegistryKeyStringValue(hiveKeyName.First, hiveKeyName.Second, keyValueName);
        }

        /// <summary>
        /// Read a registry key value that should be a string type.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>The string value of the registry key value. String.Empty if the key value is either null or not a string type.</returns>
        public static string ReadRegistryKeyStringValue(RegistryHive hive, string keyName, string keyValueName)
        {
            // String.Empty covers a missing key, a missing value, an unknown hive and a logged
            // exception alike.
            string retValue = String.Empty;
            object value = ReadRegistryKeyValue(hive, keyName, keyValueName);
            if (value != null)
            {
                // ToString renders a DWORD or QWORD as decimal text. A multi-string or binary
                // value comes back as its type name, such as "System.String[]" or "System.Byte[]".
                retValue = value.ToString();
            }

            return retValue;
        }

        /// <summary>
        /// Read a registry key value that should be a Guid type.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <param name="defaultValue">The default Guid value to use if the registry key value cannot be read.</param>
        /// <returns>The Guid value of the registry key value.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{key}".</remarks>
        public static Guid ReadRegistryKeyGuidValue(string key, Guid defaultValue)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return ReadRegistryKeyGuidValue(parts.First, parts.Second, parts.Third, defaultValue);
        }

        /// <summary>
        /// Read a registry key value that should be a Guid type.
        /// </summary>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <param name="defaultValue">The default Guid value to use if the registry key value cannot be read.</param>
        /// <returns>The Guid value of the registry key value.</returns>
        public static Guid ReadRegistryKeyGuidValue(string keyName, string keyValueName, Guid defaultValue)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName); 
            return ReadRegistryKeyGuidValue(hiveKeyName.First, hiveKeyName.Second, keyValueName, defaultValue);
        }

        /// <summary>
        /// Read a registry key value that should be a Guid type.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <param name="defaultValue">The default Guid value to use if the registry key value cannot be read.</param>
        /// <returns>the Guid value of the registry key value.</returns>
        public static Guid ReadRegistryKeyGuidValue(RegistryHive hive, string keyName, string keyValueName, Guid defaultValue)
        {
            Guid retValue = defaultValue;

            try
            {
                // get the key value as a string and convert
                string keyValue = ReadRegistryKeyStringValue(hive, keyName, keyValueName);
                // Only a 36-character string is parsed, which is the hyphenated form without
                // braces such as "6f9619ff-8b86-d011-b42d-00c04fc964ff". A braced 38-character
                // GUID returns defaultValue.
                if (!String.IsNullOrEmpty(keyValue) && (keyValue.Length == 36))
                {
                    // A 36-character string that is not valid hex throws FormatException, caught
                    // below, which leaves defaultValue.
                    retValue = new Guid(keyValue);
                }
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return retValue;
        }

        /// <summary>
        /// Read a registry key value that should be an integer type.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <returns>The integer value of the key value.  Int32.MinValue if the value cannot be read.</returns>
        public static int ReadRegistryKeyIntValue(string key)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return ReadRegistryKeyIntValue(parts.First, parts.Second, parts.Third);
        }

        /// <summary>
        /// Read a registry key value that should be an integer type.
        /// </summary>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>The integer value of the key value.  Int32.MinValue if the value cannot be read.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static int ReadRegistryKeyIntValue(string keyName, string keyValueName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return ReadRegistryKeyIntValue(hiveKeyName.First, hiveKeyName.Second, keyValueName);
        }

        /// <summary>
        /// Read a registry key value that should be an integer type.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>The integer value of the key value.  Int32.MinValue if the value cannot be read.</returns>
        public static int ReadRegistryKeyIntValue(RegistryHive hive, string keyName, string keyValueName)
        {
            // Int32.MinValue marks "no value", so a stored value equal to it cannot be told apart
            // from a failure.
            int retValue = Int32.MinValue;
            try
            {
                // get the (string) value and convert
                string keyValueAsString = ReadRegistryKeyStringValue(hive, keyName, keyValueName);
                int keyValueAsInt = retValue;
                // The value goes through its string form. A DWORD round-trips via decimal text,
                // and a numeric REG_SZ such as "42" also parses. A QWORD outside the Int32 range
                // fails and leaves MinValue.
                if (Int32.TryParse(keyValueAsString, out keyValueAsInt))
                {
                    retValue = keyValueAsInt;
                }
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return retValue;
        }

        /// <summary>
        /// Check for the existence of a registry key and if there is a valid value for the key.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <returns>True if the key value exists and is a valid value (not null).</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool RegistryKeyValueExists(string key)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return RegistryKeyValueExists(parts.First, parts.Second, parts.Third);
        }

        /// <summary>
        /// Check for the existence of a registry key and if there is a valid value for the key.
        /// </summary>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>True if the key value exists and is a valid value (not null).</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool RegistryKeyValueExists(string keyName, string keyValueName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return RegistryKeyValueExists(hiveKeyName.First, hiveKeyName.Second, keyValueName);
        }

        /// <summary>
        /// Check for the existence of a registry key and if there is a valid value for the key.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>True if the key value exists and is a valid value (not null).</returns>
        public static bool RegistryKeyValueExists(RegistryHive hive, string keyName, string keyValueName)
        {
            // Only null means absent, so a value holding an empty string or zero still counts as
            // existing.
            return (ReadRegistryKeyValue(hive, keyName, keyValueName) != null);
        }

        /// <summary>
        ///  Check for the existence of a registry key and if there is a valid value for the key.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <param name="keyValue">The value for the key is the key value is true.</param>
        /// <returns>True if the key value exists and is a valid value (not null).</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool RegistryKeyValueExists(string key, out object keyValue)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return RegistryKeyValueExists(parts.First, parts.Second, parts.Third, out keyValue);
        }

        /// <summary>
        /// Check for the existence of a registry key and if there is a valid value for the key.
        /// </summary>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <param name="keyValue">The value for the key is the key value is true.</param>
        /// <returns>True if the key value exists and is a valid value (not null).</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool RegistryKeyValueExists(string keyName, string keyValueName, out object keyValue)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return RegistryKeyValueExists(hiveKeyName.First, hiveKeyName.Second, keyValueName, out keyValue);
        }

        /// <summary>
        /// Check for the existence of a registry key and if there is a valid value for the key.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <param name="keyValue">The value for the key is the key value is true.</param>
        /// <returns>True if the key value exists and is a valid value (not null).</returns>
        public static bool RegistryKeyValueExists(RegistryHive hive, string keyName, string keyValueName, out object keyValue)
        {
            // keyValue is assigned on every path and is null when the value is absent.
            keyValue = ReadRegistryKeyValue(hive, keyName, keyValueName);
            return (keyValue != null);
        }

        /// <summary>
        /// Attempt to delete the key value.
        /// </summary>
        /// <param name="key">The key to query.</param>
        /// <returns>True if the key value was deleted or did not exist in the first place.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool DeleteValue(string key)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return DeleteValue(parts.First, parts.Second, parts.Third);
        }

        /// <summary>
        /// Attempt to delete the key value.
        /// </summary>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>True if the key value was deleted or did not exist in the first place.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool DeleteValue(string keyName, string keyValueName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return DeleteValue(hiveKeyName.First, hiveKeyName.Second, keyValueName);
        }

        /// <summary>
        /// Attempt to delete the key value.
        /// </summary>
        /// <param name="hive">The registry hive to query.</param>
        /// <param name="keyName">The key name to query.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <returns>True if the key value was deleted or did not exist in the first place.</returns>
        public static bool DeleteValue(RegistryHive hive, string keyName, string keyValueName)
        {
            // The result comes from reading the value again at the end. An already absent value
            // gives true without any write access being needed.
            bool keyDeleted = false;

            try
            {
                // make sure whe have a valid key first; if it's not there, all good
                if (RegistryKeyValueExists(hive, keyName, keyValueName))
                {
                    // get the base key and the sub key based on the hive (single place where this switch occurs)
                    RegistryKey baseKey = GetRegistryKeyByHive(hive);
                    if (baseKey != null)
                    {
                        // open the sub key and delete the value
                        RegistryKey regKey = baseKey.OpenSubKey(keyName, true);
                        if (regKey != null)
                        {
                            // The existence check above matters because
                            // RegistryKey.DeleteValue(string) throws ArgumentException for a
                            // missing value. Opening with writable true throws when write access
                            // is denied, and that is logged and reported as false.
                            regKey.DeleteValue(keyValueName);
                            regKey.Close();
                        }

                        baseKey.Close();
                    }
                }

                // need to check and make sure it was indeed deleted
                keyDeleted = !RegistryKeyValueExists(hive, keyName, keyValueName);
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return keyDeleted;
        }

        /// <summary>
        /// Set the registry key name/value pair.
        /// </summary>
        /// <param name="key">The key to set.</param>
        /// <param name="value">The value to set the key value as.</param>
        /// <returns>True if the value was set.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool SetKeyValue(string key, object value)
        {
            Troika<RegistryHive, string, string> parts = ParseRegistryPartsFromKey(key);
            return SetKeyValue(parts.First, parts.Second, parts.Third, value);
        }

        /// <summary>
        /// Set the registry key name/value pair.
        /// </summary>
        /// <param name="keyName">The key name to use.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <param name="value">The value to set the key value as.</param>
        /// <returns>True if the value was set.</returns>
        public static bool SetKeyValue(string keyName, string keyValueName, object value)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return SetKeyValue(hiveKeyName.First, hiveKeyName.Second, keyValueName, value);
        }

        /// <summary>
        /// Set the registry key name/value pair.
        /// </summary>
        /// <param name="hive">The registry hive to use.</param>
        /// <param name="keyName">The key name to use.</param>
        /// <param name="keyValueName">The name of the key value.</param>
        /// <param name="value">The value to set the key value as.</param>
        /// <returns>True if the value was set.</returns>
        public static bool SetKeyValue(RegistryHive hive, string keyName, string keyValueName, object value)
        {
            // Success means the value reads back as non-null, not that the write call returned.
            // SetValue picks the kind from the .NET type: int becomes DWORD, long QWORD, string
            // REG_SZ, string[] multi-string and byte[] binary. Other types are stored as their
            // ToString text.
            bool valueWasSet = false;
            try
            {
                // get the base key and the sub key based on the hive (single place where this switch occurs)
                RegistryKey baseKey = GetRegistryKeyByHive(hive);
                if (baseKey != null)
                {
                    // open the sub key for writing
                    RegistryKey regKey = baseKey.OpenSubKey(keyName, true);
                    // The key is not created here. When it is missing nothing is written and the
                    // read-back gives false, so call CreateRegistryKey first. A null value makes
                    // SetValue throw ArgumentNullException, which is logged, and false is
                    // returned.
                    if (regKey != null)
                    {
                        // set the value
                        regKey.SetValue(keyValueName, value);

                        regKey.Close();
                    }

                    baseKey.Close();
                }

                // check to make sure it was set
                valueWasSet = RegistryKeyValueExists(hive, keyName, keyValueName);
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return valueWasSet;
        }

        /// <summary>
        /// Check for the existence of a registry key.
        /// </summary>
        /// <param name="keyName">The key name to check.</param>
        /// <returns>True if the key exists.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool RegistryKeyExists(string keyName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return RegistryKeyExists(hiveKeyName.First, hiveKeyName.Second);
        }

        /// <summary>
        /// Check for the existence of a registry key.
        /// </summary>
        /// <param name="hive">The registry hive to check.</param>
        /// <param name="keyName">The key name to check.</param>
        /// <returns>True if the key exists.</returns>
        public static bool RegistryKeyExists(RegistryHive hive, string keyName)
        {
            bool keyExists = false;

            try
            {
                // get the base key and the sub key based on the hive (single place where this switch occurs)
                RegistryKey baseKey = GetRegistryKeyByHive(hive);
                if (baseKey != null)
                {
                    // open the sub key & set the flag
                    RegistryKey regKey = baseKey.OpenSubKey(keyName);
                    // Non-null means the key opened for reading. A key that exists but cannot be
                    // read makes OpenSubKey throw, and that is logged and reported as false.
                    if (regKey != null)
                    {
                        keyExists = true;
                        regKey.Close();
                    }

                    // cleanup
                    baseKey.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return keyExists;
        }

        /// <summary>
        /// Attempt to create the registry key.
        /// </summary>
        /// <param name="keyName">The key name to create.</param>
        /// <returns>True if the key was created.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool CreateRegistryKey(string keyName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return CreateRegistryKey(hiveKeyName.First, hiveKeyName.Second);
        }

        /// <summary>
        /// Attempt to create the registry key.
        /// </summary>
        /// <param name="hive">The registry hive to use.</param>
        /// <param name="keyName">The key name to create.</param>
        /// <returns>True if the key was created.</returns>
        public static bool CreateRegistryKey(RegistryHive hive, string keyName)
        {
            bool keyCreated = false;

            try
            {
                // get the base key and the sub key based on the hive (single place where this switch occurs)
                RegistryKey baseKey = GetRegistryKeyByHive(hive);
                if (baseKey != null)
                {
                    // create the new key in the reg & set the flag
                    RegistryKey regKey = baseKey.CreateSubKey(keyName);
                    // CreateSubKey also opens an existing key and creates missing intermediate
                    // keys, so true is returned when the key was already there too.
                    if (regKey != null)
                    {
                        keyCreated = true;
                        regKey.Close();
                    }

                    // cleanup
                    baseKey.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return keyCreated;
        }

        /// <summary>
        /// Attempt to delete the registry key.
        /// </summary>
        /// <param name="keyName">The key name to delete.</param>
        /// <returns>True if the key was deleted.</returns>
        /// <remarks>The key format should be "{Hive}\{path}\{name}".</remarks>
        public static bool DeleteRegistryKey(string keyName)
        {
            Pair<RegistryHive, string> hiveKeyName = ParseRegistryHiveFromKey(keyName);
            return DeleteRegistryKey(hiveKeyName.First, hiveKeyName.Second);
        }

        /// <summary>
        /// Attempt to delete the registry key.
        /// </summary>
        /// <param name="hive">The registry hive to check.</param>
        /// <param name="keyName">The key name to delete.</param>
        /// <returns>True if the key was deleted.</returns>
        public static bool DeleteRegistryKey(RegistryHive hive, string keyName)
        {
            // The result comes from checking existence again afterwards, so a key that was never
            // there gives true.
            bool keyDeleted = false;

            try
            {
                // make sure whe have a valid key first; if it's not there, all good
                if (RegistryKeyExists(hive, keyName))
                {
                    // get the base key and the sub key based on the hive (single place where this switch occurs)
                    RegistryKey baseKey = GetRegistryKeyByHive(hive);
                    // DeleteSubKeyTree removes every sub key as well. It throws ArgumentException
                    // for a missing key, which the existence check above avoids.
                    if (baseKey != null)
                    {
                        // delete the key and all its sub keys
                        baseKey.DeleteSubKeyTree(keyName);
                        baseKey.Close();
                    }
                }

                // need to check and make sure it was indeed deleted
                keyDeleted = !RegistryKeyExists(hive, keyName);
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }

            return keyDeleted;
        }

        /// <summary>
        /// Parse a registry key name into it's hive and name.
        /// </summary>
        /// <param name="keyName">The key name.</param>
        /// <returns>A tuple containing the key registry hive and key.</returns>
        public static Pair<RegistryHive, string> ParseRegistryHiveFromKey(string keyName)
        {
            // The default is LocalMachine with the input unchanged, so null, empty and unprefixed
            // names all target HKLM. "Software\App" becomes (LocalMachine, "Software\App"). An
            // unknown prefix such as "HKXX\Foo" stays part of the path under HKLM, which matters
            // for DeleteRegistryKey.
            Pair<RegistryHive, string> retValue = new Pair<RegistryHive, string>(RegistryHive.LocalMachine, keyName);
            if (!String.IsNullOrEmpty(keyName))
            {
                string[] parts = keyName.Split('\\');
                if (parts.Length > 0)
                {
                    bool matchFound = false;
                    // ToUpper makes the prefix match case-insensitive: "hkcu" and
                    // "HKEY_Current_User" both select CurrentUser.
                    switch (parts[0].ToUpper())
                    {
                        case "HKCR":
                        case "HKEY_CLASSES_ROOT":
                            retValue.First = RegistryHive.ClassesRoot;
                            matchFound = true;
                            break;
                        case "HKCC":
                        case "HKEY_CURRENT_CONFIG":
                            retValue.First = RegistryHive.CurrentConfig;
                            matchFound = true;
                            break;
                        case "HKCU":
                        case "HKEY_CURRENT_USER":
                            retValue.First = RegistryHive.CurrentUser;
                            matchFound = true;
                            break;
                        case "HKDD":
                        case "HKEY_DYN_DATA":
                            retValue.First = RegistryHive.DynData;
                            matchFound = true;
                            break;
                        case "HKPD":
                        case "HKEY_PERFORMANCE_DATA":
                            retValue.First = RegistryHive.PerformanceData;
                            matchFound = true;
                            break;
                        case "HKU":
                        case "HKEY_USERS":
                            retValue.First = RegistryHive.Users;
                            matchFound = true;
                            break;
                        case "HKLM":
                        case "HKEY_LOCAL_MACHINE":
                            retValue.First = RegistryHive.LocalMachine;
                            matchFound = true;
                            break;
                        default:
                            retValue.First = RegistryHive.LocalMachine;
                            break;
                    }

                    // Only a recognised prefix is stripped, and the remaining segments are
                    // re-joined with single backslashes. "HKCU\Software\App" becomes (CurrentUser,
                    // "Software\App"), and "HKCU" alone gives an empty path.
                    if (matchFound)
                    {
                        StringBuilder key = new StringBuilder();
                        for (int i = 1; i < parts.Length; i++)
                        {
                            if (key.Length > 0)
                            {
                                key.Append('\\');
                            }
                            key.Append(parts[i]);
                        }

                        retValue.Second = key.ToString();
                    }
                }
            }

            return retValue;
        }

        /// <summary>
        /// Parse a single key value into the registry hive, key and key value.
        /// </summary>
        /// <param name="key">The registry key to parse.</param>
        /// <returns>A tuple of the registry hive, key name and key value name.</returns>
        public static Troika<RegistryHive, string, string> ParseRegistryPartsFromKey(string key)
        {
            Pair<RegistryHive, string> hive = ParseRegistryHiveFromKey(key);
            Troika<RegistryHive, string, string> retValue = new Troika<RegistryHive, string, string>(hive.First, String.Empty, String.Empty);

            // A null key leaves hive.Second null, so Split throws NullReferenceException here.
            string[] parts = hive.Second.Split('\\');
            if (parts.Length > 0)
            {
                // The last segment is the value name and everything before it is the key path.
                // "HKLM\Software\App\Version" becomes (LocalMachine, "Software\App", "Version").
                // With one segment after the hive, the key path is empty and that segment names a
                // value on the hive root.
                retValue.Third = parts[parts.Length - 1];
                
                StringBuilder keyName = new StringBuilder();
                for (int i = 0; i < (parts.Length - 1); i++)
                {
                    if (keyName.Length > 0)
                    {
                        keyName.Append('\\');
                    }

                    keyName.Append(parts[i]);
                }

                retValue.Second = keyName.ToString();
            }

            return retValue;
        }

        /// <summary>
        /// Get the registry key for the hive.
        /// </summary>
        /// <param name="hive">The registry hive to return.</param>
        /// <returns>The registry hive as a registry key.</returns>
        public static RegistryKey GetRegistryKeyByHive(RegistryHive hive)
        {
            RegistryKey retValue = null;

            // The returned keys are the shared static roots from Registry. A hive value outside
            // these seven cases gives null, and every caller then does nothing.
            switch (hive)
                {
                    case RegistryHive.ClassesRoot:
                        retValue = Registry.ClassesRoot;
                        break;
                    case RegistryHive.CurrentConfig:
                        retValue = Registry.CurrentConfig;
                        break;
                    case RegistryHive.CurrentUser:
                        retValue = Registry.CurrentUser;
                        break;
                    case RegistryHive.DynData:
                        retValue = Registry.DynData;
                        break;
                    case RegistryHive.LocalMachine:
                        retValue = Registry.LocalMachine;
                        break;
                    case RegistryHive.PerformanceData:
                        retValue = Registry.PerformanceData;
                        break;
                    case RegistryHive.Users:
                        retValue = Registry.Users;
                        break;
                    default:
                        retValue = null;
                        break;
                }

            return retValue;
        }

        /// <summary>
        /// The event is static, so every subscriber receives messages from all calls in the
        /// process. That includes the WOW64 notices OpenSubKey raises on each open.
        /// </summary>
        public delegate void RegistryExtensionMessage(object sender, string status);
        public static event RegistryExtensionMessage OnRegistryExtensionMessage;

        /// <summary>
        /// Attempts to read a string value from a key. The value can be either in the 32 or 64 bit hive.
        /// </summary>
        /// <param name="name">The full path to the  key.</param>
        /// <param name="value">The name of the value.</param>
        /// <param name="tryWow">If true this function will try the 64 bit hive if the value cannot be read in the 32 bit hive.</param>
        /// <returns>The value of the key or null if unable or unwilling to read the value.</returns>
        /// <remarks>Reading the 64bit hive is only possible on a 64Bit OS.</remarks>
        public static string ReadRegistryKeyStringValue(string name, string value, bool tryWow)
        {
            // The retry happens only on null. An empty string counts as found and is returned as
            // is.
            string retval = ReadRegistryKeyStringValue(name, value, RegWow64Options.None);
            if (retval == null)
            {
                if (tryWow)
                {
                    // IntPtr.Size of 4 means a 32-bit process, whose default view is the 32-bit
                    // one, so the retry asks for the 64-bit view. An 8-byte process retries in the
                    // 32-bit view instead.
                    if (IntPtr.Size == 4)
                    {
                        retval = ReadRegistryKeyStringValue(name, value, RegWow64Options.KEY_WOW64_64KEY);
                    }
                    else
                    {
                        retval = ReadRegistryKeyStringValue(name, value, RegWow64Options.KEY_WOW64_32KEY);
                    }
                }
            }
            return retval;
        }
        /// <summary>
        /// Reads a string value from a key.
        /// </summary>
        /// <param name="name">The full path to the  key.</param>
        /// <param name="value">The name of the value.</param>
        /// <param name="options">The hive(32Bit or 64Bit) to read from.</param>
        /// <returns>The value of the key or null if unable or unwilling to read the value.</returns>
        public static string ReadRegistryKeyStringValue(string name, string value, RegWow64Options options)
        {
            // InitRegistryKey throws ArgumentException for an unsupported hive. Nothing here
            // catches it, so such names raise instead of returning null.
            string retVal = null;
            StringBuilder retBuffer;
            IntPtr hKey;
            string keyName;
            UIntPtr subHkey;
            uint lpdwBufferLen = 0;
            uint lpType = 0; // data type.
            int retCode;

            // Parse the registry hive part from the name
            InitRegistryKey(name, out hKey, out keyName);

            // Open the key
            subHkey = OpenSubKey(hKey, keyName, false, options);

            if (subHkey != UIntPtr.Zero)
            {
                // Get return buffer size
                retCode = RegQueryValueEx(subHkey, value, 0, out lpType, null, ref lpdwBufferLen);
                // The first query passes a null buffer, so only the data size in bytes comes back
                // in lpdwBufferLen. A missing value fails here and returns null without raising a
                // message.
                if (retCode == 0)
                {
                    // get data
                    retBuffer = new StringBuilder((int)lpdwBufferLen);
                    // The builder's capacity is the byte count, which for ANSI text is at least
                    // the character count. The call rewrites lpdwBufferLen with the bytes actually
                    // copied.
                    retCode = RegQueryValueEx(subHkey, value, 0, out lpType, retBuffer, ref lpdwBufferLen);

                    if (retCode == 0)
                    {
                        retVal = retBuffer.ToString();
                    }
                    else
                    {
                        RaiseMessageEvent(String.Format("Error calling RegOpenKeyEx() name:{0} vale:{1} error:{2}.", name, value,retCode));
                    }
                }
                // Once OpenSubKey succeeded, the handle is closed on every path, including failed
                // queries.
                RegCloseKey(subHkey);
            }
            return retVal;
        }

        /// <summary>
        /// Attempts to read a big endian int value from a key. The value can be either in the 32 or 64 bit hive.
        /// </summary>
        /// <param name="name">The full path to the  key.</param>
        /// <param name="value">The name of the value.</param>
        /// <param name="tryWow">If true this function will try the 64 bit hive if the value cannot be read in the 32 bit hive.</param>
        /// <param name="rvalue">The value if successfull else -1</param>
        /// <returns>True if successfull.</returns>
        /// <remarks>Reading the 64bit hive is only possible on a 64Bit OS.</remarks>
        public static bool ReadRegistyIntEx(string name, string value, bool tryWow, out int rvalue)
        {
            // A failed default-view read is retried only when tryWow is set, and rvalue then comes
            // from the second read, -1 again if that fails too. The view chosen mirrors the string
            // overload.
            if (ReadRegistyIntEx(name, value, RegWow64Options.None, out rvalue))
            {
                return true;
            }
            else
            {
                if (tryWow)
                {
                    if (IntPtr.Size == 4)
                    {
                        return ReadRegistyIntEx(name, value, RegWow64Options.KEY_WOW64_64KEY, out rvalue);
                    }
                    else
                    {
                        return ReadRegistyIntEx(name, value, RegWow64Options.KEY_WOW64_32KEY, out rvalue);
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Reads a big endian int value from a key.
        /// </summary>
        /// <param name="name">The full path to the  key.</param>
        /// <param name="value">The name of the value.</param>
        /// <param name="options">The hive(32Bit or 64Bit) to read from.</param>
        /// <param name="rvalue">The value if successfull else -1</param>
        /// <returns>True if successfull.</returns>
        public static bool ReadRegistyIntEx(string name, string value, RegWow64Options options, out int rvalue)
        {
            bool retval = false;
            // -1 is also a storable DWORD, so callers must test the return value rather than
            // rvalue.
            rvalue = -1;
            IntPtr hKey;
            string keyName;
            UIntPtr subHkey;
            uint lpdwBufferLen = 0;
            uint lpType = 0; // data type.
            int retCode;

            // Parse the registry hive part from the name
            InitRegistryKey(name, out hKey, out keyName);

            // Open the key
            subHkey = OpenSubKey(hKey, keyName, false, options);

            if (subHkey != UIntPtr.Zero)
            {
                // Get return buffer size
                retCode = RegQueryValueEx(subHkey, value, 0, out lpType, null, ref lpdwBufferLen);
                if (retCode == 0)
                {
                    // get data
                    byte[] temp = new byte[lpdwBufferLen];
                    // lpdwBufferLen sized the array in the first call and now receives the count
                    // of bytes copied.
                    retCode = RegQueryIntValueEx(subHkey, value, 0, out lpType, temp, ref lpdwBufferLen);

                    if (retCode == 0 && lpdwBufferLen >= 4)
                    {
                        // BitConverter reads the first four bytes in the machine's byte order,
                        // which is little-endian on x86 and x64. A REG_DWORD of 300 stored as 2C
                        // 01 00 00 gives 300. lpType is not consulted, so any value with at least
                        // four bytes is converted. Shorter data is reported and gives false.
                        rvalue = BitConverter.ToInt32(temp, 0);
                        retval = true;
                    }
                    else
                    {
                        RaiseMessageEvent(String.Format("Error calling RegOpenKeyEx() name:{0} vale:{1} error:{2}.", name, value, retCode));
                    }
                }
                else
                {
                    RaiseMessageEvent(String.Format("Error calling RegOpenKeyEx() name:{0} vale:{1} error:{2}.", name, value, retCode));
                }
                RegCloseKey(subHkey);
            }
            return retval;
        }

        /// <summary>
        /// Returns an open native handle that the caller must release with RegCloseKey, or
        /// UIntPtr.Zero when RegOpenKeyEx fails. writeable picks Write over Read access.
        /// </summary>
        private static UIntPtr OpenSubKey(IntPtr hKey, string name, bool writeable, RegWow64Options options)
        {
            int result;
            RegSAM accessRights;
            UIntPtr subHkey = UIntPtr.Zero;

            // InitRegistryKey throws for an unknown hive before a zero handle could reach this
            // check, so zero only arrives from a direct caller.
            if (hKey.Equals(IntPtr.Zero))
            {
                throw new ApplicationException("Cannot access a closed registry key");
            }

            // Select read or write access.
            if (writeable)
            {
                accessRights = RegSAM.Write;
            }
            else
            {
                accessRights = RegSAM.Read;
            }

            // Major version 5 and below covers Windows 2000, XP and Server 2003. There the WOW64
            // flags are dropped and the key opens in the default view. From version 6 on, the
            // requested flag is ORed into the access mask.
            if (Environment.OSVersion.Version.Major <= 5)
            {
                RaiseMessageEvent(@"Ignoring Wow6432 option on non 64 bit version < 5.0");
                options = RegWow64Options.None;
            }
            else
            {
                // This is an exact comparison, so a value with both WOW64 bits set matches neither
                // branch and opens the default view.
                if (options == RegWow64Options.KEY_WOW64_32KEY)
                {
                    accessRights |= RegSAM.WOW64_32KEY;
                    RaiseMessageEvent(@"Calling RegOpenKeyEx() with WOW64_32KEY option.");
                }
                else if (options == RegWow64Options.KEY_WOW64_64KEY)
                {
                    accessRights |= RegSAM.WOW64_64KEY;
                    RaiseMessageEvent(@"Calling RegOpenKeyEx() with WOW64_64KEY option.");
                }
            }

            // hKey holds a predefined handle as a negative int. For HKLM that is -2147483646, i.e.
            // 0x80000002. ToInt32 returns that int, and the unchecked cast to uint gives
            // 2147483650, which UIntPtr then holds with the same bits in the low 32.
            UIntPtr square = new UIntPtr(unchecked((uint)hKey.ToInt32()));
            result = RegOpenKeyEx(square, name, 0, accessRights, ref subHkey);
            // Any non-zero status is a failure. The code goes only to the message event, and
            // callers just see UIntPtr.Zero, so a missing key and denied access look the same.
            if (result != 0)
            {
                RaiseMessageEvent(String.Format("Error calling RegOpenKeyEx() name:{0} error:{1}.", name, result));
                return UIntPtr.Zero;
            }
            return subHkey;
        }

        /// <summary>
        /// Splits "HIVE\path" into a predefined root handle and the rest of the path. Unlike
        /// ParseRegistryHiveFromKey, matching here is case-sensitive, has no LocalMachine fallback
        /// and accepts only five hives. "hklm\Software" and "HKU\..." both throw ArgumentException,
        /// and a null name throws at Split.
        /// </summary>
        private static void InitRegistryKey(string name, out IntPtr registryHive, out string registrySubName)
        {
            string[] nameParts = name.Split('\\');

            registryHive = IntPtr.Zero;
            registrySubName = String.Empty;

            switch (nameParts[0])
            {
                case "HKEY_CLASSES_ROOT":
                case "HKCR":
                    registryHive = HKEY_CLASSES_ROOT;
                    break;
                case "HKEY_CURRENT_USER":
                case "HKCU":
                    registryHive = HKEY_CURRENT_USER;
                    break;
                case "HKEY_LOCAL_MACHINE":
                case "HKLM":
                    registryHive = HKEY_LOCAL_MACHINE;
                    break;
                case "HKEY_USERS":
                    registryHive = HKEY_USERS;
                    break;
                case "HKEY_CURRENT_CONFIG":
                    registryHive = HKEY_CURRENT_CONFIG;
                    break;
                default:
                    registryHive = IntPtr.Zero;
                    throw new ArgumentException("The registry hive '" + nameParts[0] + "' is not supported", "value");
            }
            // "HKLM\Software\App" gives "Software\App". "HKLM" alone gives an empty path, and
            // RegOpenKeyEx then opens the root key itself.
            registrySubName = string.Join("\\", nameParts, 1, nameParts.Length - 1);

        }

        /// <summary>
        /// The sender is always null because the event is static. With no subscribers the message
        /// is dropped.
        /// </summary>
        private static void RaiseMessageEvent(string message)
        {
            if (OnRegistryExtensionMessage != null)
            {
                OnRegistryExtensionMessage(null, message);
            }
        }
    }
}

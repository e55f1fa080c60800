/*
 * Helpers for the install tool's registry steps. They pick which subkey to open in the 32- or
 * 64-bit registry view by inserting "wow6432node" after "software\", test whether keys and values
 * exist, read a value as text, and convert value data to and from script text. Further methods
 * read, change and write back a key's access rules and convert rights and access types between
 * strings and enum values. Any hive other than CurrentUser is treated as LocalMachine, and the
 * existence and read methods close the subkey they opened.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Security.AccessControl;
using System.Security.Principal;

namespace Fendelor.InstallManager.InstallTool.Utility
{
	public class RegistryUtility
	{
		/// <summary>
		/// Returns the subkey to open for the requested registry view. SearchBoth returns the key as
		/// given when it exists, and the 32-bit form only when just that form exists.
		/// </summary>
		public static string AdjustKey( HiveType hive, string subkey,RegistryMode mode)
		{
			// Decides by the requested mode and by the bitness of the process and of Windows. Auto
			// returns the key unchanged. ThirtyTwoBit keeps the key in a 32-bit process, whose
			// reads already land in the 32-bit view, and rewrites it in a 64-bit process. A
			// process mode that is neither leaves the result null.
			ProcessMode processMode = ExecutionEnvironment.ProcessMode;
			WindowsArchitecture windowsArch = ExecutionEnvironment.WindowsArchitecture;
			string ret = null;

			if (mode == RegistryMode.Auto )
			{
				ret = subkey;
			}
			else if (mode == RegistryMode.ThirtyTwoBit )
			{
				if (processMode == ProcessMode.ThirtyTwoBit )
				{
					ret = subkey;
				}
				else if (processMode == ProcessMode.SixtyFourBit )
				{
					ret = ConvertKeyTo32Bit(subkey);
				}
			}
			else if (mode == RegistryMode.SixtyFourBit )
			{
				// Only a 64-bit process on x64 Windows may use the 64-bit view here; any other
				// combination throws.
				if (windowsArch == WindowsArchitecture.x64 && processMode == ProcessMode.SixtyFourBit )
				{
					ret = subkey;
				}
				else if (windowsArch == WindowsArchitecture.x64 && processMode == ProcessMode.ThirtyTwoBit )
				{
					throw new NotImplementedException ("Access to 64 bit registry from 32 bit process not supported right now.");
				}
				else
				{
					throw new Exception(string.Format("Attempt to perform 64 bit access of registry key {0} when architecture is x86.",subkey));
				}
			}
			else if (mode == RegistryMode.SearchBoth )
			{
				RegistryKey regKey = ( hive == HiveType.CurrentUser ) ? Registry.CurrentUser : Registry.LocalMachine;
				ret = subkey;
				// SearchBoth tries the key as given first. Only a 64-bit process on x64 retries
				// with the 32-bit form, and every other miss throws.
				if( regKey.OpenSubKey(subkey) == null)
				{
					if(windowsArch == WindowsArchitecture.x64 )
					{
						if(processMode == ProcessMode.SixtyFourBit )
						{
							ret = ConvertKeyTo32Bit(subkey);
							if( regKey.OpenSubKey(ret) == null)
							{
								throw new Exception( "Subkey not found in either the 64 or 32 bit registries" );
							}
						}
						else
						{
							throw new Exception(string.Format("Registry subkey {0} not found.",subkey) );	
						}
					}
					else
					{
						throw new Exception(string.Format("Registry subkey {0} not found.",subkey) );
					}
				}
			}
			else
			{
				throw new Exception(string.Format("Unknown registry conversion requested for {0}. ({1} on {2} architecture)",subkey,mode,windowsArch ));
			}

			return ret;
		}

		static string ConvertKeyTo32Bit(string subkey)
		{
			// The whole key is lower-cased and every "software\" is rewritten, so
			// "SOFTWARE\Vendor\App" becomes "software\wow6432node\vendor\app". A key without
			// "software\" throws.
			if (subkey.ToLower().Contains("software\\"))
			{
				subkey = subkey.ToLower().Replace("software\\", "software\\wow6432node\\");
			}
			else
			{
				throw new Exception(string.Format( "Unknown how to convert key {0} to 32 bit access", subkey ));
			}
			return subkey;
		}

		public static bool RegValueNameExists(HiveType hive, string subkey, string name)
		{
			bool ret = false;
			RegistryKey regkey = Registry.LocalMachine;
			switch (hive)
			{
				case HiveType.CurrentUser:
					{
						regkey = Registry.CurrentUser;
						break;
					}
				default:
					{
						regkey = Registry.LocalMachine;
						break;
					}
			}
			try
			{
				regkey = regkey.OpenSubKey(string.Format("{0}", subkey), false);
				// Registry.GetValue reopens the key by its full name and returns the null default
				// when the value is missing. A missing key, a missing value or any exception
				// therefore all yield false.
				if (regkey != null && Registry.GetValue(regkey.Name, name, null) != null)
				{
					ret = true;
				}
			}
			catch
			{
				return false;
			}
			finally
			{
				if (regkey != null)
				{
					regkey.Close();
				}
			}
			return ret;
		}

		public static bool RegKeyExists(HiveType hive, string subkey)
		{
			bool ret = false;
			RegistryKey regkey = Registry.LocalMachine;
			switch (hive)
			{
				case HiveType.CurrentUser:
					{
						regkey = Registry.CurrentUser;
						break;
					}
				default:
					{
						regkey = Registry.LocalMachine;
						break;
					}
			}
			try
			{
				// OpenSubKey returns null for a missing key, giving false. Exceptions raised while
				// opening are also reported as false.
				regkey = regkey.OpenSubKey(string.Format("{0}", subkey), false);
				if (regkey != null)
				{
					ret = true;
				}
			}
			catch
			{
				return false;
			}
			finally
			{
				if (regkey != null)
				{
					regkey.Close();
				}
			}
			return ret;
		}

		public static string GetRegData(HiveType hive, string subkey, string name, bool convertTo32Bit)
		{
			string ret = "";
			RegistryKey regkey = Registry.LocalMachine;
			switch (hive)
			{
				case HiveType.CurrentUser:
					{
						regkey = Registry.CurrentUser;
						break;
					}
				default:
					{
						regkey = Registry.LocalMachine;
						break;
					}
			}
			try
			{
				// The conversion goes through AdjustKey, so a 32-bit process leaves the key
				// unchanged, while a 64-bit process throws for a key without "software\".
				if (convertTo32Bit) { subkey = AdjustKey(hive, subkey,RegistryMode.ThirtyTwoBit); }

				regkey = regkey.OpenSubKey(string.Format("{0}", subkey), false);
				// A missing key or value yields an empty string. Unlike the existence checks,
				// exceptions are not caught here and reach the caller.
				if (regkey == null)
				{
					ret = string.Empty;
				}
				else
				{
					ret = Registry.GetValue(regkey.Name, name, "").ToString();
				}
			}
			finally
			{
				if (regkey != null)
				{
					regkey.Close();
				}
			}
			return ret;
		}

		public static HiveType ParseHive(string parameter, int lineNumber)
		{
			// Only "hklm" and "hkcu" are accepted, in any case. Null, empty or any other text
			// throws, with the script line in the message.
			if (string.IsNullOrEmpty(parameter))
			{
				throw new ArgumentNullException(string.Format("Error on line {0}. Null argument hive type", lineNumber));
			}
			switch (parameter.ToLower())
			{
				case "hklm":
					{
						return HiveType.LocalMachine;
					}
				case "hkcu":
					{
						return HiveType.CurrentUser;
					}
			}
			throw new ArgumentException(string.Format("Error on line {0}. Invalid hive type: {1}", lineNumber, parameter));
		}

		/// <summary>
		/// Script text for registry data: binary as hex digits, a multi-string as its strings
		/// joined by commas, anything else as its text. DataToValue reads it back.
		/// </summary>
		public static string ValueToData(object value)
		{
			// BitConverter writes two uppercase hex digits per byte with dashes between them, and
			// the dashes are removed, so bytes 0x0A and 0xFF become "0AFF".
			if (value is byte[]) return BitConverter.ToString((byte[])value).Replace("-", string.Empty);
			// A string that itself contains a comma comes back from DataToValue as two strings.
			if (value is string[]) return string.Join(",", (string[])value);
			return value.ToString();
		}

		public static object DataToValue(string data, RegistryValueKind kind)
		{
			switch (kind)
			{
				case RegistryValueKind.Binary:
					// Each two hex digits make one byte, so "0AFF" gives two bytes. With an odd
					// length the last digit is ignored ("0AF" gives one byte), and a non-hex digit
					// makes Convert.ToByte throw.
					byte[] bytes = new byte[data.Length / 2];
					for (int i = 0; i < bytes.Length; i++)
						bytes[i] = Convert.ToByte(data.Substring(2 * i, 2), 16);
					return bytes;
				case RegistryValueKind.MultiString:
					return data.Split(',');
				// Any other kind, numeric kinds included, is returned as the original string.
				default:
					return data;
			}
		}

		public static void AddSecurity(RegistryKey key, string account, RegistryRights rights, AccessControlType accessControlType)
		{
			// The access list is read, changed in memory and written back; the key is unchanged
			// until SetAccessControl runs.
			RegistrySecurity security = key.GetAccessControl();
			security.AddAccessRule(new RegistryAccessRule(account, rights, accessControlType));
			key.SetAccessControl(security);
		}

		public static RegistryRights ParseRegistryRightsString(string rightsString)
		{
			// Names separated by ',' or '|' are trimmed, parsed ignoring case and OR-ed together,
			// so "ReadKey|WriteKey" gives both sets of bits. An empty string gives no rights, and
			// an unknown name makes Enum.Parse throw.
			RegistryRights rights = (RegistryRights)0;

			if (rightsString != string.Empty)
			{
				rightsString = rightsString.ToLower();
				string[] rightsStringArray = rightsString.Split(new char[] { ',', '|' });
				foreach (string r in rightsStringArray)
				{
					rights |= (RegistryRights)Enum.Parse(typeof(RegistryRights), r.Trim(), true);
				}
			}

			return rights;
		}

		public static void RemoveSecurity(RegistryKey key, string account, RegistryRights rights, AccessControlType accessControlType)
		{
			RegistrySecurity security = key.GetAccessControl();
			// RemoveAccessRule takes the given rights away from the account's rules of the same
			// access type, instead of requiring an identical rule.
			security.RemoveAccessRule(new RegistryAccessRule(account, rights, accessControlType));
			key.SetAccessControl(security);
		}

		public static void ClearSecurity(RegistryKey regKey)
		{
			string user = WindowsIdentity.GetCurrent().Name;
			RegistrySecurity security = regKey.GetAccessControl();
			// Only explicit rules, mapped to account names, are removed. Inherited rules stay on
			// the key, and the result is written back in one call.
			AuthorizationRuleCollection users = security.GetAccessRules(true, false, typeof(NTAccount));
			foreach (RegistryAccessRule rule in users)
			{
				security.RemoveAccessRuleSpecific(rule);
			}

			regKey.SetAccessControl(security);
		}

		/// <summary>
		/// True if a single allow or deny rule of the account holds every requested bit.
		/// </summary>
		public static bool AreRightsSet(RegistryKey key, string account, RegistryRights rights, AccessControlType accessControlType)
		{
			// Rights spread over two rules do not count. ReadKey in one rule and WriteKey in
			// another make a request for both return false, while a single FullControl rule
			// satisfies a ReadKey request.
			AuthorizationRuleCollection acl = key.GetAccessControl().GetAccessRules(true, false, typeof(NTAccount));
			foreach (RegistryAccessRule rule in acl)
			{
				if (rule.AccessControlType == accessControlType && string.Equals(rule.IdentityReference.Value, account, StringComparison.OrdinalIgnoreCase))
				{
					if ((rule.RegistryRights & rights) == rights)
					{
						return true;
					}
				}
			}
			return false;
		}

		public static AccessControlType ParseAccessControlType(string parameter)
		{
			// Any text other than "allow" or "deny", in any case, gives Allow.
			switch (parameter.ToLower())
			{
				case "allow":
					{
						return AccessControlType.Allow;
					}
				case "deny":
					{
						return AccessControlType.Deny;
					}
				default:
					{
						return AccessControlType.Allow;
					}
			}
		}

		internal static string GetRegistryRightsString(RegistryRights registryRights)
		{
			System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();
			
			// GetValues and GetNames list the members in the same order, so index i pairs each
			// value with its name.
			int[] registryRightsValues = (int[])Enum.GetValues(typeof(RegistryRights));
			string[] registryRightsNames = Enum.GetNames(typeof(RegistryRights));

			for(int i = 0; i < registryRightsValues.Length;i++)
			{
				int value = registryRightsValues[i];
				// Only single-bit members are named, so a composite such as ReadKey is written as
				// its separate bits. The comma-separated result can be parsed back by
				// ParseRegistryRightsString.
				if(InstallUtility.IsPowerOfTwo((ulong)value) && ((int)registryRights & value) == value)
				{
					stringBuilder.AppendFormat("{0},",registryRightsNames[i]);
				}
			}

			string rightsString = stringBuilder.ToString();

			// Drops the comma after the last name; when no bits match, the result is an empty
			// string.
			if(rightsString.EndsWith(","))
			{
				rightsString = rightsString.Substring(0, rightsString.Length - 1);
			}

			return rightsString;
		}
	}
}

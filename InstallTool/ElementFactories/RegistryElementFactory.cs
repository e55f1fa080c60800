/*
 * Builds "registry" script elements with an action of add, delete, addsecurity or clearsecurity,
 * plus hive and key, and other attributes only where the operation needs them. Two private helpers
 * turn HiveType into "hkcu" or "hklm": HiveToString falls back to "hklm" for any other hive, while
 * GetHiveString, used only by the internal security overloads, throws instead. Those overloads
 * take a live RegistryKey, reduce it to a hive-relative path and then delegate to the string-based
 * public versions.
 */
using System;
using System.Xml.Linq;
using System.Security.Principal;
using System.Security.AccessControl;
using Microsoft.Win32;

namespace Fendelor.InstallManager.InstallTool.ElementFactories
{
	public static class RegistryElementFactory
	{
		public static XElement AddValue(HiveType hiveType, string key, string valueName, string valueData, RegistryValueKind kind)
		{
			string valueKind = ValueKindToString(kind);

			string hive = HiveToString(hiveType);

			return new XElement("registry",
													new XAttribute("action", "add"),
													new XAttribute("hive", hive),
													new XAttribute("key", key),
													new XAttribute("valuename", valueName),
													new XAttribute("valuedata", valueData),
													new XAttribute("valuekind", valueKind));
		}

		/// <summary>
		/// Shares the "add" action with AddValue, so only the absent valuename, valuedata and
		/// valuekind attributes mark the element as a bare key.
		/// </summary>
		public static XElement AddSubkey(HiveType eHive, string subkey)
		{
			string hive = HiveToString(eHive);

			return new XElement("registry",
													new XAttribute("action", "add"),
													new XAttribute("hive", hive),
													new XAttribute("key", subkey));
		}

		public static XElement DeleteValue(HiveType eHive, string subkey, string valueName)
		{
			string hive = HiveToString(eHive);

			return new XElement("registry",
													new XAttribute("action", "delete"),
													new XAttribute("hive", hive),
													new XAttribute("key", subkey),
													new XAttribute("valuename", valueName));
		}

		/// <summary>
		/// Same shape as DeleteValue without valuename, so the missing attribute is what
		/// distinguishes deleting the whole key from deleting one value.
		/// </summary>
		internal static XElement DeleteSubkey(HiveType eHive, string subkey)
		{
			string hive = HiveToString(eHive);

			return new XElement("registry",
													new XAttribute("action", "delete"),
													new XAttribute("hive", hive),
													new XAttribute("key", subkey));
		}

		#region Private Helper Methods
		private static string HiveToString(HiveType hive)
		{
			switch (hive)
			{
				case HiveType.CurrentUser:
					return "hkcu";

				case HiveType.LocalMachine:
					return "hklm";

				default:
					return "hklm";
			}
		}

		/// <summary>
		/// Produces lower-case kind names, and any kind not listed here falls back to "string", the
		/// same as RegistryValueKind.String.
		/// </summary>
		private static string ValueKindToString(RegistryValueKind kind)
		{
			switch (kind)
			{
				case RegistryValueKind.Binary:
					return "binary";

				case RegistryValueKind.DWord:
					return "dword";

				case RegistryValueKind.ExpandString:
					return "expandstring";

				case RegistryValueKind.MultiString:
					return "multistring";

				case RegistryValueKind.QWord:
					return "qword";

				case RegistryValueKind.String:
					return "string";

				case RegistryValueKind.Unknown:
					return "unknown";

				default:
					return "string";
			}
		}

		#endregion

		public static XElement AddSecurity(string hive, string key, string account, string rightsString, string accessControlType)
		{
			return new XElement(
				"registry",
				new XAttribute("action", "addsecurity"),
				new XAttribute("hive", hive),
				new XAttribute("key", key),
				new XAttribute("account", account),
				new XAttribute("registryrights", rightsString),
				new XAttribute("accesscontroltype", accessControlType));
		}

		/// <summary>
		/// The AccessControlType is written by its enum name, such as "Allow" or "Deny", through
		/// ToString.
		/// </summary>
		internal static XElement AddSecurity(HiveType hive, RegistryKey key, string account, string rightsString, AccessControlType accessControlType)
		{
			return AddSecurity(GetHiveString(hive), GetKeyString(key), account, rightsString, accessControlType.ToString());
		}

		public static XElement ClearSecurity(string hive, string key)
		{
			return new XElement(
				"registry",
				new XAttribute("action", "clearsecurity"),
				new XAttribute("hive", hive),
				new XAttribute("key", key));
		}

		internal static XElement ClearSecurity(HiveType hive, RegistryKey key)
		{
			return ClearSecurity(GetHiveString(hive), GetKeyString(key));
		}

		private static string GetHiveString(HiveType hive)
		{
			if (hive == HiveType.CurrentUser)
				return "hkcu";
			else if (hive == HiveType.LocalMachine)
				return "hklm";
			else
				throw new ArgumentOutOfRangeException("hive");
		}

		/// <summary>
		/// RegistryKey.ToString gives the full name, so cutting after the first backslash drops the
		/// root, turning "HKEY_LOCAL_MACHINE\Software\App" into "Software\App". A name with no
		/// backslash makes IndexOf return -1, so Substring(0) keeps the whole string.
		/// </summary>
		private static string GetKeyString(RegistryKey key)
		{
			string toReturn = key.ToString();

			return toReturn.Substring(toReturn.IndexOf('\\') + 1);
		}
	}
}

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Security.Principal;
using Ionic.Zip;
using System.IO;
using System.Security.Cryptography;
using System.Security.AccessControl;
using Fendelor.InstallManager.InstallTool.Utility;
using Microsoft.Win32;
using System.Diagnostics;
using Fendelor.InstallManager.InstallTool.ElementFactories;
using Fendelor.InstallManager.InstallTool.Rollback;
using System.DirectoryServices;
using System.ServiceProcess;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
	/// <summary>
	/// Runs its children when a condition about a service, process, registry value, file, group or
	/// variable holds, and otherwise only the first Else child.
	/// </summary>
	public class IfCommand : ScriptCommandBase, IScriptCommand
	{

		#region Constructor/Destructor

		/// <summary>
		/// Create an IfCommand object and parse the given xml string.
		/// </summary>
		/// <param name="xml">xml representation of a IfCommand</param>
		/// <param name="context">The current InstallTool context</param>
		public IfCommand(string xml, InstallToolContext context)
			: base(context)
		{
			_installtype = eInstallType.If;
			ParseXML(xml);
		}

		#endregion

		#region Properties
		/// <summary>
		/// The groupName to search for, if checking group membership
		/// </summary>
		protected string GroupName
		{
			get { return GetParam("GroupName"); }
		}

		/// <summary>
		/// Used to determine if service is running or not (true = running, false = stopped).
		/// </summary>
		private bool IsRunning
		{
			get
			{
				string isRunning = GetParam("IsRunning");
				// Throws when the parameter is null; anything other than "true" or "false" counts
				// as true.
				if (isRunning.ToLower() == "true")
					return true;
				else if (isRunning.ToLower() == "false")
					return false;
				else
					return true; // default to true
			}
		}

		/// <summary>
		/// The CompareType of operation to perform, if checking var value or FileVersion
		/// </summary>
		protected eCompareType CType
		{
			// The accepted cType words depend on the if type; only "var" rejects an unknown word,
			// the others fall back to Equal.
			get
			{
				switch (Type.ToLower())
				{
					case "file":
						switch (GetParam("cType").ToLower())
						{
							case "greaterthanorequal":
							case "gteq":
								return eCompareType.GreaterThanOrEqual;
							case "greaterthan":
							case "gt":
								return eCompareType.GreaterThan;
							case "lessthanorequal":
							case "lteq":
								return eCompareType.LessThanOrEqual;
							case "lessthan":
							case "lt":
								return eCompareType.LessThan;
							case "equal":
							default:
								return eCompareType.Equal;
						}
					case "group":
						switch (GetParam("cType").ToLower())
						{
							case "startswith":
								return eCompareType.StartsWith;
							case "contains":
								return eCompareType.Contains;
							default:
								return eCompareType.Equal;
						}
					case "var":
						switch (GetParam("cType").ToLower())
						{
							case "greaterthanorequal":
							case "gteq":
								return eCompareType.GreaterThanOrEqual;
							case "greaterthan":
							case "gt":
								return eCompareType.GreaterThan;
							case "lessthanorequal":
							case "lteq":
								return eCompareType.LessThanOrEqual;
							case "lessthan":
							case "lt":
								return eCompareType.LessThan;
							case "startswith":
								return eCompareType.StartsWith;
							case "contains":
								return eCompareType.Contains;
							case "equal":
							case "eq":
							case "equals":
							case "":
								return eCompareType.Equal;
							case "ne":
							case "notequal":
							case "notequals":
								return eCompareType.NotEqual;
							default:
								throw new Exception(ErrorString("Unknown comparison operation " + GetParam("cType").ToLower()));
						}

					default:
						return eCompareType.Equal;
				}
			}
		}

		private string Version
		{
			get { return GetParam("Version").ToLower(); }
		}

		private long Size
		{
			get
			{
				// A missing or unparsable size becomes -1, which CheckFile treats as "no size
				// check".
				long size = -1;
				if (long.TryParse(GetParam("Size"), out size))
					return size;
				return -1;
			}
		}

		private bool Exists
		{
			get
			{
				string exists = GetParam("Exists");
				// Unrecognised text counts as true, so the default test is that the thing exists.
				if (exists.ToLower() == "true")
					return true;
				else if (exists.ToLower() == "false")
					return false;
				else
					return true; // default to true
			}
		}
		#endregion

		#region Public Methods
		public override void Start()
		{
			// Every type except "var" runs all children through base.Start when the test passes,
			// and only the first Else child when it fails.
			switch (Type.ToLower())
			{
				case "service":
					// the service is in a proper state (is stopped)
					if (IsServiceInProperState())
					{
						base.Start();
					}
					else
					{
						foreach (IScriptCommand command in _children)
						{
							if (command.InstallType == eInstallType.Else)
							{
								command.Start();
								break;
							}
						}
					}
					break;
				case "process":
					// a process exists, or it does not exist
					if (ProcessExists() == Exists)
					{
						base.Start();
					}
					else
					{
						foreach (IScriptCommand command in _children)
						{

							if (command.InstallType == eInstallType.Else)
							{
								command.Start();
								break;
							}
						}
					}
					break;
				case "registry":
					// the registry value exists, or it does not exist
					if (CheckRegistry() == Exists)
					{
						base.Start();
					}
					else
					{
						foreach (IScriptCommand command in _children)
						{
							if (command.InstallType == eInstallType.Else)
							{
								command.Start();
								break;
							}
						}
					}
					break;
				case "file":
					// the file exists, or loosely corresponds to a version or file size
					if (CheckFile() == Exists)
					{
						base.Start();
					}
					else
					{
						foreach (IScriptCommand command in _children)
						{
							if (command.InstallType == eInstallType.Else)
							{
								command.Start();
								break;
							}
						}
					}
					break;
				case "group":
					// group exists
					if (CheckGroup() == Exists)
					{
						base.Start();
					}
					else
					{
						foreach (IScriptCommand command in _children)
						{

							if (command.InstallType == eInstallType.Else)
							{
								command.Start();
								break;
							}
						}
					}
					break;
				case "var":
					// key exists, or loosely corresponds to a value
					if (_children != null)
					{
						bool success = PerformVariableCheck();
						foreach (IScriptCommand command in _children)
						{
							// Non-Else children run on success and Else children on failure, in
							// script order, stopping early when QuitFast is set.
							if ((command.InstallType != eInstallType.Else && success != false) ||
								(command.InstallType == eInstallType.Else && success == false))
							{
								StartCommand(command);

								if (Context.QuitFast)
									break;
							}
						}
					}
					break;
				default:
					// ERROR
					throw (new Exception(ErrorString("Invalid generic 'if' type " + Type)));
			}
		}
		#endregion

		#region Private Methods

		/// <summary>
		/// gets all of the groups a user belogs to, recursively
		/// </summary>
		/// <param name="user">the user object to retrieve</param>
		/// <param name="domainentry">the domain entry object for searching</param>
		/// <returns>a list of groups the user belongs to</returns>
		private static List<string> GetSecurityGroups(DirectoryEntry user, DirectoryEntry domainentry)
		{
			List<string> groupnames = new List<string>();
			DirectorySearcher searcher = new DirectorySearcher(domainentry);
			searcher.PropertiesToLoad.Add("distinguishedName");
			string[] propertiestoload = { "tokengroups" };
			user.RefreshCache(propertiestoload);
			byte[] temp = new byte[0];
			// tokengroups holds the SIDs of every group the user belongs to, directly or through
			// nesting, which is why RefreshCache must load it first. The collection gives one SID
			// per value, however many there are.
			foreach (object token in user.Properties["tokengroups"])
			{
				if (token is byte[])
				{
					temp = (byte[])token;
					string stringsid = BinaryEncodeSid(temp);
					// The SID bytes are written as escaped hex, for example bytes 01 05 become
					// "\01\05", so the filter matches objectSid byte for byte.
					searcher.Filter = "(&(objectcategory=group)(objectsid=" + stringsid + "))";
					SearchResultCollection results = searcher.FindAll();
					foreach (SearchResult entry in results)
					{
						groupnames.Add(entry.Properties["distinguishedname"][0].ToString());
					}
					results.Dispose();
				}
			}

			//parse the list into a list of just the groups DN CN's
			List<string> names = new List<string>();
			foreach (string item in groupnames)
			{
				// Keeps only the first RDN's value in lower case, for example "CN=Admins,OU=X"
				// gives "admins"; a group name containing an escaped comma is cut at that comma.
				if (item.Split(',')[0].IndexOf("CN=") == 0)
					names.Add(item.Split(',')[0].Substring(3).Trim().ToLower());
			}

			return names;
		}

		private static string BinaryEncodeSid(byte[] sid)
		{
			StringBuilder builder = new StringBuilder();
			for (int i = 0; i < sid.Length; i++)
			{
				builder.AppendFormat("\\{0:x2}", sid[i]);
			}
			return builder.ToString();
		}

		/// <summary>
		/// gets a list of groups the user belongs to
		/// </summary>
		/// <param name="username">the user account name to retrieve</param>
		/// <param name="bindTo">if blank, automatically finds the domain controller, otherwise
		/// you can specify what domain controller this function binds to</param>
		/// <returns>a list of groups the user belongs to</returns>
		private static List<string> GetADGroups(string username, string bindTo)
		{
			// An empty bind path binds to the default domain of the current machine.
			DirectoryEntry d = new DirectoryEntry(bindTo);

			// Throws a NullReferenceException if no account matches, because FindOne then returns
			// null.
			DirectoryEntry domainentry = FindDomainEntry(username, d).GetDirectoryEntry();

			return GetSecurityGroups(domainentry, d);
		}

		private static SearchResult FindDomainEntry(string username, DirectoryEntry domainEntry)
		{
			SearchResult ret = (new DirectorySearcher(domainEntry)
			{
				Filter = "(samaccountname=" + EscapeLdapFilterValue(username) + ")"
			}).FindOne();
			return ret;
		}

		/// <summary>
		/// Escapes the LDAP filter special characters as backslash hex pairs, for example "a*b"
		/// becomes "a\2ab", so a name cannot change the filter; null gives an empty string.
		/// </summary>
		private static string EscapeLdapFilterValue(string value)
		{
			if (value == null)
				return string.Empty;

			StringBuilder builder = new StringBuilder();
			foreach (char c in value)
			{
				switch (c)
				{
					case '\\': builder.Append("\\5c"); break;
					case '*': builder.Append("\\2a"); break;
					case '(': builder.Append("\\28"); break;
					case ')': builder.Append("\\29"); break;
					case '\0': builder.Append("\\00"); break;
					default: builder.Append(c); break;
				}
			}
			return builder.ToString();
		}

		private bool CheckGroup()
		{

			// Group names from the directory are lower-cased, so the parameter is lowered too to
			// compare without regard to case.
			string groupname = GroupName.ToLower();
			// Always checks the account running the installer.
			List<string> groups = GetADGroups(System.Environment.UserName, string.Empty);

			switch (CType)
			{
				case eCompareType.Contains:
					foreach (string item in groups)
					{
						if (item.IndexOf(groupname) != -1)
							return true;
					}
					break;
				case eCompareType.Equal:
					foreach (string item in groups)
					{
						if (item == groupname)
							return true;
					}
					break;
				case eCompareType.StartsWith:
					foreach (string item in groups)
					{
						if (item.IndexOf(groupname) == 0)
							return true;
					}
					break;
				default:
					return false;
			}

			return false;
		}

		private bool IsServiceInProperState()
		{
			// Reading Status throws InvalidOperationException when the service does not exist.
			ServiceController sc = new ServiceController();
			sc.ServiceName = ServiceName;

			bool isRunning = sc.Status == ServiceControllerStatus.Running;

			return isRunning == IsRunning;
		}

		private bool ProcessExists()
		{
			var list = Process.GetProcessesByName(Processname);
			var exists = list != null && list.Length > 0;
			return exists;
		}

		/// <summary>
		/// Perform the check for checking variables
		/// </summary>
		private bool PerformVariableCheck()
		{
			InstallUtility.ValidateParameter(VarName, "varname");

			// With no value given, tests only whether the variable is defined, against Exists;
			// variable names are looked up in lower case.
			if (VarValue == string.Empty)
			{
				return (Context.VariableManager.ContainsVariable(VarName.ToLower()) == Exists);
			}
			else
			{
				return InstallUtility.Compare(Context.VariableManager.GetVariableValue(VarName.ToLower()), VarValue, CType, LineNumber);
			}
		}

		/// <summary>
		/// Perform the checks for operating against the registry
		/// </summary>
		private bool CheckRegistry()
		{
			// Checks in priority order: a value's data when valueData is given, else a value
			// name's existence, else the key's existence.
			if (Key == string.Empty)
				return false;

			if (ValueData == string.Empty && ValueName != string.Empty)
				return CheckRegistryValueName();

			if (ValueData == string.Empty && ValueName == string.Empty)
				return CheckRegistryKey();

			return (RegistryUtility.GetRegData(Hive, Key, ValueName, false) == ValueData);
		}

		/// <summary>
		/// Check if the registry key exists
		/// </summary>
		private bool CheckRegistryKey()
		{
			return RegistryUtility.RegKeyExists(Hive, Key);
		}

		/// <summary>
		/// Match the value name of a registry key
		/// </summary>
		private bool CheckRegistryValueName()
		{
			return RegistryUtility.RegValueNameExists(Hive, Key, ValueName);
		}

		/// <summary>
		/// Check to see if the specified file exists
		/// </summary>
		private bool CheckFile()
		{
			if (Filename == string.Empty)
				return false;

			// Version wins over Size, and both replace the plain existence test.
			if (Version != string.Empty)
				return CheckFileVersion();

			if (Size != -1)
				return CheckFileSize();

			return (File.Exists(Filename));
		}

		/// <summary>
		/// try to match the file version of the file
		/// </summary>
		private bool CheckFileVersion()
		{
			if (!File.Exists(Filename))
				return false;
			FileVersionInfo fileversion = FileVersionInfo.GetVersionInfo(Filename);

			// Throws if the file has no version resource, because FileVersion is null.
			string[] fileVersionParts = fileversion.FileVersion.Split('.');
			string[] versionParts = Version.Split('.');

			if (fileVersionParts.Length != versionParts.Length)
				return false;

			List<int> fileversions = new List<int>();
			List<int> versions = new List<int>();

			int vernum;
			for (int i = 0; i < fileVersionParts.Length; i++)
			{
				// A part that is not an integer, such as "1.0 (build)", makes the whole check
				// false.
				if (!int.TryParse(fileVersionParts[i], out vernum))
					return false;
				fileversions.Add(vernum);

				if (!int.TryParse(versionParts[i], out vernum))
					return false;
				versions.Add(vernum);
			}

			switch (CType)
			{
				case eCompareType.Equal:
					for (int i = 0; i < fileversions.Count; i++)
					{
						if (fileversions[i] != versions[i])
							return false;
					}
					return true;
				case eCompareType.GreaterThan:
					// Compares part by part and decides at the first difference, for example 2.10
					// > 2.9 because 10 > 9.
					for (int i = 0; i < fileversions.Count; i++)
					{
						if (fileversions[i] != versions[i])
							return fileversions[i] > versions[i];
					}
					// All parts equal means not greater, so false; the "or equal" forms return
					// true.
					return false;
				case eCompareType.GreaterThanOrEqual:
					for (int i = 0; i < fileversions.Count; i++)
					{
						if (fileversions[i] != versions[i])
							return fileversions[i] > versions[i];
					}
					return true;
				case eCompareType.LessThan:
					for (int i = 0; i < fileversions.Count; i++)
					{
						if (fileversions[i] != versions[i])
							return fileversions[i] < versions[i];
					}
					return false;
				case eCompareType.LessThanOrEqual:
					for (int i = 0; i < fileversions.Count; i++)
					{
						if (fileversions[i] != versions[i])
							return fileversions[i] < versions[i];
					}
					return true;
				default:
					return false;
			}
		}

		/// <summary>
		/// check to see if the filesize of the file exists
		/// </summary>
		private bool CheckFileSize()
		{
			if (!File.Exists(Filename))
				return false;
			FileInfo info = new FileInfo(Filename);

			switch (CType)
			{
				case eCompareType.Equal:
					if (info.Length == Size)
						return true;
					return false;
				case eCompareType.GreaterThan:
					if (info.Length > Size)
						return true;
					return false;
				case eCompareType.GreaterThanOrEqual:
					if (info.Length >= Size)
						return true;
					return false;
				case eCompareType.LessThan:
					if (info.Length < Size)
						return true;
					return false;
				case eCompareType.LessThanOrEqual:
					if (info.Length <= Size)
						return true;
					return false;
				default:
					return false;
			}

		}
		#endregion

		#region Accessors/Mutators
		protected string Filename
		{
			get { return GetParam("fileName"); }
		}

		protected string Processname
		{
			get { return GetParam("processName"); }
		}

		protected string ServiceName
		{
			get { return GetParam("serviceName"); }
		}

		protected string ValueData
		{
			get { return GetParam("valueData"); }
		}

		protected HiveType Hive
		{
			get
			{
				string hive = GetParam("Hive");
				if (string.IsNullOrEmpty(hive))
					return HiveType.LocalMachine;
				return RegistryUtility.ParseHive(hive, LineNumber);
			}
		}

		protected string ValueName
		{
			get { return GetParam("valueName"); }
		}

		protected string Key
		{
			get { return GetParam("key"); }
		}

		protected string Type
		{
			get { return GetParam("type"); }
		}

		protected string VarValue
		{
			get { return GetParam("varvalue"); }
		}

		protected string VarName
		{
			get { return GetParam("varname"); }
		}
		#endregion

	}

}

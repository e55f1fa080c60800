/*
 * Static helpers over the WinNT provider of System.DirectoryServices that read account details,
 * check and change group membership, delete accounts and change passwords. Most public methods
 * first create a UserImpersonator and call Impersonate, then build DirectoryEntry objects in
 * nested using blocks so both are disposed on exit. ChangePassword instead binds with the
 * account's own name and old password. The group methods enumerate a group's Members through
 * Invoke, wrap each member in a DirectoryEntry that is disposed in finally, and build comparable
 * names with GetParentName. Failures are logged through Logger and become -1, false or an empty
 * string, unless throwOnError rethrows them or the method has no catch.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Principal;
using System.DirectoryServices;
using System.Collections.ObjectModel;

using Fendelor.Security;
using Fendelor.Logging;

namespace Fendelor.DirectoryServices.Users
{
	public class UserDirectory
	{
		#region Private Methods

		/// <summary>
		/// Reads the UserFlags bit mask and returns false when the PasswordCantChange bit is set,
		/// so 0x10040 gives false and 0x10000 gives true. The cast requires the property to hold an
		/// Int32. ChangePassword and SetPassword return false without changing anything when this
		/// is false.
		/// </summary>
		private static bool canChangePassword(DirectoryEntry userDirectoryEntry)
		{
			// calculate the changed flags
			Int32 flags = (int)userDirectoryEntry.Properties["UserFlags"].Value;

			// determine if the cant change password flags have been unset
			return Convert.ToBoolean(flags & (int)PasswordFlag.PasswordCantChange) ? false : true;
		}

		private static string GetParentName(string path)
		{
			String parentName = String.Empty;

			String[] splitPath = path.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

			if (splitPath.Length > 1)
			{
				parentName = splitPath[splitPath.Length - 2];
			}

			return parentName;
		}

		private static DirectoryEntry GetDirectoryEntry(string computerName, string objectName, string schemaName)
		{
			//
			// This should suffice for using a local machine
			//
			if (String.Compare(Environment.MachineName, computerName, StringComparison.CurrentCultureIgnoreCase) == 0)
			{
				computerName = ".";
			}

			return (new DirectoryEntry(String.Format("WinNT://{0}/{1},{2}", computerName, objectName, schemaName)));
		}

		/// <summary>
		/// Whole-name matches ignore case, but the substring checks use case-sensitive IndexOf, so
		/// "IUSR_WEB" is filtered while "iusr_web" is not. A name containing one of those fragments
		/// anywhere also counts, e.g. "X_IUSR_Y".
		/// </summary>
		private static bool IsSystemUser(string userName)
		{
			// filter out the SYSTEM, GUEST and other system users
			//
			bool bIsSystem = false;

			if ((String.Compare(userName, "GUEST", StringComparison.InvariantCultureIgnoreCase) == 0) ||
				(String.Compare(userName, "SYSTEM", StringComparison.InvariantCultureIgnoreCase) == 0) ||
				(String.Compare(userName, "ASPNET", StringComparison.InvariantCultureIgnoreCase) == 0) ||
				(String.Compare(userName, "PLUS AGENT", StringComparison.InvariantCultureIgnoreCase) == 0) ||
				(String.Compare(userName, "PLUS_AGENT", StringComparison.InvariantCultureIgnoreCase) == 0) ||
				(String.Compare(userName, "PLUS ANONYMOUS", StringComparison.InvariantCultureIgnoreCase) == 0) ||
				(userName.IndexOf("NETWORK SERVICE") > -1) ||
				(userName.IndexOf("IUSR_") > -1) ||
				(userName.IndexOf("IWAM_") > -1) ||
				(userName.IndexOf("VUSR_") > -1))
			{
				bIsSystem = true;
			}

			return bIsSystem;
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Binds the given ADSI path under impersonation and reads FullName, mapping null to an
		/// empty string. Every exception is swallowed without logging, so a failed lookup and a
		/// blank full name both return an empty string.
		/// </summary>
		public static string GetFullName(string path)
		{
			string fullName = String.Empty;

			try
			{
				using (UserImpersonator impersonate = new UserImpersonator())
				{
					impersonate.Impersonate();

					using (DirectoryEntry uEntry = new DirectoryEntry(path))
					{
						fullName = (string)(uEntry.Properties["FullName"].Value ?? string.Empty);
					}
				}
			}
			catch (Exception )
			{
			}

			return fullName;
		}

		public static int GetPasswordExpirationDaysLeft(string userName)
		{
			return GetPasswordExpirationDaysLeft(userName, false);
		}

		public static int GetPasswordExpirationDaysLeft(string userName, bool throwOnError)
		{
			int passwordExpirationDaysLeft = -1;

			try
			{
				String[] splitName = userName.Split('\\');

				if (userName.IndexOf("\\") > -1)
				{
					String domainName = splitName[0];

					userName = splitName[1];

					passwordExpirationDaysLeft = GetPasswordExpirationDaysLeft(userName, domainName, throwOnError);
				}
			}
			catch (Exception exc)
			{
				Logger.Log(LogLevel.Error, exc);

				if(throwOnError)
				{
					throw;
				}
			}

			return passwordExpirationDaysLeft;
		}

		public static int GetPasswordExpirationDaysLeft(string userName, string domainName)
		{
			return GetPasswordExpirationDaysLeft(userName, domainName, false);
		}

		/// <summary>
		/// Returns -1 when the password never expires, MaxPasswordAge is -1, or any lookup fails;
		/// errors are logged, and rethrown when throwOnError is set.
		/// </summary>
		public static int GetPasswordExpirationDaysLeft(string userName, string domainName, bool throwOnError)
		{
			int passwordExpirationDaysLeft = -1;

			try
			{
				using (UserImpersonator impersonate = new UserImpersonator())
				{
					impersonate.Impersonate();

					// if we specify the computer, then the domain
					//  won't work with the following method
					//
					string entryPath = String.Format("WinNT://{0}/{1},user", domainName, userName);

					using (DirectoryEntry userDirectoryEntry = new DirectoryEntry(entryPath))
					{
						if (userDirectoryEntry != null)
						{
							// check whether the password flag is set
							// to never expires - then the days left
							// will remain at -1
							//
							Int32 flags = (int)userDirectoryEntry.Properties["UserFlags"].Value;

							if (!Convert.ToBoolean(flags & (int)PasswordFlag.PasswordNeverExpires))
							{
								// Both values are parsed from their string form, so the property's
								// numeric type doesn't matter. A missing value throws here and
								// falls to the catch blocks, leaving -1.
								long maxPasswordAge = Int64.Parse(userDirectoryEntry.Properties["MaxPasswordAge"].Value.ToString());
								long passwordAge = Int64.Parse(userDirectoryEntry.Properties["PasswordAge"].Value.ToString());

								if (maxPasswordAge != -1)
								{
									// The ages are treated as seconds and divided by 86,400 with
									// integer division, which truncates toward zero. A 42-day
									// maximum (3,628,800) minus a 20-day age (1,728,000) leaves
									// 1,900,800, which is 22 days. An age beyond the maximum gives
									// a negative count.
									passwordExpirationDaysLeft = (int)((maxPasswordAge - passwordAge) / (60 * 60 * 24));
								}
							}
						}
						else
						{
							throw new Exception("Invalid user.", new Exception(String.Format("The user {0} is not valid.", entryPath)));
						}
					}
				}
			}
			catch (System.Runtime.InteropServices.COMException comExc)
			{
				// DirectoryEntry binds lazily, so an unknown user or an unreachable domain
				// surfaces here as a COMException on the first Properties read. It is handled
				// exactly like the general catch below.
				Logger.Log(LogLevel.Error, comExc);

				if (throwOnError)
				{
					throw;
				}
			}
			catch (Exception exc)
			{
				Logger.Log(LogLevel.Error, exc);

				if (throwOnError)
				{
					throw;
				}
			}

			return passwordExpirationDaysLeft;
		}

		/// <summary>
		/// Returns every member not matched by IsSystemUser, copying its Name, Path and parent
		/// segment (as Domain) into a new UserDirectoryEntry before the finally block disposes the
		/// member entry. Unlike IsUserInGroup, it does not check SchemaClassName, so members that
		/// are not users, such as nested groups, are included. There is no catch, so binding or
		/// Invoke failures reach the caller.
		/// </summary>
		public static Collection<UserDirectoryEntry> GetUsersInGroup(string computerName, string groupName)
		{
			Collection<UserDirectoryEntry> users = new Collection<UserDirectoryEntry>();

			using (UserImpersonator impersonate = new UserImpersonator())
			{
				impersonate.Impersonate();

				using (DirectoryEntry dirEntry = GetDirectoryEntry(computerName, groupName, "group"))
				{
					if (dirEntry != null)
					{
						DirectoryEntry userDirEntry;

						foreach (object member in (System.Collections.IEnumerable)dirEntry.Invoke("Members", null))
						{
							userDirEntry = new DirectoryEntry(member);

							try
							{
								if (!IsSystemUser(userDirEntry.Name))
								{
									UserDirectoryEntry user = new UserDirectoryEntry()
									{
										Name	= userDirEntry.Name,
										Domain	= GetParentName(userDirEntry.Path),
										Path	= userDirEntry.Path
									};

									users.Add(user);
								}
							}
							finally
							{
								if (userDirEntry != null)
								{
									userDirEntry.Dispose();
								}
							}
						}
					}
				}
			}

			return users;
		}

		public static bool IsUserInGroup(string computerName, string groupName, string userName)
		{
			bool isMember = false;

			using (UserImpersonator impersonate = new UserImpersonator())
			{
				impersonate.Impersonate();

				using (DirectoryEntry dirEntry = GetDirectoryEntry(computerName, groupName, "group"))
				{
					//
					// Fully Qualified name of the user - i.e. Domain\\User
					//
					String objectName = String.Empty;
					String objectDomain = String.Empty;

					DirectoryEntry userDirEntry;

					foreach (object member in (System.Collections.IEnumerable)dirEntry.Invoke("Members", null))
					{
						userDirEntry = new DirectoryEntry(member);

						try
						{
							if ((userDirEntry != null) && (String.Compare(userDirEntry.SchemaClassName, "User", StringComparison.Ordinal) == 0))
							{
								objectName = userDirEntry.Name;
								objectDomain = GetParentName(userDirEntry.Path);

								if (String.Compare(objectDomain, computerName, StringComparison.InvariantCultureIgnoreCase) != 0)
								{
									objectName = objectDomain + '\\' + objectName;
								}

								if (String.Compare(objectName, userName, StringComparison.InvariantCultureIgnoreCase) == 0)
								{
									isMember = true;
									break;
								}
							}
						}
						finally
						{
							if (userDirEntry != null)
							{
								userDirEntry.Dispose();
							}
						}
					}
				}
			}

			return isMember;
		}

		/// <summary>
		/// Matches members the same way IsUserInGroup does, then calls the group's ADSI Remove with
		/// the member's path. Only the first match is removed and the loop stops there. When
		/// nothing matches, the method returns without error, and failures propagate.
		/// </summary>
		public static void RemoveFromGroup(string computerName, string groupName, string userName)
		{
			using (UserImpersonator impersonate = new UserImpersonator())
			{
				impersonate.Impersonate();

				using (DirectoryEntry dirEntry = GetDirectoryEntry(computerName, groupName, "group"))
				{
					//
					// Fully Qualified name of the user - i.e. Domain\User
					//
					String objectName = String.Empty;
					String objectDomain = String.Empty;

					DirectoryEntry userDirEntry;

					foreach (object member in (System.Collections.IEnumerable)dirEntry.Invoke("Members", null))
					{
						userDirEntry = new DirectoryEntry(member);

						try
						{
							if ((userDirEntry != null) && (String.Compare(userDirEntry.SchemaClassName, "User", StringComparison.Ordinal) == 0))
							{
								objectName = userDirEntry.Name;
								objectDomain = GetParentName(userDirEntry.Path);

								if (String.Compare(objectDomain, computerName, StringComparison.InvariantCultureIgnoreCase) != 0)
								{
									objectName = objectDomain + '\\' + objectName;
								}

								if (String.Compare(objectName, userName, StringComparison.InvariantCultureIgnoreCase) == 0)
								{
									dirEntry.Invoke("Remove", new object[] { userDirEntry.Path });

									break;
								}
							}
						}
						finally
						{
							if (userDirEntry != null)
							{
								userDirEntry.Dispose();
							} 
						}
					}
				}
			}
		}

		/// <summary>
		/// Binds the computer container and removes the child user named userName. The computer
		/// name is used as given, without the "." substitution. Returns true only after Remove
		/// returns; a missing user or any exception yields false, and exceptions are logged.
		/// </summary>
		public static bool DeleteUser(string computerName, string userName)
		{
			bool result = false;

			try
			{
				using (UserImpersonator impersonate = new UserImpersonator())
				{
					impersonate.Impersonate();

					using (DirectoryEntry childDirEntry = new DirectoryEntry(String.Format("WinNT://{0},computer", computerName)))
					{
						if (childDirEntry != null)
						{
							using (DirectoryEntry userDirEntry = childDirEntry.Children.Find(userName, "user"))
							{
								if (userDirEntry != null)
								{
									childDirEntry.Children.Remove(userDirEntry);

									result = true;
								}
							}
						}
					}
				}
			}
			catch (Exception exc)
			{
				Logger.Log(LogLevel.Error, exc);
			}

			return result;
		}

		public static DirectoryEntry GetDirectoryEntry(string computerName, string groupName)
		{
			DirectoryEntry groupDirEntry = null;

			try
			{
				groupDirEntry = new DirectoryEntry(String.Format("WinNT://{0}/{1}", computerName, groupName));
			}
			catch (Exception exc)
			{
				Logger.Log(LogLevel.Error, exc);
			}

			return groupDirEntry;
		}

		public static bool ChangePassword(string domain, string userName, string oldPassword, string password, bool throwOnError)
		{
			bool success = false;

			try
			{
				string path = String.Format("WinNT://{0}/{1},user", domain, userName);

				// assumes windows security is used
				using (DirectoryEntry userDirectoryEntry = new DirectoryEntry(path, domain + "\\" + userName, oldPassword))
				{
					if (userDirectoryEntry != null && canChangePassword(userDirectoryEntry))
					{
						userDirectoryEntry.Invoke("ChangePassword", new object[] { oldPassword, password });

						success = true;
					}
				}
			}
			catch (Exception exc)
			{
				Logger.Log(LogLevel.Error, exc);

				if (throwOnError)
				{
					throw;
				}
			}

			return success;
		}

		/// <summary>
		/// Under impersonation, sets the password through ADSI SetPassword, which needs no old
		/// password. Returns false when the PasswordCantChange bit is set; errors are logged and
		/// rethrown only when throwOnError is set.
		/// </summary>
		public static bool SetPassword(string domain, string userName, string password, bool throwOnError)
		{
			bool success = false;

			try
			{
				using (UserImpersonator impersonate = new UserImpersonator())
				{
					impersonate.Impersonate();

					string path = String.Format("WinNT://{0}/{1},user", domain, userName);

					// assumes windows security is used
					using (DirectoryEntry userDirectoryEntry = new DirectoryEntry(path))
					{
						if (userDirectoryEntry != null && canChangePassword(userDirectoryEntry))
						{
							userDirectoryEntry.Invoke("SetPassword", new object[] { password });

							success = true;
						}
					}
				}
			}
			catch (Exception exc)
			{
				Logger.Log(LogLevel.Error, exc);

				if (throwOnError)
				{
					throw;
				}
			}

			return success;
		}

		#endregion Public Methods
	}
}

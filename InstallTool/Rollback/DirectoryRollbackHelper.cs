/*
 * Turns install operations into rollback steps. Each public method returns a RollbackInstance
 * whose Commands hold deferred lambdas, and each lambda writes the inverse directory element to
 * RollbackWriter only when it runs. When CanWrite is false the instance comes back without
 * commands. RestoreDirectoryStructureOnRollback composes the other methods: it recurses through
 * subdirectories and hands files to Manager.FileOps, so one instance can carry the rollback for a
 * whole tree.
 */
using System.Security.AccessControl;
using System.IO;
using Fendelor.InstallManager.InstallTool.ElementFactories;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
	public class DirectoryRollbackHelper : CommandRollbackHelper
	{
		#region Constructor

		public DirectoryRollbackHelper(RollbackManager manager) : base(manager) { }

		#endregion

		#region Public Methods

		public RollbackInstance RemoveDirectorySecurityOnRollback(string dirname, string account, FileSystemRights fileSystemRights, AccessControlType accessControlType)
		{
			RollbackInstance secureDir = new RollbackInstance();

			// no rollback snapshot is taken for this operation, since we cannot guarantee we will have enough rights
			if (CanWrite)
			{
				// The rights string is built once here, when the step is recorded, rather than
				// each time the deferred command runs.
				string rightsString = FileUtility.GetFileSystemRightsString(fileSystemRights);
				secureDir.Commands.Add(() => DirectoryElementFactory.RemoveDirectorySecurity(dirname, account, rightsString, accessControlType.ToString()).WriteTo(RollbackWriter));
			}

			return secureDir;
		}

		public RollbackInstance CreateDirectoryOnRollback(string dirname)
		{
      RollbackInstance createdir = new RollbackInstance();

      if (CanWrite)
      {
        createdir.Commands.Add(() => DirectoryElementFactory.CreateDirectory(dirname).WriteTo(RollbackWriter));
      }

      return createdir;
    }

    public RollbackInstance DeleteDirectoryOnRollback(string dirname)
    {
      RollbackInstance removedir = new RollbackInstance();

      if (CanWrite)
      {
        removedir.Commands.Add(() => DirectoryElementFactory.DeleteDirectory(dirname).WriteTo(RollbackWriter));
      }

      return removedir;
		}

		public RollbackInstance RenameDirectoryOnRollback(string currentName, string newName)
		{
      RollbackInstance renamedir = new RollbackInstance();

      if (CanWrite)
      {
        renamedir.Commands.Add(() => DirectoryElementFactory.RenameDirectory(currentName, newName).WriteTo(RollbackWriter));
      }

      return renamedir;
    }

    /// <summary>
    /// Emits the same DeleteDirectory element as DeleteDirectoryOnRollback.
    /// </summary>
    public RollbackInstance RemoveDirectoryOnRollback(string Destination)
    {
      RollbackInstance removedirdest = new RollbackInstance();

      if (CanWrite)
      {
        removedirdest.Commands.Add(() => DirectoryElementFactory.DeleteDirectory(Destination).WriteTo(RollbackWriter));
      }

      return removedirdest;
    }

		/// <summary>
		/// Snapshots the directory as it is now. With recursive set, it gathers each subdirectory's
		/// instance first, then one instance per file, then the current access rules, then its own
		/// command to recreate the directory. Directory.GetDirectories and GetFiles throw if
		/// dirname does not exist.
		/// </summary>
		public RollbackInstance RestoreDirectoryStructureOnRollback(string dirname, bool recursive)
		{
      RollbackInstance restoredir = new RollbackInstance();

      if (CanWrite)
      {
        // restore child directories
        if(recursive)
        {
          foreach(string childdir in Directory.GetDirectories(dirname))
          {
            // Each child call repeats the CanWrite check and the ACL read for its own subtree.
            RollbackInstance childroll = RestoreDirectoryStructureOnRollback(childdir, recursive);

            restoredir.Add(childroll);
          }
        }

        // restore each file
        foreach(string file in Directory.GetFiles(dirname, "*.*"))
        {
          RollbackInstance fileroll = Manager.FileOps.RestoreFileOnRollback(file);

          restoredir.Add(fileroll);
        }

        // restore security
        restoredir.Add(RestoreDirectorySecurityOnRollback(dirname));

        // recreate the directory
        restoredir.Commands.Add(() => DirectoryElementFactory.CreateDirectory(dirname).WriteTo(RollbackWriter));
      }
      
      return restoredir;
    }
    
    /// <summary>
    /// The ACL is read even when CanWrite is false, but the add and clear steps it builds then
    /// carry no commands.
    /// </summary>
    public RollbackInstance RestoreDirectorySecurityOnRollback(string dirname)
    {
      RollbackInstance roll = new RollbackInstance();

      // add each existing access rule to the rollback
      foreach (FileSystemAccessRule rule in Directory.GetAccessControl(dirname).GetAccessRules(true, false, typeof(System.Security.Principal.NTAccount)))
      {
        // GetAccessRules(true, false, NTAccount) returns explicit rules only, skips inherited ones
        // and gives identities as account names. Each rule becomes one AddDirectorySecurity step.
        roll.Add(AddDirectorySecurityOnRollback(dirname, rule.IdentityReference.Value, rule.FileSystemRights, rule.AccessControlType));
      }

      // add a clear security rollback, so we clear any access rules that are added by the install
      roll.Add(ClearDirectorySecurityOnRollback(dirname));

      return roll;
    }

    public RollbackInstance ClearDirectorySecurityOnRollback(string dirname)
    {
      RollbackInstance roll = new RollbackInstance();

      // no rollback snapshot is taken for this operation, since we cannot guarantee we will have enough rights
      if (CanWrite)
      {
        roll.Commands.Add(() => DirectoryElementFactory.ClearSecurity(dirname).WriteTo(RollbackWriter));
      }

      return roll;
    }

    public RollbackInstance AddDirectorySecurityOnRollback(string dirname, string account, FileSystemRights fileSystemRights, AccessControlType accessControlType)
    {
      RollbackInstance roll = new RollbackInstance();

      // no rollback snapshot is taken for this operation, since we cannot guarantee we will have enough rights
      if (CanWrite)
      {
        string rightsString = FileUtility.GetFileSystemRightsString(fileSystemRights);
        roll.Commands.Add(() => DirectoryElementFactory.AddSecurity(account, dirname, rightsString, accessControlType.ToString()).WriteTo(RollbackWriter));
      }

      return roll;
    }

    #endregion
  }
}

/*
 * Script command that performs text replacement in files. Start dispatches on the action
 * parameter; only "replace" is handled, and any other action goes to InvalidAction. ReplaceText
 * finds files by pattern under dirname, replaces oldtext with newtext in each, and writes the
 * result back either in place or to a newfile, registering a rollback step for whichever file it
 * overwrites or creates.
 */
using System;
using System.IO;

using Fendelor.InstallManager.InstallTool.ElementFactories;
using Fendelor.InstallManager.InstallTool.Rollback;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class TextEditCommand : ScriptCommandBase
    {
        /// <summary>
        /// 1024000 bytes, i.e. 1000 KiB; larger files are reported rather than edited.
        /// </summary>
        private const Int32 MaxFileSize = 1024000;

        public TextEditCommand(string xml, InstallToolContext context)
            : base(context)
        {
            _installtype = eInstallType.TextEdit;
            ParseXML(xml);
        }

        public override void Start()
        {
            // The action is compared in lower case, so "Replace" and "REPLACE" both match.
            switch (Action.ToLower())
            {
                case "replace" :
                    {
                        ReplaceText();
                        break;
                    }
                default:
                    {
                        InvalidAction();
                        break;
                    }
            }
            base.Start();
        }

        private void ReplaceText()
        {
            string fileSpec = Filename;
            string[] files = new string[] { };

            InstallUtility.ValidateDirectory(DirName, LineNumber);

            if (Recursive == true)
            {
                // The filename parameter is a search pattern, so wildcards such as "*.config" can
                // match many files, including in subdirectories when recursive is true.
                files = Directory.GetFiles(DirName, fileSpec, SearchOption.AllDirectories);
            }
            else
            {
                files = Directory.GetFiles(DirName, fileSpec);
            }

            // if more than one file then cannot specifiy new file name
            if (files.Length > 1 && !String.IsNullOrEmpty(NewFile))
            {
                // A single newfile target cannot take the output of several source files.
                ReportError("Can't specify 'newfile' parameter when more than one source file is present");
            }
            
            foreach (string filename in files)
            {
                try
                {
                    FileInfo file = new FileInfo(filename);
                    Int64 size = file.Length;

                    file = null;

                    if (size > MaxFileSize)
                        ReportError(String.Format("Filesize exceeded limit of {0}", MaxFileSize));
                    else
                    {
                        // Replace the string
                        String fileContent = File.ReadAllText(filename);
                        // String.Replace is ordinal and case-sensitive and replaces every
                        // occurrence.
                        fileContent = fileContent.Replace(OldText, NewText);
                        
                        // Write out the results
                        RollbackInstance rollbackInstance;
                        if (!String.IsNullOrEmpty(NewFile))
                        {
                            // The new file is placed in dirname itself, even if the source was
                            // found in a subdirectory.
                            string newFilePath = Path.Combine(DirName, NewFile);
                            // An existing target is backed up so rollback can restore it; a new
                            // target is scheduled for deletion on rollback.
                            rollbackInstance = File.Exists(newFilePath)
                                ? Context.Rollback.FileOps.RestoreFileOnRollback(newFilePath)
                                : Context.Rollback.FileOps.DeleteFileOnRollback(newFilePath);
                            File.WriteAllText(newFilePath, fileContent);
                        }
                        else
                        {
                            // The backup copy is taken before the file is overwritten, which is
                            // why the rollback call comes before the write.
                            rollbackInstance = Context.Rollback.FileOps.RestoreFileOnRollback(filename);
                            File.WriteAllText(filename, fileContent);
                        }
                        // The rollback step is committed only after the write has succeeded.
                        rollbackInstance.Commit();
                    }
                }
                catch (Exception ex)
                {
                    // Any failure for this file, such as a read or access error, is reported along
                    // with the file name.
                    ReportError("Error copying " + filename, ex);
                }
            }
        }

        private string DirName
        {
            get { return GetParam("dirname"); }
        }

        private string Filename
        {
            get { return GetParam("filename"); }
        }

        private string NewFile
        {
            get { return GetParam("newfile"); }
        }

        private string NewText
        {
            get { return GetParam("newtext"); }
        }

        private string OldText
        {
            get { return GetParam("oldtext"); }
        }
        
        private bool Recursive
        {
            get 
            {
                bool recursive = false;
                string recurse = GetParam("recursive");
                // A missing or empty value means not recursive.
                if (!String.IsNullOrEmpty(recurse))
                {
                    // TryParse accepts "true" or "false" in any case; something like "yes" is
                    // reported as invalid.
                    if (!Boolean.TryParse(recurse, out recursive))
                    {
                        ReportError("Invalid value for recursive: " + recurse);
                    }
                }                
                return recursive;
            }
        }
    }
}

/*
 * Runs one named section of an XML install script. ExecuteScript first settles the working
 * directory and script location from an InstallToolConfig: an in-memory element, a script file, or
 * scripts extracted from a zip archive into a temporary folder. It then builds the shared
 * InstallToolContext and a root SectionCommand, writes a line-numbered copy of a script file into
 * the current directory, and scans the script for the section whose name matches SectionName.
 * Elements read before that section become children of the root command, and the matched section
 * supplies its parameters and children. The section is then started, and a finally block restores
 * the original directory and Path and removes the temporary files.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics.Eventing;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;
using Ionic.Zip;
using Fendelor.Logging;
using Fendelor.InstallManager.InstallTool.ScriptCommands;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool
{
    /// <summary>
    /// Settings for one run; SectionName defaults to "install", and ArchivePath has no default.
    /// </summary>
    public class InstallToolConfig
    {
        public const string DefaultSectionName = "install";
        /// <summary>
        /// A null password leaves the archive password unset.
        /// </summary>
        public const string DefaultPassword = null;
        public const string DefaultEventSource = "InstallTool";

        /// <summary>
        /// The dictionary object itself never changes; callers fill it through InitialVariables,
        /// and Installer copies each entry into the context with the name lower-cased.
        /// </summary>
        private readonly Dictionary<string, string> _initialVariables = new Dictionary<string, string>();
        private string _eventSource = DefaultEventSource;

        public InstallToolConfig()
        {
            SectionName = DefaultSectionName;
            ArchivePassword = DefaultPassword;
            IncludeLEMSSServerVariables = false;
            IsDebugMode = false;
            IsCommandLoggingEnabled = false;
            InitialScriptPath = null;
            ScriptElement = null;
            RollbackDirectory = null;
            ExecutionDirectory = null;
        }

        public bool IncludeLEMSSServerVariables { get; set; }
        /// <summary>
        /// Used only when ScriptElement is null and InitialScriptPath is empty; InitializeContext
        /// rewrites it in place to an absolute path.
        /// </summary>
        public string ArchivePath { get; set; }
        public string ArchivePassword { get; set; }
        /// <summary>
        /// InitializeContext overwrites this with an absolute path, or with the MainScript.xml path
        /// in the temporary folder, so a reused config object carries the rewritten value.
        /// </summary>
        public string InitialScriptPath { get; set; }
        public bool IsCommandLoggingEnabled { get; set; }
        public string SectionName { get; set; }
        public ScriptEventHandler ScriptEventCallback { get; set; }
        public bool IsDebugMode { get; set; }
        /// <summary>
        /// When set, the element is read directly: archive extraction, script path handling and
        /// line numbering are all skipped, and the current directory moves only if
        /// ExecutionDirectory is given.
        /// </summary>
        public XElement ScriptElement { get; set; }
        public string RollbackDirectory { get; set; }
        /// <summary>
        /// Applied after the script or temporary folder has been made current, so it wins over
        /// both.
        /// </summary>
        public string ExecutionDirectory { get; set; }
        public Dictionary<string, string> InitialVariables { get { return _initialVariables; } }

        public string EventSource
        {
            get
            {
                return _eventSource;
            }
            set
            {
                _eventSource = value;
            }
        }
    }

    public class Installer : IDisposable
    {
        private const string DefaultInitialScriptName = "MainScript.xml";
        /// <summary>
        /// Only archive entries inside this folder are extracted.
        /// </summary>
        private const string InternalScriptPath = @"Scripts\";
        private InstallToolContext _context;
        /// <summary>
        /// Root command; it receives every element read before the matching section, plus that
        /// section's parameters and children.
        /// </summary>
        private ScriptCommands.SectionCommand _section;
        private string _tempExecutionPath;

        public Installer()
        {
        }

        /// <summary>
        /// The context must exist before the script is read, because the reader and the created
        /// commands use it. The finally block runs on success and failure alike.
        /// </summary>
        public void ExecuteScript(InstallToolConfig config)
        {
            try
            {
                InitializeContext(config);
                InitializeFromInstallScript();

                string message = string.Format("Executing script {0}", _context.Config.InitialScriptPath);
                _context.Log(message, LogSeverity.Critical);

                _section.Start();
            }
            finally
            {
                // _context is still null if InitializeContext failed before creating it.
                if (_context != null)
                {
                    _context.Dispose();
                }

                // The numbered copy has a relative name, so it is deleted before the current
                // directory is restored, which makes it resolve to the folder it was written in.
                if (!string.IsNullOrEmpty(NumberedScriptFilename) && File.Exists(NumberedScriptFilename))
                {
                    File.Delete(NumberedScriptFilename);
                }

                Environment.CurrentDirectory = InitialDirectory;
                Environment.SetEnvironmentVariable("Path", InitialPath);

                // Removes the extracted scripts and the archive copy together with the folder.
                if (Directory.Exists(TempExecutionPath))
                {
                    Directory.Delete(TempExecutionPath, true);
                }
            }
        }

        /// <summary>
        /// These lookups use the context built by ExecuteScript; before that, _context is null.
        /// </summary>
        public string GetVariableValue(string varName)
        {
            return _context.VariableManager.GetVariableValue(varName);
        }

        public ICollection<string> GetVariableNames()
        {
            return _context.VariableManager.GetVariableNames();
        }

        public bool VariableExists(string name)
        {
            // A variable holding an empty string still counts as existing; only null means absent.
            return !(_context.VariableManager.GetVariableValue(name) == null);
        }

        private void InitializeContext(InstallToolConfig config)
        {
            // Capture the current path as the initial directory/path. This is done so the environment can be reset
            // when the program unwinds.
            InitialDirectory = Environment.CurrentDirectory;
            InitialPath = Environment.GetEnvironmentVariable("Path");

            if (config.ScriptElement == null)
            {
                // Made absolute, as the script path is, before the current directory moves.
                if (config.ArchivePath != null)
                {
                    config.ArchivePath = Path.GetFullPath(config.ArchivePath);
                }

                // A given script file takes precedence over the archive, which is then only made
                // absolute.
                if (!string.IsNullOrEmpty(config.InitialScriptPath))
                {
                    InstallUtility.ValidateFile(config.InitialScriptPath);
                    // Made absolute before the current directory moves to the script's folder.
                    config.InitialScriptPath = Path.GetFullPath(config.InitialScriptPath);
                    string scriptDirectory = Path.GetDirectoryName(config.InitialScriptPath);

                    if (!string.IsNullOrEmpty(scriptDirectory))
                    {
                        string archiveFilename = Path.GetFileName(config.ArchivePath);
                        // default active directory to directory of script.
                        Environment.CurrentDirectory = scriptDirectory;
                    }
                }
                else
                {
                    // extract the scripts into the temporary directory
                    // and place a copy of the archive there as well
                    config.InitialScriptPath = Path.Combine(TempExecutionPath, DefaultInitialScriptName);

                    // A copy of the archive is placed beside the extracted scripts, in the folder
                    // that becomes current.
                    ExtractScripts(config.ArchivePath, config.ArchivePassword);

                    string archiveFilename = Path.GetFileName(config.ArchivePath);
                    string archiveCopyPath = Path.Combine(TempExecutionPath, archiveFilename);
                    File.Copy(config.ArchivePath, archiveCopyPath);

                    Environment.CurrentDirectory = TempExecutionPath;
                }
            }

            if (config.ExecutionDirectory != null)
            {
                Environment.CurrentDirectory = config.ExecutionDirectory;
            }

            // Built after all the path fixes, so the context sees the absolute script and archive
            // paths.
            _context = new InstallToolContext(config);

            _section = new SectionCommand(_context);

            foreach (string name in config.InitialVariables.Keys)
            {
                // Names are lower-cased, so an initial variable Foo is stored as foo.
                _context.VariableManager.SetVariable(name.ToLower(), config.InitialVariables[name]);
            }
        }

        /// <summary>
        /// FlattenFoldersOnExtract drops any subfolders under Scripts\, so two entries with the
        /// same file name in different subfolders land on one path and one overwrites the other.
        /// </summary>
        private void ExtractScripts(string archivePath, string archivePassword)
        {
            using (ZipFile zipFile = new ZipFile(archivePath))
            {
                zipFile.FlattenFoldersOnExtract = true;
                zipFile.Password = archivePassword;
                zipFile.ExtractSelectedEntries("*.*", InternalScriptPath, TempExecutionPath, ExtractExistingFileAction.OverwriteSilently);
            }
        }

        /// <summary>
        /// Each element other than executionscript and section is turned into commands and appended
        /// to the root command as it is read, so only those before the matching section are kept.
        /// Reading stops at the first matching section. If none matches by the end of input, the
        /// method throws.
        /// </summary>
        private void InitializeFromInstallScript()
        {
            using (XmlReader reader = GetInstallerScriptReader())
            {
                // ReadOuterXml leaves the reader on the node after the element, which may be the
                // next element, so the reader only moves on by itself past other nodes.
                reader.Read();
                while (!reader.EOF)
                {
                    if (reader.NodeType != XmlNodeType.Element)
                    {
                        reader.Read();
                        continue;
                    }

                    switch (reader.Name.ToLower())
                    {
                        // Read steps into the element, so its children are then scanned as if they
                        // were top level.
                        case "executionscript":
                            //allow executionscript to be optional
                            reader.Read();
                            continue;
                        case "section":
                            // A section whose name does not match is dropped; ReadOuterXml has
                            // already moved the reader past it.
                            if (!TryParsePackage(reader.ReadOuterXml()))
                            {
                                continue;
                            }
                            return;
                    }

                    _section.Children.AddRange(ScriptCommandFactory.CreateChildScriptElements(reader.ReadOuterXml(), _context));
                }
            }

            throw new Exception(string.Format("Error initializing installer.  Section {0} not found", _context.Config.SectionName));
        }

        private const string NumberedScriptFilename = "LM_NumberedScriptFile.xml";

        private XmlReader GetInstallerScriptReader()
        {
            XmlReader returner = null;
            // An in-memory element is read as it is, without LM_ln attributes.
            if (_context.Config.ScriptElement != null)
            {
                returner = _context.Config.ScriptElement.CreateReader();
            }
            else
            {
                // The numbered copy goes to NumberedScriptFilename in the current directory, which
                // InitializeContext has already set.
                AddLineNumbersToScript();
                returner = XmlReader.Create(NumberedScriptFilename);
            }

            return returner;
        }

        private void AddLineNumbersToScript()
        {  
            int lineNumber = 1;

            //this regex is matching opening angle bracket, followed by non whitespace (the element name), followed by any character excluding the closing tag
            string healthyElementsRegex = @"<\s*\w+\s*[^>]*>";

            //hacky workaround to exclude parameter tags
            string parameterTagBeginRegex = @"<\s*parameters\s*[^>^/]*>";
            string parameterTagEndRegex = @"</\s*parameters\s*[^>]*>";

            string line = null;
            // True from an opening parameters line until its closing tag. The begin pattern
            // excludes /, so a self-closing <parameters/> never sets it and is numbered like any
            // other tag.
            bool parameterTagEncountered = false;

            using (StreamWriter sw = new StreamWriter(NumberedScriptFilename))
            {
                using (StreamReader sr = new StreamReader(_context.Config.InitialScriptPath))
                {
                    while ((line = sr.ReadLine()) != null)
                    {
                        if (Regex.IsMatch(line, healthyElementsRegex) && !line.Contains("LM_ln"))
                        {
                            // Workaround to exclude parameter tags.
                            if (Regex.IsMatch(line, parameterTagBeginRegex))
                            {
                                parameterTagEncountered = true;
                            }

                            if (!parameterTagEncountered)
                            {
                                string lineNumberAttrib = string.Format(" LM_ln=\"{0}\" ", lineNumber);
                                
                                // A self-closing tag gets the attribute just before />; any other
                                // tag gets it just before its first >.
                                int selfCloserIndex = line.IndexOf(@"/>");

                                if (selfCloserIndex != -1)
                                {
                                    line = line.Insert(selfCloserIndex, lineNumberAttrib);
                                }
                                else
                                {
                                    // Example: <a>text</a> splits into three parts and throws,
                                    // while <a x="1"> splits into two and is numbered.
                                    if (line.Split('>').Length > 2)
                                    {
                                        throw new Exception(string.Format("Error on line {0}.  Script parser disallows more than one '>' per line.", lineNumber));
                                    }

                                    int bracketIndex = line.IndexOf(">");
                                    line = line.Insert(bracketIndex, lineNumberAttrib);
                                }
                            }
                        }

                        // A closing parameters tag matches no opening-tag pattern above, so it
                        // is checked on every line.
                        if (Regex.IsMatch(line, parameterTagEndRegex))
                        {
                            parameterTagEncountered = false;
                        }

                        sw.WriteLine(line);
                        lineNumber++;
                    }
                }
            }
        }

  
        /// <summary>
        /// Returns true when some section element in xml has a name attribute equal to SectionName,
        /// ignoring case, for example name="Install" for the default install. In that case
        /// GetSubSection loads the section's parameters and children into the root command.
        /// </summary>
        private bool TryParsePackage(string xml)
        {
            bool returner = false;

            if (xml == string.Empty)
            {
                throw new ArgumentException("Argument is null", "xml");
            }

            using (MemoryStream xmlStream = new MemoryStream(Encoding.UTF8.GetBytes(xml)))
            {
                XmlReader reader = XmlReader.Create(xmlStream);
                while (reader.Read())
                {
                    //will get the subpackage and find its type
                    if (reader.NodeType != XmlNodeType.Element || reader.Name.ToLower() != "section")
                        continue;


                    // parse the section params
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name.ToLower())
                        {
                            case "name":
                                if (reader.Value.ToLower() != _context.Config.SectionName.ToLower())
                                    continue;

                                GetSubSection("section", xml, _section);
                                returner = true;
                                continue;
                            case "desc":
                                continue;
                            case "visible":
                                continue;
                            default:
                                continue;
                        }
                    }
                }
            }

            return returner;
        }

        /// <summary>
        /// Finds the first element named subsectionName and passes its outer XML to both AddParams
        /// and AddChildren. Only the element's name is lower-cased before the comparison, so
        /// subsectionName must be given in lower case.
        /// </summary>
        private void GetSubSection(string subsectionName, string xml, IScriptCommand iinstall)
        {
            if (xml == string.Empty)
            {
                return;
            }

            using (MemoryStream xmlStream = new MemoryStream(Encoding.UTF8.GetBytes(xml)))
            {
                XmlReader reader = XmlReader.Create(xmlStream);

                bool found = false;
                while (reader.Read())
                {
                    if (found)
                    {
                        break;
                    }

                    if (reader.NodeType == XmlNodeType.Element && reader.Name.ToLower() == subsectionName)
                    {
                        var childElements = reader.ReadOuterXml();
                        iinstall.AddParams(childElements);
                        iinstall.AddChildren(childElements);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Holds nothing; all cleanup is done in the finally block of ExecuteScript.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Created on first read under the user temp folder, named LM_ followed by the current tick
        /// count.
        /// </summary>
        private string TempExecutionPath
        {
            get
            {
                if (_tempExecutionPath == null)
                {
                    _tempExecutionPath = Path.Combine(Path.GetTempPath(), "LM_" + DateTime.Now.Ticks);
                    Directory.CreateDirectory(_tempExecutionPath);
                }
                return _tempExecutionPath;
            }
        }

        private string InitialDirectory { get; set; }
        private string InitialPath { get; set; }

        #region Rollback
        public void Rollback(string rollbackDir)
        {
            Rollback(rollbackDir, false, false);
        }

        /// <summary>
        /// rollback.xml is read from rollbackDir, but ExecutionDirectory keeps the caller's current
        /// directory, overriding the move to the script folder.
        /// </summary>
        public void Rollback(string rollbackDir, bool logEvents, bool includeLEMSSServerVariables)
        {
            InstallUtility.ValidateDirectory(rollbackDir);
            InstallToolConfig config = new InstallToolConfig();
            config.SectionName = "Rollback";
            config.ExecutionDirectory = Environment.CurrentDirectory;
            config.InitialScriptPath = Path.Combine(rollbackDir, "rollback.xml");
            config.IncludeLEMSSServerVariables = includeLEMSSServerVariables;
            config.IsCommandLoggingEnabled = logEvents;

            ExecuteScript(config);
        }
        #endregion
    }
}

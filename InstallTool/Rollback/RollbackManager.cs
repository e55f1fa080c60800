namespace Fendelor.InstallManager.InstallTool.Rollback
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Xml;
    using System.Xml.Linq;

    /// <summary>
    /// Until Dispose runs, the file holds a bare list of actions. Dispose must be called to turn it
    /// into the reversed rollback script.
    /// </summary>
    public class RollbackManager : IDisposable
    {
        internal const string RollbackFilename = "rollback.xml";
        const string RollbackNodeName = "rollbacknode";
        private bool _keepRollback;

        /// <summary>
        /// The RollbackManager collects and stores information on how to undo any changes made by InstallTool
        /// for a particular installation.
        /// </summary>
        /// <param name="rollbackDirectory">The folder where rollback information should be saved.  Passing
        /// null for this parameter disables rollback for the current action.</param>
        public RollbackManager(string rollbackDirectory)
        {
            FileOps = new FileRollbackHelper(this);
            DirectoryOps = new DirectoryRollbackHelper(this);
            RegistryOps = new RegistryRollbackHelper(this);
            ServiceOps = new ServiceRollbackHelper(this);
            XmlEditOps = new XmlEditRollbackHelper(this);
            EventLogOps = new EventLogRollbackHelper(this);
            ProcessOps = new ProcessRollbackHelper(this);

            // A null or empty directory disables recording. The helpers still exist so callers can
            // use them unconditionally, and CanWrite stays false.
            _keepRollback = !string.IsNullOrEmpty(rollbackDirectory);

            if (_keepRollback)
            {
                Activated = true;

                RollbackDirectory = rollbackDirectory;

                if (!Directory.Exists(RollbackDirectory)) Directory.CreateDirectory(RollbackDirectory);

                XmlWriterSettings settings = new XmlWriterSettings();
                // Auto conformance lets the writer accept whatever elements the helpers emit under
                // the single root.
                settings.ConformanceLevel = ConformanceLevel.Auto;
                settings.Indent = true;

                // XmlWriter.Create overwrites any existing rollback.xml in the directory.
                RollbackWriter = XmlWriter.Create(Path.Combine(rollbackDirectory, RollbackFilename), settings);
                RollbackWriter.WriteStartElement(RollbackNodeName);
            }
        }

        public string RollbackDirectory { get; set; }
        /// <summary>
        /// Recording needs both Activated and a rollback directory, so setting Activated to false
        /// pauses recording.
        /// </summary>
        public bool Activated { get; set; }
        public XmlWriter RollbackWriter { get; private set; }
        public FileRollbackHelper FileOps { get; private set; }
        public DirectoryRollbackHelper DirectoryOps { get; private set; }
        public RegistryRollbackHelper RegistryOps { get; private set; }
        public ServiceRollbackHelper ServiceOps { get; private set; }
        public XmlEditRollbackHelper XmlEditOps { get; private set; }
        public EventLogRollbackHelper EventLogOps { get; private set; }
        public ProcessRollbackHelper ProcessOps { get; private set; }

        public RollbackInstance AddCustomCommands(string xml)
        {
            RollbackInstance result = new RollbackInstance();

            var nodes = new System.Collections.Generic.List<XNode>();

            // The XML is parsed eagerly, so malformed input throws here rather than when rollback
            // is written.
            // The inner XML of customrollback may hold several elements, so it is read as a
            // fragment; ReadFrom leaves the reader on the node after the one it read.
            using (XmlReader reader = XmlReader.Create(new StringReader(xml), new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment }))
            {
                reader.MoveToContent();
                while (!reader.EOF)
                {
                    if (reader.NodeType == XmlNodeType.Element)
                        nodes.Add(XNode.ReadFrom(reader));
                    else
                        reader.Read();
                }
            }

            foreach (var node in nodes)
            {
                // Since C# 5 each foreach iteration captures its own node, so each command writes
                // its own element. Without a rollback folder nothing is recorded.
                if (CanWrite) result.Commands.Add(() => node.WriteTo(RollbackWriter));
            }

            return result;
        }

        public void Dispose()
        {
            /* Rollback items are stored in an XML document structured like so:
             * 
             * <rollbacknode>
             * <action1/>
             * <action2/>
             * ...
             * </rollbacknode>
             * 
             * We need to add </rollbacknode> prior to flushing, generate a script header, and then reverse the action nodes.
             * 
             * The output file is in this format:
             * 
             * <executionScript interpreterVersion="1.0.0.0">
             * <section name="Rollback">
             * <action2/>
             * <action1/>
             * </section>
             * </executionScript>
             * 
             * Since we need to reverse the nodes, we have to use LINQ instead of just XMLTextWriter (which
             * only works in a single direction).
            */
            if (RollbackWriter != null)
            {
                // The root must be closed and the writer released before the same file can be
                // reloaded.
                RollbackWriter.WriteEndElement();
                RollbackWriter.Close();

                string filePath = Path.Combine(RollbackDirectory, RollbackFilename);

                XDocument rollbackdoc;

                using (StreamReader reader = new StreamReader(filePath))
                {
                    XDocument temp = XDocument.Load(reader);

                    XElement section = new XElement("section", new XAttribute("name", "Rollback"));

                    rollbackdoc = new XDocument(
                        new XElement("executionScript",
                            new XAttribute("interpreterVersion", "1.0.0.0"),
                            section));

                    // Reversing the elements makes the last recorded change the first one undone.
                    section.Add(temp.Element(RollbackNodeName).Elements().Reverse());
                }

                // The reordered script replaces the raw list at the same path.
                rollbackdoc.Save(filePath);
            }
        }

        public bool CanWrite
        {
            get
            {
                return _keepRollback && Activated;
            }
        }
    }
}

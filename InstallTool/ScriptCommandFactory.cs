/*
 * Builds command objects for a piece of script XML. Installer.InitializeFromInstallScript passes
 * the outer XML of each element that comes before the chosen section, then appends the returned
 * list to the main section's children. A fragment reader walks the top-level elements in document
 * order. It hands each element's complete outer XML to the matching command constructor and gives
 * every command the same InstallToolContext. Group commands are also recorded in the context's
 * GroupDictionary as they are built, so that dictionary is filled during parsing, before the
 * section starts.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using Fendelor.InstallManager.InstallTool.ScriptCommands;

namespace Fendelor.InstallManager.InstallTool
{
    /// <summary>
    /// Turns a fragment of script XML into one command per element, keyed by lower-cased element
    /// name; unknown names become GenericCommand.
    /// </summary>
    static class ScriptCommandFactory
    {
        /// <summary>
        /// Each command receives its element's whole outer XML, children included, so how nested
        /// content is handled depends on that command's own constructor.
        /// </summary>
        public static List<IScriptCommand> CreateChildScriptElements(string xml, InstallToolContext context)
        {
            List<IScriptCommand> elements = new List<IScriptCommand>();
            string currentname = string.Empty;

            // Null is rejected while an empty string yields an empty list.
            if (xml == null)
            {
                throw new ArgumentException("XML cannot be null");
            }

            if (xml != string.Empty)
            {
                using (MemoryStream xmlStream = new MemoryStream(Encoding.UTF8.GetBytes(xml)))
                {
                    // Fragment conformance lets the string hold several sibling elements, or text,
                    // without a single root; at the default Document level a second top-level
                    // element would make the reader throw.
                    XmlReader reader = XmlReader.Create(xmlStream, new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment });
                    // Moves onto the first node so the checks below see real content instead of
                    // the reader's initial empty state.
                    reader.Read();
                    while (!reader.EOF)
                    {
                        // ReadOuterXml consumes the whole element and leaves the reader on the
                        // node after it, so only top-level elements of the fragment reach the switch.
                        if (!reader.IsStartElement() && !reader.IsEmptyElement)
                        {
                            reader.Read();
                            continue;
                        }

                        IScriptCommand command = null;
                        // The name is captured before the branch's ReadOuterXml moves the reader
                        // past the element, so it names the element being built; lower-casing lets
                        // <File> and <FILE> both match "file".
                        currentname = reader.Name.ToLower();

                        // Each branch calls ReadOuterXml exactly once, and that call is what moves
                        // the reader past a start element; a branch without it would loop forever
                        // on the same element.
                        switch (currentname)
                        {
                            case "customrollback":
                                command = new CustomRollbackCommand(reader.ReadOuterXml(), context);
                                break;
                            case "database":
                                command = new DatabaseCommand(reader.ReadOuterXml(), context);
                                break;
                            case "directory":
                                command = new DirectoryCommand(reader.ReadOuterXml(), context);
                                break;
                            case "error":
                                command = new ErrorCommand(reader.ReadOuterXml(), context);
                                break;
                            case "event":
                                command = new EventCommand(reader.ReadOuterXml(), context);
                                break;
                            case "eventlog":
                                command = new EventLogCommand(reader.ReadOuterXml(), context);
                                break;
                            case "foreach":
                                command = new ForEachCommand(reader.ReadOuterXml(), context);
                                break;
                            case "file":
                                command = new FileCommand(reader.ReadOuterXml(), context);
                                break;
                            case "group":
                                // The command is built before registration because its Name comes
                                // from the parsed element.
                                GroupCommand groupCmd = new GroupCommand(reader.ReadOuterXml(), context);
                                // Dictionary.Add throws on a duplicate group name, so two groups
                                // with the same name stop parsing.
                                context.GroupDictionary.Add(groupCmd.Name, groupCmd);
                                // The same instance is both registered by name and returned in the
                                // list, so changes made to it while running are visible through
                                // the dictionary too.
                                command = groupCmd;
                                break;
                            case "if":
                                command = new IfCommand(reader.ReadOuterXml(), context);
                                break;
                            case "iis":
                                command = new IISCommand(reader.ReadOuterXml(), context);
                                break;
                            case "include":
                                command = new IncludeCommand(reader.ReadOuterXml(), context);
                                break;
                            case "parameters":
                                command = new ParametersCommand(reader.ReadOuterXml(), context);
                                break;                                
                            case "process":
                                command = new ProcessCommand(reader.ReadOuterXml(), context);
                                break;
                            case "registry":
                                command = new RegistryCommand(reader.ReadOuterXml(), context);
                                break;
                            case "service":
                                command = new ServiceCommand(reader.ReadOuterXml(), context);
                                break;
                            case "settings":
                                command = new SettingsCommand(reader.ReadOuterXml(), context);
                                break;
                            case "textedit":
                                command = new TextEditCommand(reader.ReadOuterXml(), context);
                                break;
                            case "var":
                                command = new Var(reader.ReadOuterXml(), context);
                                break;
                            case "while":
                                command = new WhileCommand(reader.ReadOuterXml(), context);
                                break;
                            case "xmledit":
                                command = new XMLEdit(reader.ReadOuterXml(), context);
                                break;
                            case "zip":
                                command = new ZipCommand(reader.ReadOuterXml(), context);
                                break;
                            default:
                                command = new GenericCommand(reader.ReadOuterXml(), context);
                                break;
                        }

                        // Every branch assigns command, so no null enters the list and each
                        // top-level element adds exactly one entry.
                        elements.Add(command);
                    }
                }
            }
            // For empty input this list has no entries, so the caller's AddRange adds nothing.
            return elements;
        }
    }
}

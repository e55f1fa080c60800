/*
 * Edits an XML file in place for an install script: it adds parameter nodes at XPath matches,
 * deletes matched nodes, or sets or removes an attribute on matched elements. Each operation loads
 * the file, changes the in-memory tree and saves once at the end. When the XPath matches nothing,
 * it reports an error and leaves the file unsaved. Node edits use XmlDocument and register undo
 * steps through Context.Rollback.XmlEditOps, while attribute edits use XDocument and
 * Context.Rollback.FileOps.
 */
using System;
using System.Collections.Generic;
using Fendelor.InstallManager.InstallTool.Utility;
using Fendelor.InstallManager.InstallTool.Rollback;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using System.IO;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class XMLEdit : ParameterizedScriptCommand
    {
        /// <summary>
        /// Lists the three insert positions; only Into supports merging.
        /// </summary>
        enum InsertType { Into, Before, After };

        private string Filename
        {
            get
            {
                return GetParam("filename");
            }
        }

        private string AttributeName
        {
            get
            {
                return GetParam("attributename");
            }
        } // AttributeName...

        private string AttributeValue
        {
            get
            {
                return GetParam("attributevalue");
            }
        } // AttributeValue...

        /// <summary>
        /// The insert parameter is read case-insensitively and again on each access. An empty value
        /// means Into, and any other unknown text throws.
        /// </summary>
        private InsertType Insert
        {
            get
            {
                string insertType = GetParam("insert").ToLower();
                switch (insertType)
                {
                    case "into":
                    case "":
                        return InsertType.Into;
                    case "before":
                        return InsertType.Before;
                    case "after":
                        return InsertType.After;
                    default:
                        throw new Exception(ErrorString("Unknown insert type " + insertType));
                }

            }
        } // Insert...


        private string XPath
        {
            get
            {
                return GetParam("xpath");
            }
        }

        /// <summary>
        /// Intializes the XMLEdit Command
        /// </summary>
        /// <param name="xml">XML Command Element</param>
        /// <param name="context">Install Context</param>
        public XMLEdit(string xml, InstallToolContext context)
            :base(context)
        {
            _installtype = eInstallType.XmlEdit;
            ParseXML(xml);
        }

        public override void Start()
        {
            // Action is matched case-insensitively, and anything else goes to InvalidAction;
            // base.Start() runs after the chosen action.
            switch (Action.ToLower())
            {
                case "add":
                    Add();
                    break;
                case "delete":
                    Delete();
                    break;
                case "setattribute":
                    SetAttribute();
                    break;
                case "delattribute":
                    DelAttribute();
                    break;
                default:
                    InvalidAction();
                    break;
            } // switch...
            base.Start();
        } // Start...

        /// <summary>
        /// An empty merge value means false. Other text goes to bool.Parse, so "True" works but
        /// "yes" throws.
        /// </summary>
        private bool MergeNodes
        {
            get
            {
                string val = GetParam("merge");

                if (String.IsNullOrEmpty(val))
                    val = "false";

                return bool.Parse(val);
            } // get...
        } // MergeNodes...

        private void Add()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);
            InstallUtility.ValidateParameter(XPath, "xpath", LineNumber);
            
            XmlDocument target = new XmlDocument();
            // XmlDocument.Load without PreserveWhitespace drops insignificant whitespace, so the
            // saved file may be reformatted.
            target.Load(Filename);  

            XmlNodeList targetList = target.SelectNodes(XPath);

            XmlDocument parameters = GetParametersDocument();
            // The nodes to add are the children of the parameters document's first node, not that
            // node itself.
            XmlNodeList parameterNodes = parameters.ChildNodes[0].ChildNodes;
            
            if (targetList.Count == 0)
            {
                ReportError("No nodes were found");
            }
            else
            {
                foreach (XmlNode node in targetList)
                {
                    XmlNode parent = node.ParentNode;
                    if (Insert == InsertType.After)
                    {
                        // Walking the parameters backwards keeps their order. For A, B, C, each
                        // goes directly after the target, giving target, A, B, C.
                        for (int i = parameterNodes.Count - 1; i >= 0; i--)
                        {
                            XmlNode newNode = target.ImportNode(parameterNodes[i], true);
                            parent.InsertAfter(newNode, node);
                            // The removal step is recorded right after each insert, while the new
                            // node's path is known.
                            Context.Rollback.XmlEditOps.RemoveXmlNodeOnRollback(Filename, newNode).Commit();
                        }
                    }
                    else
                    {
                        // Before keeps the order without reversing, since each node goes just
                        // ahead of the target: A, B, C, target.
                        foreach (XmlNode newNode in parameterNodes)
                        {
                            XmlNode importedNode = target.ImportNode(newNode, true);

                            switch (Insert)
                            {
                                case InsertType.Before:
                                    parent.InsertBefore(importedNode, node);
                                    RollbackInstance instance = Context.Rollback.XmlEditOps.RemoveXmlNodeOnRollback(Filename, importedNode);
                                    instance.Commit();
                                    break;
                                case InsertType.Into:
                                    // Merge reuses matching existing children instead of appending
                                    // duplicates, and records its own rollback steps.
                                    if (MergeNodes)
                                    {
                                        // Merge never appends importedNode itself, only deep
                                        // copies of it or of its parts.
                                        Merge(node, importedNode);
                                    }
                                    else
                                    {
                                        // With merge off, each node becomes the target's last
                                        // child.
                                        node.AppendChild(importedNode);
                                        Context.Rollback.XmlEditOps.RemoveXmlNodeOnRollback(Filename, importedNode).Commit();
                                    }
                                    break;
                            }
                        }
                    }
                }

                // The file is saved only after every target is processed, so an exception part-way
                // leaves the file on disk unchanged.
                target.Save(Filename);
            }
            
        } // Add...

        /// <summary>
        /// Recursively merges nodeToInsert into parent's children. The first child with the same
        /// name whose attributes include every attribute of nodeToInsert, with equal values, is the
        /// match, and nodeToInsert's children are merged into it. With no match, a deep copy is
        /// appended and its removal recorded. For &lt;add key="a"/&gt; under a parent holding
        /// &lt;add key="a" x="1"/&gt;, the existing node matches and nothing is added, while
        /// &lt;add key="b"/&gt; is appended.
        /// </summary>
        private void Merge(XmlNode parent, XmlNode nodeToInsert)
        {
            bool match = false;
            XmlNode matchedSibling = null;
            foreach (XmlNode sibling in parent.ChildNodes)
            {
                if (sibling.Name == nodeToInsert.Name)
                {
                    // Text nodes all share the name #text and carry no attributes, so any existing
                    // text child matches and inserted text is not added.
                    match = true;
                    // The sibling may have extra attributes; only the inserted node's attributes
                    // must match it. A text node has none.
                    if (nodeToInsert.Attributes != null)
                    {
                        foreach (XmlAttribute attribute in nodeToInsert.Attributes)
                        {
                            XmlAttribute attr = sibling.Attributes[attribute.Name];
                            if (attr == null || attr.Value != attribute.Value)
                            {
                                match = false;
                                break;
                            }
                        }
                    }

                    if (match)
                    {
                        matchedSibling = sibling;
                        break;
                    }
                }
            } // foreach...

            if (!match)
            {
                XmlNode newNode = nodeToInsert.CloneNode(true);
                parent.AppendChild(newNode);
                Context.Rollback.XmlEditOps.RemoveXmlNodeOnRollback(Filename, newNode).Commit();
            }
            else
            {
                // The count is read once. nodeToInsert's own children are not changed by the
                // recursion, which only appends copies under matchedSibling.
                int childNodesCount = nodeToInsert.ChildNodes.Count;
                for (int i = 0; i < childNodesCount; i++)
                {
                    XmlNode childNode = nodeToInsert.ChildNodes[i];
                    Merge(matchedSibling, childNode);
                }
            } // else...
        } // Merge...

        private void Delete()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);
            InstallUtility.ValidateParameter(XPath, "xpath", LineNumber);

            XmlDocument doc = new XmlDocument();
            doc.Load(Filename); 

            XmlNodeList nodes = doc.SelectNodes(XPath);

            if (nodes.Count != 0)
            {
                foreach (XmlNode node in nodes)
                {
                    XmlNode parentNode = node.ParentNode;
                    // A match without a parent node is skipped.
                    if (parentNode != null)
                    {
                        // The rollback step is built before removal so it can capture the node's
                        // markup and neighbours. It is committed after removal, when the reference
                        // node's path reflects the tree without the removed node.
                        RollbackInstance instance = Context.Rollback.XmlEditOps.AddXmlNodeOnRollback(Filename, node);

                        parentNode.RemoveChild(node);
                        instance.Commit();

                    }
                }
                doc.Save(Filename);
            }
            else
            {
                // Unlike Add, the error for an empty match includes the XPath.
                ReportError("Can't delete node at xpath " + XPath);
            }
        } // Delete...

        private void SetAttribute()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);
            InstallUtility.ValidateParameter(XPath, "xpath", LineNumber);
            InstallUtility.ValidateParameter(AttributeName, "attributename", LineNumber);
            InstallUtility.ValidateParameter(AttributeValue, "attributevalue", LineNumber);

            XDocument doc = XDocument.Load(Filename);

            IEnumerable<XElement> nodes = doc.XPathSelectElements(this.XPath);

            // Rollback steps are collected, not committed, until the file is saved, so a failing
            // save commits none of them.
            List<RollbackInstance> instanceList = new List<RollbackInstance>();

            bool found = false;

            foreach (XElement node in nodes)
            {
                found = true;

                XAttribute attribute = node.Attribute(AttributeName);
                // Check existence of the attribute
                if( attribute != null )
                {
                    // Rollback to the old value, on this node alone
                    instanceList.Add(Context.Rollback.FileOps.SetAttributeOnRollback(Filename, XmlUtility.GetXPathToNode(node), AttributeName, attribute.Value));
                    // Set the new value
                    attribute.SetValue(AttributeValue);
                }
                else
                {
                    // New attribute we need to set up rollback to remove the attribute
                    instanceList.Add(Context.Rollback.FileOps.DelAttributeOnRollback(Filename, XmlUtility.GetXPathToNode(node), AttributeName));
                    node.Add(new XAttribute(AttributeName, AttributeValue));
                }

            }

            if (!found)
                ReportError("No nodes were found");
            else
            {
                // Make sure file is not marked readonly.
                FileInfo finfo = new FileInfo(Filename);
                // The read-only flag is cleared so Save can overwrite the file, and it stays
                // cleared after the command.
                finfo.IsReadOnly = false;

                // XDocument.Save rewrites the whole file, so whitespace may differ from what was
                // loaded.
                doc.Save(Filename);

                // Instead of saving after every attribute, I only do it at the end of the operation, which should give
                //  me less disk access. May be a problem if operations take place in an order that 
                //  does not reflect the order in the document and subsequent attributes do not match the expectations of the user.
                foreach (RollbackInstance instance in instanceList)
                    instance.Commit();
            } // else...
        } // SetAttribute...

        private void DelAttribute()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);
            InstallUtility.ValidateParameter(XPath, "xpath", LineNumber);
            InstallUtility.ValidateParameter(AttributeName, "attributename", LineNumber);

            XDocument doc = XDocument.Load(Filename);

            IEnumerable<XElement> nodes = doc.XPathSelectElements(this.XPath);

            List<RollbackInstance> instanceList = new List<RollbackInstance>();


            bool found = false;

            foreach (XElement node in nodes)
            {
                found = true;

                // Elements without the attribute add no rollback step but still count as found, so
                // the file is saved even when nothing changed.
                XAttribute attribute = node.Attribute(AttributeName);
                // Check existence of the attribute
                if (attribute != null)
                {
                    // Rollback to the old value, on this node alone
                    instanceList.Add(Context.Rollback.FileOps.SetAttributeOnRollback(Filename, XmlUtility.GetXPathToNode(node), AttributeName, attribute.Value));
                    // Remove the attribute
                    attribute.Remove();
                }
            }

            if (!found)
                ReportError("No nodes were found");
            else
            {
                // Make sure file is not marked readonly.
                FileInfo finfo = new FileInfo(Filename);
                finfo.IsReadOnly = false;

                doc.Save(Filename);

                // Instead of saving after every attribute, I only do it at the end of the operation, which should give
                //  me less disk access. May be a problem if operations take place in an order that 
                //  does not reflect the order in the document and subsequent attributes do not match the expectations of the user.
                foreach (RollbackInstance instance in instanceList)
                    instance.Commit();
            } // else...
        } // DelAttribute...
    } // XMLEdit...
} // namespace...

/*
 * Records, as deferred commands on a RollbackInstance, how to undo an XML node insertion or
 * removal in a file. Each method returns an instance with no commands when CanWrite is false.
 * Otherwise it adds one delegate that, when run, writes an XmlEditElementFactory element to
 * RollbackWriter. The caller must build the instance while the node is still in place and commit
 * it after its own edit.
 */
using System.Xml;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
    public class XmlEditRollbackHelper : CommandRollbackHelper
    {
        public XmlEditRollbackHelper(RollbackManager manager)
            :base(manager)
        {
        }

        public RollbackInstance RemoveXmlNodeOnRollback(string filename, XmlNode node)
        {
            RollbackInstance instance = new RollbackInstance();
            if (CanWrite)
            {
                string xpath;

                // The path is taken now, while the freshly inserted node sits in the document, so
                // the delete command later targets that exact position.
                xpath = Utility.XmlUtility.GetXPathToNode(node);

                instance.Commands.Add(delegate()
                {
                    ElementFactories.XmlEditElementFactory.DeleteNode(filename, xpath).WriteTo(RollbackWriter);
                });
            }
            return instance;
        }

        internal RollbackInstance AddXmlNodeOnRollback(string filename, XmlNode node)
        {
            RollbackInstance instance = new RollbackInstance();

            if (CanWrite)
            {
                XmlNode parentNode;
                ElementFactories.XmlEditElementFactory.InsertType insertType;

                parentNode = node.ParentNode;
                // An only child has no sibling to anchor to, so it is put back Into the parent.
                if (parentNode.ChildNodes.Count == 1)
                {
                    insertType = ElementFactories.XmlEditElementFactory.InsertType.Into;
                }
                else
                {
                    int nodeIndex = -1;
                    for (int i = 0; i < parentNode.ChildNodes.Count; i++)
                    {
                        if (parentNode.ChildNodes[i] == node)
                        {
                            nodeIndex = i;
                            break;
                        }
                    }

                    // The first child is restored Before its sibling and any other node After its
                    // sibling.
                    if (nodeIndex == 0)
                    {
                        insertType = ElementFactories.XmlEditElementFactory.InsertType.Before;
                    }
                    else
                    {
                        insertType = ElementFactories.XmlEditElementFactory.InsertType.After;
                    }
                }

                string outerXml;

                // The node is put back into its parent, before its next sibling or after its
                // previous one; that node's path is taken at commit, once the node is removed.
                XmlNode reference = insertType == ElementFactories.XmlEditElementFactory.InsertType.Before ? node.NextSibling
                    : insertType == ElementFactories.XmlEditElementFactory.InsertType.After ? node.PreviousSibling : parentNode;
                // Capturing the markup before removal keeps the node's attributes and children for
                // reinsertion.
                outerXml = node.OuterXml;

                // Example: removing b from children a, b, c gives After with a as the reference,
                // and a's path is read only when the command runs, after b is gone.
                instance.Commands.Add(delegate() 
                    {
                        string xpath = Utility.XmlUtility.GetXPathToNode(reference);
                        ElementFactories.XmlEditElementFactory.AddNode(filename, insertType, outerXml, xpath).WriteTo(RollbackWriter);
                    });
            }
            return instance;
        }
    }


}

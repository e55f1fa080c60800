/*
 * Base for script commands whose data comes either from an external parameters file or from a
 * single inline parameters child element. GetParametersValue picks the source, reads the text and
 * applies variable substitution. GetParametersDocument wraps that text in a <parameters> root
 * element, in a namespace if one is given, and loads it as XML.
 */
using System;
using System.IO;
using System.Xml;

using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    #region Base script commands for data driven commands

    public abstract class ParameterizedScriptCommand : ScriptCommandBase
    {
        protected ParameterizedScriptCommand(InstallToolContext context) : base(context)
        {
        }

        /// <summary>
        /// Grab the sql string from either the parameters file or the inline parameters element
        /// </summary>
        /// <returns>sql string</returns>
        protected string GetParametersValue()
        {
            string sql = null;

            // A non-empty parametersfile parameter takes priority over any inline child.
            if (ParametersFilename != string.Empty)
            {
                InstallUtility.ValidateFile(ParametersFilename, LineNumber);
                sql = File.ReadAllText(ParametersFilename);
            }
            else if ((_children.Count == 1) && (_children[0].InstallType == eInstallType.Parameters))
            {
                ParametersCommand parametersCommand = (ParametersCommand)_children[0];
                sql = parametersCommand.Tag;
            }
            else
            {
                throw new Exception(ErrorString(string.Format("{0} element must only have a single parameters child element.", InstallType.ToString())));
            }
		    // Variables are substituted before the text is returned, so substituted values become
		    // part of any XML built from it.
		    return ReplaceVariableValues(sql);
        }

        protected XmlDocument GetParametersDocument()
        {
            XmlDocument doc = new XmlDocument();
            // wrap the parameters value in the proper root node
            XmlReaderSettings settings = new XmlReaderSettings();
            // Fragment conformance lets the reader accept the wrapped text without needing a full
            // document.
            settings.ConformanceLevel = ConformanceLevel.Fragment;
            string xmlFragment;
            if (Namespace == string.Empty)
            {
                // The wrapper gives the content a single root, so "<a/><b/>" becomes
                // "<parameters><a/><b/></parameters>".
                xmlFragment = string.Format("<parameters>{0}</parameters>", GetParametersValue());
            }
            else
            {
                // With namespace "urn:x" the root becomes "<parameters xmlns='urn:x'>", which
                // places the unprefixed child elements in that namespace too.
                xmlFragment = string.Format("<parameters xmlns='{0}'>{1}</parameters>", Namespace, GetParametersValue());
            } 
            using (XmlReader reader = XmlReader.Create(new StringReader(xmlFragment), settings))
            {
                doc.Load(reader);
            }

            return doc;
        }

        #region Data Values

        protected string ParametersFilename
        {
            get { return GetParam("parametersfile"); }
        }

        protected string Namespace
        {
            get { return GetParam("namespace"); }
        }

        #endregion
    }

    #endregion
}

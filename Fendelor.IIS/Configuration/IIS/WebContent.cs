using System.Xml.Serialization;

namespace Fendelor.Configuration.IIS {
    /// <summary>
    /// Content served by IIS (site, virtual directory, directory or file) and its authentication.
    /// </summary>
    public class WebContent : WebBase {

        /// <summary>
        /// The site name for a web site, the application name for a virtual directory, and the
        /// path relative to the parent for a directory or file.
        /// </summary>
        [XmlAttribute]
        public string Path { get; set; }

        /// <summary>
        /// True leaves authentication as the parent has it.
        /// </summary>
        [XmlAttribute]
        public bool InheritedAuth { get; set; }

        [XmlAttribute]
        public bool AnonymousAuth { get; set; }

        [XmlAttribute]
        public string AnonymousAuthUserName { get; set; }

        [XmlAttribute]
        public string AnonymousAuthPassword { get; set; }

        [XmlAttribute]
        public bool BasicAuth { get; set; }

        [XmlAttribute]
        public bool WindowsAuth { get; set; }
    }
}

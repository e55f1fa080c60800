using System.Xml.Serialization;

namespace Fendelor.Configuration.IIS {
    /// <summary>
    /// ISAPI extension.
    /// </summary>
    public class WebIsapiExtension : WebBase {

        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        /// <value>The description.</value>
        [XmlAttribute]
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the name of the file.
        /// </summary>
        /// <value>The name of the file.</value>
        [XmlAttribute]
        public string Path { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [allowed].
        /// </summary>
        /// <value><c>true</c> if [allowed]; otherwise, <c>false</c>.</value>
        [XmlAttribute]
        public bool Allowed { get; set; }

    }

}

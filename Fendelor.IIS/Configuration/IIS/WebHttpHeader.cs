using System.Xml.Serialization;

namespace Fendelor.Configuration.IIS {
    /// <summary>
    /// HTTP header.
    /// </summary>
    public class WebHttpHeader : WebBase {

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        [XmlAttribute]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the value.
        /// </summary>
        /// <value>The value.</value>
        [XmlAttribute]
        public string Value { get; set; }
    }
}

using System.Xml.Serialization;

namespace Fendelor.Configuration.IIS {
    /// <summary>
    /// What every configured IIS item has: the IIS version it applies to and whether removal keeps it.
    /// </summary>
    public class WebBase {

        /// <summary>
        /// 0 applies to every IIS version; otherwise the major version (6 or 7) it applies to.
        /// </summary>
        [XmlAttribute]
        public int Version { get; set; }

        /// <summary>
        /// True keeps the item when the configuration is removed.
        /// </summary>
        [XmlAttribute]
        public bool LeaveOnRemoval { get; set; }
    }
}

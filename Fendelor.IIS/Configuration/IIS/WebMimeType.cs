using System.Xml.Serialization;

namespace Fendelor.Configuration.IIS
{
	/// <summary>
	/// Represents a mime type that is to be added to a WebDirectory
	/// </summary>
	public class WebMimeType : WebBase
	{
		#region Constructors
		/// <summary>
		/// Constructor
		/// </summary>
		public WebMimeType()
		{
		}
		#endregion
		#region Properties
		/// <summary>
		/// Extension of the MIME type. -or- || Identifies the MIME types to be removed. (can specify mulitple with comma separation) ||
		/// </summary>
		[System.Xml.Serialization.XmlAttribute]
		public string Extension { get; set; }
		/// <summary>
		/// The type of content that the HTTP protocol returns for the extension of a requested resource URI.
		/// </summary>
		[System.Xml.Serialization.XmlAttribute]
		public string ContentType { get; set; }
		#endregion
	}
}

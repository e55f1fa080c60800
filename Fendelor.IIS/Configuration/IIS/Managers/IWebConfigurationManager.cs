using System;
using System.Collections.ObjectModel;

namespace Fendelor.Configuration.IIS.Managers {

    /// <summary>
    /// IIS configuration manager.
    /// </summary>
    internal interface IWebConfigurationManager {

        /// <summary>
        /// Starts the web site.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        ///  <returns>true indicating the website is running</returns>
        bool StartWebSite(WebSite webSite);

        /// <summary>
        /// Stops the web sites on same port.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        void StopWebSitesOnSamePort(WebSite webSite);

        /// <summary>
        /// Sets the web site.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        void SetWebSite(WebSite webSite);

        /// <summary>
        /// Sets the default documents.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        /// <param name="documents">The documents.</param>
        void SetDefaultDocuments(WebVirtualDirectory parent, WebDirectory directory, Collection<WebDefaultDocument> documents);

        /// <summary>
        /// Sets the HTTP header.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        /// <param name="httpHeader">The HTTP header.</param>
        void SetHttpHeader(WebVirtualDirectory parent, WebDirectory directory, WebHttpHeader httpHeader);

        /// <summary>
        /// Sets the error page.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        /// <param name="errorPage">The error page.</param>
        void SetErrorPage(WebVirtualDirectory parent, WebDirectory directory, WebErrorPage errorPage);

        /// <summary>
        /// Sets the mime type.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        /// <param name="mimeType">Type of the MIME.</param>
        void SetMimeType(WebVirtualDirectory parent, WebDirectory directory, WebMimeType mimeType);

        /// <summary>
        /// Sets the auth.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        void SetAuth(WebVirtualDirectory parent, WebContent directory);

        /// <summary>
        /// Sets the content expiration.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        void SetContentExpiration(WebVirtualDirectory parent, WebDirectory directory);

        /// <summary>
        /// Sets the allow execution.
        /// </summary>
        /// <param name="parent">The parent.</param>
        /// <param name="directory">The directory.</param>
        void SetAllowExecution(WebVirtualDirectory parent, WebDirectory directory);

        /// <summary>
        /// Sets the isapi extension.
        /// </summary>
        /// <param name="isapiExtension">The isapi extension.</param>
        void SetIsapiExtension(WebIsapiExtension isapiExtension);

        /// <summary>
        /// Sets the virtual directory.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        /// <param name="directory">The web virtual directory.</param>
        void SetVirtualDirectory(WebSite webSite, WebVirtualDirectory directory);

        /// <summary>
        /// Sets the application pool.
        /// </summary>
        /// <param name="appPool">The app pool.</param>
        void SetApplicationPool(WebApplicationPool appPool);

        /// <summary>
        /// Sets the HTTP compression.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        void SetHttpCompression(WebSite webSite);

        /// <summary>
        /// Removes the web site.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        void RemoveWebSite(WebSite webSite);

        /// <summary>
        /// Removes the application pool.
        /// </summary>
        /// <param name="appPool">The app pool.</param>
        void RemoveApplicationPool(WebApplicationPool appPool);

        /// <summary>
        /// Removes the isapi extension.
        /// </summary>
        /// <param name="isapiExtension">The isapi extension.</param>
        void RemoveIsapiExtension(WebIsapiExtension isapiExtension);

        /// <summary>
        /// Sets the virtual directory path.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        /// <param name="directory">The directory.</param>
        /// <returns></returns>
        bool SetVirtualDirectoryPath(WebSite webSite, WebVirtualDirectory directory);

        /// <summary>
        /// Sets the cert.
        /// </summary>
        /// <param name="webSite">The web site.</param>
        /// <param name="hash">The hash.</param>
        void SetCert(WebSite webSite, string hash);

    }

}

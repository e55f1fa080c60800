using System;
using System.Net;
using System.Net.Security;
using System.Collections.Specialized;
using System.Security.Cryptography.X509Certificates;
using Fendelor.Logging;

namespace Fendelor.Net
{
	/// <summary>
	/// Overrides TLS/SSL certificate validation.  By default, SOAP
	/// authenticode check in .NET results in rejection of non-CA;
	/// We're probably going to end up with many C/CO-issued certs,
	/// so we're overriding this endpoint behavior.
	/// </summary>
	public class CertificatePolicy
	{
        private static StringCollection _ignoreCertificateErrorPaths = new StringCollection();

        private static StringCollection _ignoreCertificateNameErrorPaths = new StringCollection();

        public CertificatePolicy()
		{
		}

        /// <summary>
        /// Once <see cref="SetCertificatePolicy"/> is called, we will pseudo-handle certificate validation
        /// in .NET -- this function is a callback for all .NET WebRequests -- return true for
        /// <paramref name="sslPolicyErrors"/> == <see cref="SslPolicyErrors.None" /> or when the request's
        /// scheme, host and path match one of the registered ignore paths.
        /// </summary>
        /// <param name="sender"><see cref="object" /> of <see cref="WebRequest" /> type; never null</param>
        /// <param name="certificate">required but unused</param>
        /// <param name="chain">required but unused</param>
        /// <param name="sslPolicyErrors"><see cref="SslPolicyErrors" /> -- checked to be not none; also returned on error</param>
        private static bool checkValidationResult(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            bool ret = (sslPolicyErrors == SslPolicyErrors.None);

            try
            {
                if (!ret)
                {
                    WebRequest request = (WebRequest)sender;

                    if (request != null)
                    {
                        string path = request.RequestUri.GetLeftPart(UriPartial.Path);
                        if (ignoreCertificateError(path) ||
                            sslPolicyErrors == SslPolicyErrors.RemoteCertificateNameMismatch && ignoreCertificateNameError(path)
                            )
                        {
                            ret = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // wrap checkValidationResult body because this needs
                // to be a simple return statement
                Logger.Log(LogLevel.Error, ex);
            }

            return ret;
        }

        private static bool ignoreCertificateError(string path)
        {
            bool ret = false;

            foreach (string s in _ignoreCertificateErrorPaths)
            {
                if (string.Equals(s, path, StringComparison.Ordinal))
                {
                    ret = true;
                    break;
                }
            }

            return ret;
        }

        private static bool ignoreCertificateNameError(string path)
        {
            bool ret = false;

            foreach (string s in _ignoreCertificateNameErrorPaths)
            {
                if (string.Equals(s, path, StringComparison.Ordinal))
                {
                    ret = true;
                    break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Adds a uri path that will be permitted to have a bad certificate.
        /// </summary>
        /// <param name="path">scheme, host and path, such as https://host/service</param>
        public static void AddIgnoreCertificateErrorPath(string path)
        {
            if (!ignoreCertificateError(path))
                _ignoreCertificateErrorPaths.Add(path);
        }

        /// <summary>
        /// Adds a uri path that will be permitted to have a certificate name mismatch.
        /// </summary>
        /// <param name="path">scheme, host and path, such as https://host/service</param>
        public static void AddIgnoreCertificateNameErrorPath(string path)
        {
            if (!ignoreCertificateNameError(path))
                _ignoreCertificateNameErrorPaths.Add(path);
        }


        /// <summary>
        /// Calling this method will counteract SOAP authenticode 
        /// checking of Certificate Authority status (preventing it).
        /// </summary>
        public static void SetCertificatePolicy()
        {
            try
            {
                if (ServicePointManager.ServerCertificateValidationCallback == null)
                    ServicePointManager.ServerCertificateValidationCallback += checkValidationResult;
            }
            catch (Exception ex)
            {
                Logger.Log(LogLevel.Error, ex);
            }
        }
	}
}

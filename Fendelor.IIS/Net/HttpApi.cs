/*
 * Creates, deletes and reads the HTTP.sys SSL certificate binding for an IPv4 "ip:port" endpoint
 * by calling into httpapi.dll. Each public Do method runs the same steps: HttpInitialize in config
 * mode, build a SOCKADDR from the endpoint string, wrap it in an SSL key whose unmanaged copy
 * lives as long as the key object, call the set, delete or query function, then HttpTerminate in a
 * finally once initialization has succeeded. If HttpInitialize fails, no configuration call is
 * made: DoSslSet returns false, DoSslQuery returns null and DoSslDelete does nothing. Result codes
 * a method does not handle become InvalidOperationException carrying the Win32 code.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;

namespace Fendelor.Net
{
	public class HttpApi
	{
		/// <summary>
		/// The same flag value is passed to HttpInitialize and to HttpTerminate, so each Do
		/// method's initialize and terminate calls match.
		/// </summary>
		internal static readonly uint HTTP_INITIALIZE_CONFIG = 0x00000002;

		internal struct HTTPAPI_VERSION
		{
			public ushort HttpApiMajorVersion;
			public ushort HttpApiMinorVersion;
		}

		internal enum HTTP_SERVICE_CONFIG_ID
		{
			HttpServiceConfigIPListenList = 0,
			HttpServiceConfigSSLCertInfo,
			HttpServiceConfigUrlAclInfo,
			HttpServiceConfigMax
		}

		[DllImport("httpapi.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
		internal static extern uint HttpInitialize(
			[In] HTTPAPI_VERSION Version,
			[In] uint Flags,
			[In] IntPtr pReserved);

		[DllImport("httpapi.dll", SetLastError = true)]
		internal static extern uint HttpTerminate(
			[In] uint Flags,
			[In] IntPtr pReserved);

		[DllImport("httpapi.dll", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
		// ReSharper disable InconsistentNaming
		internal static extern uint HttpSetServiceConfiguration(
		// ReSharper restore InconsistentNaming
			[In] IntPtr ServiceIntPtr,
			[In] HTTP_SERVICE_CONFIG_ID ConfigId,
			[In] HTTP_SERVICE_CONFIG_SSL_SET pConfigInformation,
			[In] uint ConfigInformationLength,
			[In] IntPtr pOverlapped);

		[DllImport("httpapi.dll", SetLastError = true)]
		// ReSharper disable InconsistentNaming
		private static extern uint HttpDeleteServiceConfiguration(
		// ReSharper restore InconsistentNaming
			[In] IntPtr ServiceIntPtr,
			[In] HTTP_SERVICE_CONFIG_ID ConfigId,
			[In] HTTP_SERVICE_CONFIG_SSL_SET pConfigInformation,
			[In] uint ConfigInformationLength,
			[In] IntPtr pOverlapped
		);

		[DllImport("httpapi.dll", SetLastError = true)]
		// ReSharper disable InconsistentNaming
		internal static extern uint HttpQueryServiceConfiguration(
		// ReSharper restore InconsistentNaming
			[In] IntPtr ServiceIntPtr,
			[In] HTTP_SERVICE_CONFIG_ID ConfigId,
			[In] HTTP_SERVICE_CONFIG_SSL_QUERY pInputConfigInfo,
			[In] uint InputConfigInfoLength,
			[In] IntPtr pOutputConfigInfo,
			[In] uint OutputConfigInfoLength,
			[Out, Optional] out uint pReturnLength,
			[In] IntPtr pOverlapped);


		#region Structures
		[StructLayout(LayoutKind.Sequential, Pack = 1)]
		public class SOCKADDR
		{
			public short sin_family;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
			public byte[] sin_port;
			public long sin_addr;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public byte[] sa_data;

			/// <summary>
			/// Expects exactly "ip:port": a string without ':' throws IndexOutOfRangeException at
			/// endpointParts[1], and a non-numeric port or one above 65535 throws from
			/// UInt16.Parse.
			/// </summary>
			public SOCKADDR(string endPointConfig)
			{
				//using "ip:port" syntax
				string[] endpointParts = endPointConfig.Split(':');
				// The unsigned port is reinterpreted bit for bit as a short, so ports above 32767
				// become negative (65535 gives -1) while the bytes written below stay the same.
				short port = BitConverter.ToInt16(BitConverter.GetBytes(UInt16.Parse(endpointParts[1])), 0);
				System.Net.IPAddress ipAddress = System.Net.IPAddress.Parse(endpointParts[0]);

				// For an IPv4 address this is AddressFamily.InterNetwork, whose value is 2.
				sin_family = (short)ipAddress.AddressFamily;
				sin_port = new byte[2];
				// Puts the two bytes in network (big-endian) order on a little-endian machine:
				// port 443 is 0x01BB, GetBytes gives [0xBB, 0x01], so sin_port becomes [0x01,
				// 0xBB].
				sin_port[0] = BitConverter.GetBytes(port)[1];
				sin_port[1] = BitConverter.GetBytes(port)[0];
				sin_addr = ipAddress.Address;
			}
		}

		[StructLayout(LayoutKind.Sequential)]
		internal class HTTP_SERVICE_CONFIG_SSL_KEY
		{
			public IntPtr pIpPort;

			public HTTP_SERVICE_CONFIG_SSL_KEY(HttpApi.SOCKADDR sockInfo)
			{
				// Copies the SOCKADDR into unmanaged memory so the native call receives a pointer;
				// only the finalizer frees it, so the key object must stay reachable until the
				// native call that reads it has returned.
				pIpPort = Marshal.AllocHGlobal(Marshal.SizeOf(sockInfo));
				Marshal.StructureToPtr(sockInfo, pIpPort, true);
			}

			~HTTP_SERVICE_CONFIG_SSL_KEY()
			{
				Marshal.FreeHGlobal(pIpPort);
			}
		}

		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		internal class HTTP_SERVICE_CONFIG_SSL_PARAM
		{
			public int SslHashLength;
			public IntPtr pSslHash;
			public Guid AppId;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pSslCertStoreName;
			public uint DefaultCertCheckMode;
			public int DefaultRevocationFreshnessTime;
			public int DefaultRevocationUrlRetrievalTimeout;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pDefaultSslCtlIdentifier;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string pDefaultSslCtlStoreName;
			public uint DefaultFlags;

			/// <summary>
			/// Pins the hash so the garbage collector cannot move it while pSslHash points at it;
			/// the caller owns the returned handle and must Free it after the native call, as
			/// DoSslSet does in its inner finally.
			/// </summary>
			public GCHandle AllocAndInit(byte[] hash)
			{
				//pin hash array to persist pointer assignment
				GCHandle pinHandle = GCHandle.Alloc(hash, GCHandleType.Pinned);
				pSslHash = pinHandle.AddrOfPinnedObject();
				SslHashLength = hash.Length;

				//return handle and use it to free pinned hash array later (important!)
				return pinHandle;
			}
		}

		[Flags]
		internal enum CERTIFICATE_CHECK_MODE : uint
		{
			BasicUsageCheck = 0x0000,
			ClientRevocationNotVerified = 0x0001,
			UseCachedCertificateRevocation = 0x0002,
			UseDefaultRevocationFreshnessTime = 0x0004,
			NoUsageCheck = 0x00010000
		}

		[Flags]
		internal enum HTTP_SERVICE_CONFIG_SSL_FLAG : int
		{
			USE_DS_MAPPER = 0x00000001,
			NEGOTIATE_CLIENT_CERT = 0x00000002,
		}

		[StructLayout(LayoutKind.Sequential)]
		internal class HTTP_SERVICE_CONFIG_SSL_GET
		{
			public IntPtr KeyDesc;
			public HTTP_SERVICE_CONFIG_SSL_PARAM ParamDesc;
		}

		[StructLayout(LayoutKind.Sequential)]
		internal class HTTP_SERVICE_CONFIG_SSL_SET
		{
			public HTTP_SERVICE_CONFIG_SSL_KEY KeyDesc;
			public HTTP_SERVICE_CONFIG_SSL_PARAM ParamDesc;

			//provide convenient ctor
			public HTTP_SERVICE_CONFIG_SSL_SET(HttpApi.SOCKADDR sockInfo, HTTP_SERVICE_CONFIG_SSL_PARAM paramDesc)
			{
				KeyDesc = new HTTP_SERVICE_CONFIG_SSL_KEY(sockInfo);
				ParamDesc = paramDesc;
			}
		}

		internal enum HTTP_SERVICE_CONFIG_QUERY_TYPE
		{
			HttpServiceConfigQueryExact = 0,
			HttpServiceConfigQueryNext,
			HttpServiceConfigQueryMax
		}

		[StructLayout(LayoutKind.Sequential)]
		internal class HTTP_SERVICE_CONFIG_SSL_QUERY
		{
			public HTTP_SERVICE_CONFIG_QUERY_TYPE QueryDesc;
			public HTTP_SERVICE_CONFIG_SSL_KEY KeyDesc;
			public uint dwToken;
		}
		#endregion

		/// <summary>
		/// Win32 codes compared against the uint results of the httpapi.dll calls; the methods here
		/// test SUCCESS, ALREADY_EXISTS, FILE_NOT_FOUND and INSUFFICIENT_BUFFER.
		/// </summary>
		public static class ErrorCodes
		{
			public const uint ERROR_FILE_NOT_FOUND = 2;
			public const uint ERROR_ALREADY_EXISTS = 183;

			public const uint ERROR_HANDLE_EOF = 38;
			public const uint ERROR_INVALID_PARAMETER = 87;               // dderror
			public const uint ERROR_IO_PENDING = 997; // dderror
			public const uint ERROR_MORE_DATA = 234;  // dderror
			public const uint ERROR_NOT_FOUND = 1168;
			public const uint ERROR_NOT_SUPPORTED = 50; // dderror
			public const uint ERROR_OPERATION_ABORTED = 995;
			public const uint ERROR_SUCCESS = 0;
			public const uint ERROR_INSUFFICIENT_BUFFER = 122;
		}

		/// <summary>
		/// Creates an SSL Certificate Binding
		/// </summary>
		/// <param name="certConfig">"ip:port" fo IPv4 only</param>
		public static bool DoSslSet(Guid appId, StoreName store, byte[] hash, string certConfig)
		{
			bool created = false;
			// Requests version 1.0 of the HTTP API.
			HttpApi.HTTPAPI_VERSION Version = new HttpApi.HTTPAPI_VERSION { HttpApiMajorVersion = 1, HttpApiMinorVersion = 0 };
			uint res = HttpInitialize(Version, HTTP_INITIALIZE_CONFIG, IntPtr.Zero);

			if (res == ErrorCodes.ERROR_SUCCESS)
			{
				try
				{
					HTTP_SERVICE_CONFIG_SSL_PARAM sslParam = new HTTP_SERVICE_CONFIG_SSL_PARAM();
					GCHandle pinHandle = sslParam.AllocAndInit(hash);

					try
					{
						sslParam.AppId = appId;
						sslParam.pSslCertStoreName = store.ToString();
						// BasicUsageCheck is zero, so no check-mode flags are set.
						sslParam.DefaultCertCheckMode = (uint)CERTIFICATE_CHECK_MODE.BasicUsageCheck;

						HttpApi.SOCKADDR sockInfo = new HttpApi.SOCKADDR(certConfig);
						HTTP_SERVICE_CONFIG_SSL_SET configSet = new HTTP_SERVICE_CONFIG_SSL_SET(sockInfo, sslParam);

						uint rc = HttpSetServiceConfiguration(IntPtr.Zero,
															  HTTP_SERVICE_CONFIG_ID.HttpServiceConfigSSLCertInfo,
															  configSet,
															  (uint)Marshal.SizeOf(configSet),
															  IntPtr.Zero);

						// An existing binding for the same endpoint is left as it is:
						// ERROR_ALREADY_EXISTS yields false instead of an exception, and the new
						// certificate is not applied.
						switch (rc)
						{
							case ErrorCodes.ERROR_SUCCESS:
								created = true;
								break;
							case ErrorCodes.ERROR_ALREADY_EXISTS:
								created = false;
								break;
							default:
								throw new InvalidOperationException("HttpPortCfg Win32 error code: " + rc);
						}
					}
					finally
					{
						// Unpinned only after HttpSetServiceConfiguration has returned, since
						// pSslHash is read during that call.
						pinHandle.Free();
					}
				}
				finally
				{
					HttpTerminate(HTTP_INITIALIZE_CONFIG, IntPtr.Zero);
				}
			}
			return created;
		}

		public static void DoSslDelete(string certConfig)
		{
			//first initialize HTTP API
			HttpApi.HTTPAPI_VERSION Version = new HttpApi.HTTPAPI_VERSION { HttpApiMajorVersion = 1, HttpApiMinorVersion = 0 };
			uint res = HttpInitialize(Version, HTTP_INITIALIZE_CONFIG, IntPtr.Zero);

			if (res == ErrorCodes.ERROR_SUCCESS)
			{
				try
				{
					// The delete call is driven by the endpoint key; the parameter block keeps its
					// default values.
					HTTP_SERVICE_CONFIG_SSL_PARAM sslParam = new HTTP_SERVICE_CONFIG_SSL_PARAM();

					HttpApi.SOCKADDR sockInfo = new HttpApi.SOCKADDR(certConfig);
					HTTP_SERVICE_CONFIG_SSL_SET configSet = new HTTP_SERVICE_CONFIG_SSL_SET(sockInfo, sslParam);

					uint rc = HttpDeleteServiceConfiguration(IntPtr.Zero,
															 HTTP_SERVICE_CONFIG_ID.HttpServiceConfigSSLCertInfo,
															 configSet,
															 (uint)Marshal.SizeOf(configSet),
															 IntPtr.Zero);

					// Any nonzero result throws; unlike DoSslSet, no code is treated as a harmless
					// outcome.
					if (rc != ErrorCodes.ERROR_SUCCESS)
						throw new InvalidOperationException("HttpPortCfg Win32 error code: " + rc);
				}
				finally
				{
					HttpTerminate(HTTP_INITIALIZE_CONFIG, IntPtr.Zero);
				}
			}
		}

		public static byte[] DoSslQuery(string certConfig)
		{
			byte[] ret = null;
			//first initialize HTTP API
			HttpApi.HTTPAPI_VERSION Version = new HttpApi.HTTPAPI_VERSION { HttpApiMajorVersion = 1, HttpApiMinorVersion = 0 };
			uint res = HttpInitialize(Version, HTTP_INITIALIZE_CONFIG, IntPtr.Zero);

			if (res == ErrorCodes.ERROR_SUCCESS)
			{
				IntPtr outBuf = IntPtr.Zero;
				try
				{
					ulong queryResult = 0;

					HttpApi.SOCKADDR sockInfo = new HttpApi.SOCKADDR(certConfig);

					HTTP_SERVICE_CONFIG_SSL_QUERY queryDesc = new HTTP_SERVICE_CONFIG_SSL_QUERY();
					// Exact query: asks only for the binding of this endpoint, so dwToken stays 0.
					queryDesc.QueryDesc = HTTP_SERVICE_CONFIG_QUERY_TYPE.HttpServiceConfigQueryExact;
					queryDesc.KeyDesc = new HTTP_SERVICE_CONFIG_SSL_KEY(sockInfo);

					HTTP_SERVICE_CONFIG_SSL_GET configGet = null;
					uint returnLength = 0;

					//called twice to get required buffer size (outBuf = IntPtr.Zero) and then to get actual info
					for (int i = 0; i < 2; i++)
					{
						// On the first pass returnLength is 0 and outBuf is zero, so a present
						// binding yields ERROR_INSUFFICIENT_BUFFER with returnLength set to the
						// needed size; any other result, success or failure, breaks out and is
						// handled by the switch below.
						queryResult = HttpQueryServiceConfiguration(
							IntPtr.Zero,
							HTTP_SERVICE_CONFIG_ID.HttpServiceConfigSSLCertInfo,
							queryDesc,
							(uint)Marshal.SizeOf(queryDesc),
							outBuf,
							returnLength,
							out returnLength,
							IntPtr.Zero);

						if (queryResult != ErrorCodes.ERROR_INSUFFICIENT_BUFFER)
							break;
						else
						{
							//allocate large enough buffer and rerun the query
							outBuf = Marshal.AllocHGlobal((int)returnLength);
						}
					}

					switch (queryResult)
					{
						// A missing binding leaves ret null, so callers tell "no binding" (null)
						// apart from a found hash.
						case ErrorCodes.ERROR_FILE_NOT_FOUND:
							//binding missing
							break;
						case ErrorCodes.ERROR_SUCCESS:
							// outBuf begins with an HTTP_SERVICE_CONFIG_SSL_GET whose pSslHash
							// points into native memory; the hash bytes are copied into a managed
							// array here because the finally block frees outBuf.
							configGet = (HTTP_SERVICE_CONFIG_SSL_GET)Marshal.PtrToStructure(outBuf, typeof(HTTP_SERVICE_CONFIG_SSL_GET));
							ret = new byte[configGet.ParamDesc.SslHashLength];
							Marshal.Copy(configGet.ParamDesc.pSslHash, ret, 0, configGet.ParamDesc.SslHashLength);
							break;
						default:
							throw new InvalidOperationException("Win32 error code " + queryResult);
					}
				}
				finally
				{
					// outBuf is still zero when the first query did not ask for a larger buffer,
					// and then there is nothing to free.
					if (outBuf != IntPtr.Zero)
						Marshal.FreeHGlobal(outBuf);

					HttpTerminate(HTTP_INITIALIZE_CONFIG, IntPtr.Zero);
				}
			}
			return ret;
		}
	}
}

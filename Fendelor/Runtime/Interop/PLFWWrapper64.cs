/*
 * Declares the P/Invoke entry points of the 64-bit native library, one static extern per export,
 * all bound to the same DLL path. The Blowfish and RSA providers call these only when IntPtr.Size
 * is 8. They bracket each encryption call between PLFWStartup and PLFWShutdown, and call shutdown
 * only if startup returned true. Connections, logs, messages, HTTP results and config items cross
 * the boundary as opaque IntPtr handles that managed code passes back without reading. Default
 * marshaling applies throughout: strings go as ANSI, bool as a four-byte Win32 BOOL, and out
 * parameters as pointers the native side fills.
 */
using System;
using System.Runtime.InteropServices;

namespace Fendelor.Runtime.Interop
{
	/// <summary>
	/// Holds only static externs and a constant, so no instance is ever needed. Each entry point is
	/// bound to the native export the first time it is called, so a missing or mismatched library
	/// shows up as an exception at that call, not when the class is loaded.
	/// </summary>
	public class PLFWWrapper64
	{
		/// <summary>
		/// Must be a const because every DllImport attribute below needs a compile-time constant;
		/// changing it retargets all entry points at once.
		/// </summary>
		public const string plfwDLLPath = @"x64\PLFWWin64.dll";
		/// <summary>
		/// The providers keep this result to decide whether their finally blocks owe a
		/// PLFWShutdown, so a failed startup is never paired with a shutdown.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern bool PLFWStartup();
		
		[DllImport(plfwDLLPath)]
		public static extern void PLFWShutdown();
		
		[DllImport(plfwDLLPath)]
		public static extern int getLastError(IntPtr con);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr setLogLocation(string logLoc);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr enableMainLog(bool state);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr setMainLogLevel(int level);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr enableLog(IntPtr log, bool state);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr setLogLevel(IntPtr log, int level);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr createLog(string logPath);
		
		[DllImport(plfwDLLPath)]
		public static extern void closeLog(IntPtr log);
		
		[DllImport(plfwDLLPath)]
		public static extern void logMsg(IntPtr log,int level, string message);

		[DllImport(plfwDLLPath)]
		public static extern void setV2CommProtocol(IntPtr pc,bool flg);

		[DllImport(plfwDLLPath)]
		public static extern bool usingV2Protocol(IntPtr pc);

		[DllImport(plfwDLLPath)]
		public static extern bool writeHTTPHeaders(IntPtr pc);

		[DllImport(plfwDLLPath)]
		public static extern int readHTTPHeaders(IntPtr pc);
		
		[DllImport(plfwDLLPath)]
		public static extern bool writeHTTPStatus(IntPtr pc, string stat);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr createServerConnection(string addr,int port, bool ipv6flag, bool sslflg);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr createClientConnection(string host, int port, bool sslflg);

		[DllImport(plfwDLLPath)]
		public static extern IntPtr createProxiedConnection(string address, int port, string proxyAddress, int proxyPort, string proxyUser, string proxyPassword, bool sslflg);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr createUDPConnection(string host, int port);

		[DllImport(plfwDLLPath)]
		public static extern void destroyConnection(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern	void closeConnection(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern void finishAccept(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern void sendSystemCommand(IntPtr handle,int command,int value);

		[DllImport(plfwDLLPath)]
		public static extern void setBPS(IntPtr handle, int value);

		[DllImport(plfwDLLPath)]
		public static extern IntPtr listenForConnection(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern bool establishConnectionWithClient(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern bool establishConnectionWithServer(IntPtr handle, string servGroup, int cryptoType, string cryptoLibName);

		/// <summary>
		/// No length travels with b, so the array the caller passes must already be large enough
		/// for whatever the native side writes.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern	void getAddress(IntPtr handle, Byte[] b);

		[DllImport(plfwDLLPath)]
		public static extern IntPtr recvMessage(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern bool sendMessage(IntPtr handle, IntPtr msg);
		
		[DllImport(plfwDLLPath)]
		public static extern bool replyMessage(IntPtr handle, IntPtr msg);
		
		[DllImport(plfwDLLPath)]
		public static extern IntPtr createMessage();

		[DllImport(plfwDLLPath)]
		public static extern void destroyMessage(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 getMessageType(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 getServiceSelector(IntPtr handle);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 getMessageLength(IntPtr handle);

		/// <summary>
		/// Like getAddress, b carries no length, so its size is entirely the caller's
		/// responsibility.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern void getMessageData(IntPtr handle, Byte[] b);

		[DllImport(plfwDLLPath)]
		public static extern void	getSession(IntPtr handle, Byte[] b);

		[DllImport(plfwDLLPath)]
		public static extern void	setMessageType(IntPtr handle, UInt32 t);

		[DllImport(plfwDLLPath)]
		public static extern void	setServiceSelector(IntPtr handle, UInt32 s);

		[DllImport(plfwDLLPath)]
		public static extern void	setMessageData(IntPtr handle, Byte[] b, int len);

		[DllImport(plfwDLLPath)]
		public static extern void	setSession(IntPtr handle, Byte[] b);

		/// <summary>
		/// name is a byte array rather than a string, so the default ANSI conversion is skipped and
		/// the caller chooses the exact bytes sent.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern void advertiseService(UInt32 ssel, byte[] name);

		/// <summary>
		/// Byte arrays are blittable, so the marshaler pins them and passes their address; bytes
		/// written into dst appear directly in the managed array with no copy back.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern UInt32 compressBTB(byte[] src, byte[] dst, UInt32 len);
		
		[DllImport(plfwDLLPath)]
		public static extern UInt32 uncompressBTB(byte[] src, byte[] dst, UInt32 len);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 compressBTF(byte[] buf, UInt32 len, string file);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 uncompressFTB(string file, byte[] dst, UInt32 len);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 compressFTF(string src, string dst);

		[DllImport(plfwDLLPath)]
		public static extern UInt32 uncompressFTF(string src, string dst);

		/// <summary>
		/// Used in place like encryptBuffer below. BlowfishProvider decodes Base64 into buf, passes
		/// the decoded length, then turns the returned count of bytes into text and trims trailing
		/// NULs.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern int decryptBuffer(byte[] buf, int len, string key);

		/// <summary>
		/// Works in place. BlowfishProvider copies the input into buf, sizes buf at twice the input
		/// length, passes the input length as len, and Base64-encodes only as many bytes as the
		/// returned int says. For a 6-byte input, buf is 12 bytes and len is 6.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern int encryptBuffer(byte[] buf, int len, string key);

		/// <summary>
		/// Unlike encryptBuffer, source and destination are separate arrays and the key is raw
		/// bytes. RSAProvider passes UTF-16 input, an ebuf twice its length and the input length,
		/// then Base64-encodes the returned count of bytes from ebuf. For the text "ab", buf is 4
		/// bytes and ebuf 8.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern UInt32 encryptBuf(byte[] buf, byte[] ebuf, UInt32 len, byte[] key);

		/// <summary>
		/// RSAProvider decodes Base64 into buf, allocates dbuf at twice that length, and reads the
		/// returned count of bytes back as UTF-16 text with trailing NULs trimmed.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern UInt32 decryptBuf(byte[] buf, byte[] dbuf, UInt32 len, byte[] key);

		[DllImport(plfwDLLPath)]
		public static extern bool encryptFile(string file, string efile, string pubkeyf);
		
		[DllImport(plfwDLLPath)]
		public static extern bool decryptFile(string file, string dfile, string privkeyf);

		[DllImport(plfwDLLPath)]
		public static extern	bool genKeys(string pubkeyf, string privkeyf);

		//file transfer service
		[DllImport(plfwDLLPath)]
		public static extern UInt32 startFileTransferService();

		[DllImport(plfwDLLPath)]
		public static extern	bool getRemoteFile(string host, string rpath, string lpath);

		[DllImport(plfwDLLPath)]
		public static extern	bool putRemoteFile(string host, string rpath, string lpath);

		/// <summary>
		/// buffer carries no length of its own, so it must be large enough for the span between
		/// start and end that the caller asks for.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern	bool getRemoteFilePart(string host, string rpath, int start, int end, Byte[] buffer);

		[DllImport(plfwDLLPath)]
		public static extern	bool appendRemoteFile(string host, string rpath, Byte[] buffer, int length);

		[DllImport(plfwDLLPath)]
		public static extern IntPtr getRemoteFileInfo(string host, string rpath);

		[DllImport(plfwDLLPath)]
		public static extern IntPtr getLocalFileInfo(string lpath);

		//database interface
		[DllImport(plfwDLLPath)]
		public static extern IntPtr	openDB(string dbName);

		[DllImport(plfwDLLPath)]
		public static extern bool closeDB(IntPtr dbh);

		[DllImport(plfwDLLPath)]
		public static extern bool realizeDB();
		
		[DllImport(plfwDLLPath)]
		public static extern bool doQuery(IntPtr dbHandle, string query);

		//config database interface
		[DllImport(plfwDLLPath)]
		public static extern bool createConfigRepository(string repoName);
		
		[DllImport(plfwDLLPath)]
		public static extern bool createApplicationEntry(string repoName,string name);
		
		[DllImport(plfwDLLPath)]
		public static extern bool deleteApplicationEntry(string repoName,string name);

		[DllImport(plfwDLLPath)]
		public static extern bool createConfigString(string repoName,string application,string key, string xvalue);

		/// <summary>
		/// The pointer comes back together with its length in stringLength, which the marshaler
		/// passes as a pointer to a UInt32 the native side fills.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern IntPtr getConfigString(string repoName,string application, string key, out UInt32 stringLength);
		
		[DllImport(plfwDLLPath)]
		public static extern bool setConfigString(string repoName,string application,string key,string xvalue);

		[DllImport(plfwDLLPath)]
		public static extern bool createConfigBlob(string repoName, string application, string key, Byte[] blob, UInt32 blobSize);

		[DllImport(plfwDLLPath)]
		public static extern bool setConfigBlob(string repoName, string application, string key, Byte[] blob, UInt32 blobSize);

		[DllImport(plfwDLLPath)]
		public static extern IntPtr	getConfigBlob(string repoName, string application, string key, out UInt32 blobSize);

		/// <summary>
		/// Takes the same kind of pointer that getConfigString and getConfigBlob return.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern void deleteConfigItem(IntPtr blob);

		/// <summary>
		/// Takes that pointer, a destination array and a size of the same UInt32 type as the out
		/// length from getConfigBlob.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern void copyConfigItem(IntPtr blob, Byte[] dest, UInt32 blobSize);

		//license utility interface
		[DllImport(plfwDLLPath)]
		public static extern bool validateSerialNumber(string Serial, UInt32 Cookie, Byte[] acctname, out UInt32 m_AgentCount, out UInt32 m_Product, out int month, out int day, out int year);
		

		//Http Parsing utilities

		/*
		* httpWriteHeaders writes out the HTTP headers for the specified service with the specified method and paramaters
		* to the given connection.
		*/
		[DllImport(plfwDLLPath)]
		public static extern bool httpWriteHeaders(IntPtr con, string service, string method, string urlparms, Int32 cl, string user, string password);

		/*
		* getHttpResults reads the response headers from the provided connection and parses out the appropriate
		* information.
		*/
		[DllImport(plfwDLLPath)]
		public static extern IntPtr getHttpResults(IntPtr con);

		/// <summary>
		/// Its hr parameter, shared with getHttpDataLength and deleteHttpResult, is the handle from
		/// getHttpResults, not a connection handle; reading and writing the body use the connection
		/// handle instead.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern int getHttpResultCode(IntPtr hr);

		[DllImport(plfwDLLPath)]
		public static extern Int32 getHttpDataLength(IntPtr hr);

		/// <summary>
		/// output is pinned for the call, so bytes written by the native side land directly in the
		/// caller's array.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern int readHttpData(IntPtr con, Int32 len, byte[] output);

		[DllImport(plfwDLLPath)]
		public static extern int writeHttpData(IntPtr con, Int32 len, byte[] output);

		[DllImport(plfwDLLPath)]
		public static extern void deleteHttpResult(IntPtr hr);

		[DllImport(plfwDLLPath)]
		public static extern Int32 getHttpParameterLength(IntPtr c, string key);

		/// <summary>
		/// val carries no length; getHttpParameterLength takes the same connection and key and
		/// returns an Int32 that a caller can use to size it.
		/// </summary>
		[DllImport(plfwDLLPath)]
		public static extern int getHttpParameter(IntPtr c, string key, byte[] val);
	}
}

/*
 * Declares static P/Invoke entry points into one native library, grouped as logging, network
 * connections and messages, compression and encryption, remote file transfer, a configuration
 * store, serial-number validation and HTTP. There is no managed logic between caller and native
 * code: each method marshals its arguments by the DllImport defaults and hands back the native
 * result unchanged. Native objects such as logs, connections, messages, HTTP results and config
 * items come back as IntPtr handles. Callers pass these handles to later calls and release them
 * with the matching close, destroy or delete function. Process-wide setup and teardown are the
 * PLFWStartup and PLFWShutdown pair.
 */
using System;
using System.Runtime.InteropServices;

namespace Fendelor.InstallManager.InstallTool
{
    //
    // Wrapper for the PLFW commands
    public class PLFWWrapper
    {
        /// <summary>
        /// Every import below names this constant, so changing it retargets them all, and it must
        /// stay a compile-time constant because attribute arguments require one. The runtime loads
        /// the DLL by this bare name through the normal search path on the first call to any
        /// import, so a missing file surfaces then as DllNotFoundException rather than at startup.
        /// </summary>
        public const string plfwDLLPath = "PLFWWin32.dll";

        #region Logging
        
        /// <summary>
        /// Takes a connection handle of the kind returned by the create...Connection functions and
        /// returns the native int without conversion.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern int getLastError(IntPtr con);

        /// <summary>
        /// String parameters in these declarations use the DllImport default ANSI marshaling, so
        /// characters outside the system code page are converted lossily on the way in. The IntPtr
        /// result is handed back unread.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr setLogLocation(string logLoc);

        /// <summary>
        /// bool arguments marshal by default as a 4-byte Win32 BOOL, 0 for false and 1 for true.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr enableMainLog(bool state);

        [DllImport(plfwDLLPath)]
        public static extern IntPtr setMainLogLevel(int level);

        /// <summary>
        /// log is a handle from createLog, and enableLog, setLogLevel, logMsg and closeLog all take
        /// that same handle.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr enableLog(IntPtr log, bool state);

        [DllImport(plfwDLLPath)]
        public static extern IntPtr setLogLevel(IntPtr log, int level);

        /// <summary>
        /// Returns the handle used by the per-log calls in this region, and closeLog is the
        /// matching release for it.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr createLog(string logPath);

        [DllImport(plfwDLLPath)]
        public static extern void closeLog(IntPtr log);

        /// <summary>
        /// level crosses as a raw int with no managed range check.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern void logMsg(IntPtr log, int level, string message);
            
        #endregion
        #region Communications

        //
        // Communications
        [DllImport(plfwDLLPath)]
        public static extern void setV2CommProtocol(IntPtr pc, bool flg);
        
        /// <summary>
        /// A bool result is likewise read as a 4-byte BOOL, so any nonzero native value becomes
        /// true.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern bool usingV2Protocol(IntPtr pc);
        
        [DllImport(plfwDLLPath)]
        public static extern bool writeHTTPHeaders(IntPtr pc);
        
        /// <summary>
        /// Unlike writeHTTPHeaders, this returns the native int directly rather than a BOOL.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern int readHTTPHeaders(IntPtr pc);
        
        [DllImport(plfwDLLPath)]
        public static extern bool writeHTTPStatus(IntPtr pc, string stat);
        
        /// <summary>
        /// Each connection creator returns an opaque handle that every later connection call takes,
        /// and destroyConnection is the release paired with these handles.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr createServerConnection(string addr, int port, bool ipv6flag, bool sslflg);
        
        [DllImport(plfwDLLPath)]
        public static extern IntPtr createClientConnection(string host, int port, bool sslflg);
        
        /// <summary>
        /// The proxy user name and password cross as ANSI strings, like every other string here.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr createProxiedConnection(string address, int port,
            string proxyAddress, int proxyPort, string proxyUser, string proxyPassword, bool sslflg);

        [DllImport(plfwDLLPath)]
        public static extern IntPtr createUDPConnection(string host, int port);

        [DllImport(plfwDLLPath)]
        public static extern void destroyConnection(IntPtr handle);

        [DllImport(plfwDLLPath)]
        public static extern void closeConnection(IntPtr handle);
        
        /// <summary>
        /// Completes any server accept STARTED events.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern void finishAccept(IntPtr handle);

        [DllImport(plfwDLLPath)]
        public static extern void sendSystemCommand(IntPtr handle, int command, int value);

        [DllImport(plfwDLLPath)]
        public static extern void setBPS(IntPtr handle, int value);
        
        /// <summary>
        /// Listen on server socket
        /// </summary>
        /// <returns>DONT TOUCH THIS FUNCTION RETURNS A POINTER</returns>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr listenForConnection(IntPtr handle);

        /// <summary>
        /// Initiates a connection with a client.
        /// </summary>
        /// <returns>success or failure</returns>
        /// SSL : SSL context is created and SSL connection is established on client.
        /// creatingServerConnection and listenForConnection have to called prior to this.
        [DllImport(plfwDLLPath)]
        public static extern bool establishConnectionWithClient(IntPtr handle);

        /// <summary>
        /// Attempts a connection to a server 
        /// </summary>
        /// <returns>success or failure</returns>
        /// SSL : SSL context is created and SSL connection is established on server.
        /// Lib name is the Library name to look for : ex TripleCrypt, CSP.
        [DllImport(plfwDLLPath)]
        public static extern bool establishConnectionWithServer(IntPtr handle, string servGroup, int cryptoType, string cryptoLibName);

        /// <summary>
        /// The native side receives only a pointer to the array's first element and no length, so
        /// the caller must allocate b large enough for what is written. [In, Out] makes the written
        /// bytes visible to the caller after the call.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern void getAddress(IntPtr handle, [In, Out] byte[] b);

        /// <summary>
        /// Returns a message handle that is read with the getMessage... functions and released with
        /// destroyMessage, like a handle from createMessage.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr recvMessage(IntPtr handle);

        /// <summary>
        /// msg is a message handle, such as one from createMessage, not managed data.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern bool sendMessage(IntPtr handle, IntPtr msg);
        
        [DllImport(plfwDLLPath)]
        public static extern bool replyMessage(IntPtr handle, IntPtr msg);
        
        [DllImport(plfwDLLPath)]
        public static extern IntPtr createMessage();
        
        [DllImport(plfwDLLPath)]
        public static extern void destroyMessage(IntPtr handle);
        
        [DllImport(plfwDLLPath)]
        public static extern uint getMessageType(IntPtr handle);
        
        [DllImport(plfwDLLPath)]
        public static extern uint getServiceSelector(IntPtr handle);
        
        /// <summary>
        /// getMessageData takes no length of its own, so its buffer size is left to the caller, and
        /// this call is the size the message offers.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern uint getMessageLength(IntPtr handle);
        
        [DllImport(plfwDLLPath)]
        public static extern void getMessageData(IntPtr handle, [In, Out] byte[] b);
        
        [DllImport(plfwDLLPath)]
        public static extern void getSession(IntPtr handle, [In, Out] byte[] b);
        
        [DllImport(plfwDLLPath)]
        public static extern void setMessageType(IntPtr handle, uint t);
        
        [DllImport(plfwDLLPath)]
        public static extern void setServiceSelector(IntPtr handle, uint s);
        
        /// <summary>
        /// Here the length is passed explicitly and the array is marshaled in only. len must not
        /// exceed b.Length, because the native side reads from the array's start.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern void setMessageData(IntPtr handle, byte[] b, int len);
        
        [DllImport(plfwDLLPath)]
        public static extern void setSession(IntPtr handle, [In, Out] byte[] b);

        [DllImport(plfwDLLPath)]
        public static extern void advertiseService(uint ssel, byte[] name);
        
        /// <summary>
        /// Called once per process using this lib
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern bool PLFWStartup();
        
        [DllImport(plfwDLLPath)]
        public static extern void PLFWShutdown();

        #endregion

        #region FileMngr
        /// <summary>
        /// dst is written by native code, and len is the only size passed for both arrays, so dst
        /// must be allocated by the caller.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern uint compressBTB(byte[] src, [In, Out] byte[] dst, uint len);
        
        [DllImport(plfwDLLPath)]
        public static extern uint uncompressBTB(byte[] src, [In, Out] byte[] dst, uint len);
        
        [DllImport(plfwDLLPath)]
        public static extern uint compressBTF(byte[] buf, uint len, string file);
        
        [DllImport(plfwDLLPath)]
        public static extern uint uncompressFTB(string file, [In, Out] byte[] dst, uint len);

        [DllImport(plfwDLLPath)]
        public static extern uint compressFTF(string src, string dst);
        
        [DllImport(plfwDLLPath)]
        public static extern uint uncompressFTF(string src, string dst);

        /// <summary>
        /// The key is an ANSI string here, while encryptBuf and decryptBuf take the key as raw
        /// bytes.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern int decryptBuffer(byte[] buf, int len, string key);

        [DllImport(plfwDLLPath)]
        public static extern int encryptBuffer(byte[] buf, int len, string key);
        
        /// <summary>
        /// [Out] marks ebuf as filled by native code, and len is the single size given for both buf
        /// and ebuf.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern uint encryptBuf(byte[] buf, [Out] byte[] ebuf, uint len, byte[] key);
        
        [DllImport(plfwDLLPath, CallingConvention = CallingConvention.StdCall, 
            ThrowOnUnmappableChar = true)]
        public static extern uint decryptBuf(byte[] buf, [Out] byte[] dbuf, uint len, byte[] key);

        /// <summary>
        /// Key material is given by file path rather than in memory, and all paths cross as ANSI
        /// strings.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern bool encryptFile(string file, string efile, string pubkeyf);
        
        [DllImport(plfwDLLPath)]
        public static extern bool decryptFile(string file, string dfile, string privkeyf);
        
        [DllImport(plfwDLLPath)]
        public static extern bool genKeys(string pubkeyf, string privkeyf);

        [DllImport(plfwDLLPath)]
        public static extern uint startFileTransferService();
        
        [DllImport(plfwDLLPath)]
        public static extern bool getRemoteFile(string host, string rpath, string lpath);
        
        [DllImport(plfwDLLPath)]
        public static extern bool putRemoteFile(string host, string rpath, string lpath);
        
        /// <summary>
        /// buffer carries no length of its own, so it must already be large enough for the
        /// requested part.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern bool getRemoteFilePart(string host, string rpath, int start, int end, byte[] buffer);
        
        [DllImport(plfwDLLPath)]
        public static extern bool appendRemoteFile(string host, string rpath, byte[] buffer, int length);

        /// <summary>
        /// Returns a native pointer whose layout is not described by these declarations.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr getRemoteFileInfo(string host, string rpath);
        
        [DllImport(plfwDLLPath)]
        public static extern IntPtr getLocalFileInfo(string lpath);

        #endregion

        #region DBMngr
        /// <summary>
        /// Returns the database handle that doQuery and closeDB take.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr openDB(string dbName);
        
        [DllImport(plfwDLLPath)]
        public static extern bool closeDB(IntPtr dbh);
        
        [DllImport(plfwDLLPath)]
        public static extern bool realizeDB();
        
        [DllImport(plfwDLLPath)]
        public static extern bool doQuery(IntPtr dbHandle, string query);
        
        [DllImport(plfwDLLPath)]
        public static extern bool createConfigRepository(string repoName);
        
        [DllImport(plfwDLLPath)]
        public static extern bool createApplicationEntry(string repoName, string name);
        
        [DllImport(plfwDLLPath)]
        public static extern bool deleteApplicationEntry(string repoName, string name);
        
        [DllImport(plfwDLLPath)]
        public static extern bool createConfigString(string repoName, string application, string key, string xvalue);
        
        /// <summary>
        /// The native side writes the length through the out parameter. The returned pointer and
        /// that length have the same shape as the parameters copyConfigItem and deleteConfigItem
        /// take.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr getConfigString(string repoName, string application, string key, out uint stringLength);
        
        [DllImport(plfwDLLPath)]
        public static extern bool setConfigString(string repoName, string application, string key, string xvalue);
        
        [DllImport(plfwDLLPath)]
        public static extern bool createConfigBlob(string repoName, string application, string key, byte[] blob, uint blobSize);

        [DllImport(plfwDLLPath)]
        public static extern bool setConfigBlob(string repoName, string application, string key, byte[] blob, uint blobSize);
        
        /// <summary>
        /// Same shape as getConfigString: a native pointer plus a size written through out.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr getConfigBlob(string repoName, string application, string key, out uint blobSize);
        
        [DllImport(plfwDLLPath)]
        public static extern void deleteConfigItem(IntPtr blob);
        
        /// <summary>
        /// dest has no capacity argument of its own, and blobSize is the only size passed.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern void copyConfigItem(IntPtr blob, byte[] dest, uint blobSize);

        #endregion

        #region Authentication
        /// <summary>
        /// The five out parameters are written by the native function through pointers, and
        /// acctname is a byte array passed without a length.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern bool validateSerialNumber(
                       string Serial, uint Cookie, byte[] acctname,
                       out uint m_AgentCount, out uint m_Product,
                       out int month, out int day, out int year);
        
        #endregion

        #region HTTP

        //
        // HTTP
        [DllImport(plfwDLLPath)]
        public static extern bool httpWriteHeaders(IntPtr con, string service, string method, string urlparms, int cl,
            string user, string password);
        
        /// <summary>
        /// Returns a result handle that getHttpResultCode and getHttpDataLength read and
        /// deleteHttpResult releases.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern IntPtr getHttpResults(IntPtr con);
        
        [DllImport(plfwDLLPath)]
        public static extern int getHttpResultCode(IntPtr hr);

        [DllImport(plfwDLLPath)]
        public static extern int getHttpDataLength(IntPtr hr);
        
        /// <summary>
        /// len is passed separately from output, so output must hold at least len bytes.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern int readHttpData(IntPtr con, int len,[In, Out]  byte[] output);
        
        [DllImport(plfwDLLPath)]
        public static extern int writeHttpData(IntPtr con, int len, [In, Out] byte[] output);
        
        [DllImport(plfwDLLPath)]
        public static extern void deleteHttpResult(IntPtr hr);
        
        /// <summary>
        /// Paired with getHttpParameter, whose val buffer has no length argument of its own.
        /// </summary>
        [DllImport(plfwDLLPath)]
        public static extern int getHttpParameterLength(IntPtr c, string key);
        
        [DllImport(plfwDLLPath)]
        public static extern int getHttpParameter(IntPtr c, string key, [Out] byte[] val);
        
        #endregion
    }
}

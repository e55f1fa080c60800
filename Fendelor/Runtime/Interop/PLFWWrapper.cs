/*
 * Declares static P/Invoke bindings to the single native library named in plfwDLLPath, grouped
 * under the file's own headings from logging to HTTP. The class holds no state and no managed
 * logic: every extern forwards straight to the export named in its EntryPoint. Native objects come
 * back as raw IntPtr values that the caller passes into later calls, and nothing here releases
 * them. Strings cross as ANSI copies and byte arrays as pinned pointers, with no length or handle
 * checks on this side.
 */
using System;
using System.Runtime.InteropServices;

namespace Fendelor.Runtime.Interop
{
    /// <summary>
    /// The library is found through the Windows DLL search on the first call to any extern, not
    /// when the class loads; a missing file throws DllNotFoundException and a missing export
    /// EntryPointNotFoundException at that call.
    /// </summary>
    public class PLFWWrapper
    {
        /// <summary>
        /// Attribute arguments need a compile-time constant, so this stays const; changing it
        /// repoints every import at once.
        /// </summary>
        public const String plfwDLLPath = "PLFWWin32.dll";

        /// <summary>
        /// Without MarshalAs, bool returns and parameters travel as 4-byte Win32 BOOL values, so
        /// any nonzero result reads as true.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "PLFWStartup")]
        public static extern bool PLFWStartup();

        [DllImport(plfwDLLPath, EntryPoint = "PLFWShutdown")]
        public static extern void PLFWShutdown();

        /// <summary>
        /// No import sets SetLastError, so Marshal.GetLastWin32Error is not reliable after these
        /// calls; an error number has to come from a native export such as this one.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getLastError")]
        public static extern int getLastError(IntPtr con);


        //  LOGGING
        [DllImport(plfwDLLPath, EntryPoint = "setLogLocation")]
        public static extern IntPtr setLogLocation(String logLoc);


        /// <summary>
        /// The IntPtr results of these setters pass through untouched; the marshaler never reads or
        /// frees what they point to.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "enableMainLog")]
        public static extern IntPtr enableMainLog(bool state);

        [DllImport(plfwDLLPath, EntryPoint = "setMainLogLevel")]
        public static extern IntPtr setMainLogLevel(int level);

        /// <summary>
        /// The IntPtr log has the same type createLog and createLogEnhanced return, but nothing
        /// here ties them together or checks the value.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "enableLog")]
        public static extern IntPtr enableLog(IntPtr log, bool state);

        [DllImport(plfwDLLPath, EntryPoint = "setLogLevel")]
        public static extern IntPtr setLogLevel(IntPtr log, int level);

        /// <summary>
        /// logPath is copied into a temporary ANSI buffer freed after the call, so native code
        /// cannot keep the pointer, and characters outside the system code page are altered in that
        /// copy.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "createLog")]
        public static extern IntPtr createLog(String logPath);

        [DllImport(plfwDLLPath, EntryPoint = "createLogEnhanced")]
        public static extern IntPtr createLogEnhanced(String logSourceName, String logPath);
        
        /// <summary>
        /// The caller's IntPtr is left as it was after this call; nothing stops it from being
        /// passed again.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "closeLog")]
        public static extern void closeLog(IntPtr log);

        [DllImport(plfwDLLPath, EntryPoint = "logMsg")]
        public static extern void logMsg(IntPtr log, int level, String message);


        // HTTP SERVER PROXY FUNCTIONS
        [DllImport(plfwDLLPath, EntryPoint = "setV2CommProtocol")]
        public static extern void setV2CommProtocol(IntPtr pc, bool flg);

        [DllImport(plfwDLLPath, EntryPoint = "usingV2Protocol")]
        public static extern bool usingV2Protocol(IntPtr pc);

        [DllImport(plfwDLLPath, EntryPoint = "writeHTTPHeaders")]
        public static extern bool writeHTTPHeaders(IntPtr pc);

        [DllImport(plfwDLLPath, EntryPoint = "readHTTPHeaders")]
        public static extern int readHTTPHeaders(IntPtr pc);

        [DllImport(plfwDLLPath, EntryPoint = "writeHTTPStatus")]
        public static extern bool writeHTTPStatus(IntPtr pc, String stat);

        //Connection prototypes
        [DllImport(plfwDLLPath, EntryPoint = "createServerConnection")]
        public static extern IntPtr createServerConnection(String addr, int port, bool ipv6flag, bool sslflg);

        /// <summary>
        /// Connections come back as raw IntPtr, not SafeHandle, so the garbage collector never
        /// releases the native object; only an explicit native call can.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "createClientConnection")]
        public static extern IntPtr createClientConnection(String host, int port, bool sslflg);

        /// <summary>
        /// All seven arguments go by position; proxyUser and proxyPassword are ANSI copies like the
        /// addresses.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "createProxiedConnection")]
        public static extern IntPtr createProxiedConnection(String address, int port, String proxyAddress, int proxyPort,
                                                            String proxyUser, String proxyPassword, bool sslflg);

        [DllImport(plfwDLLPath, EntryPoint = "createUDPConnection")]
        public static extern IntPtr createUDPConnection(String host, int port);

        /// <summary>
        /// destroyConnection and closeConnection take the same handle; what each frees is decided
        /// natively, and neither clears the caller's IntPtr.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "destroyConnection")]
        public static extern void destroyConnection(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "closeConnection")]
        public static extern void closeConnection(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "finishAccept")]
        public static extern void finishAccept(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "sendSystemCommand")]
        public static extern void sendSystemCommand(IntPtr handle, int command, int value);

        [DllImport(plfwDLLPath, EntryPoint = "setBPS")]
        public static extern void setBPS(IntPtr handle, int value);

        [DllImport(plfwDLLPath, EntryPoint = "listenForConnection")]
        public static extern IntPtr listenForConnection(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "establishConnectionWithClient")]
        public static extern bool establishConnectionWithClient(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "establishConnectionWithServer")]
        public static extern bool establishConnectionWithServer(IntPtr handle,
                                    String servGroup, int cryptoType, String cryptoLibName);

        /// <summary>
        /// b carries no length: the array is pinned and its address passed, so native writes land
        /// in it directly and it must already be big enough for them.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getAddress")]
        public static extern void getAddress(IntPtr handle, byte[] b);

        //Message prototypes
        [DllImport(plfwDLLPath, EntryPoint = "recvMessage")]
        public static extern IntPtr recvMessage(IntPtr handle);

        /// <summary>
        /// msg has the same IntPtr type that createMessage and recvMessage return.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "sendMessage")]
        public static extern bool sendMessage(IntPtr handle, IntPtr msg);

        [DllImport(plfwDLLPath, EntryPoint = "replyMessage")]
        public static extern bool replyMessage(IntPtr handle, IntPtr msg);

        [DllImport(plfwDLLPath, EntryPoint = "createMessage")]
        public static extern IntPtr createMessage();

        [DllImport(plfwDLLPath, EntryPoint = "destroyMessage")]
        public static extern void destroyMessage(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "getMessageType")]
        public static extern uint getMessageType(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "getServiceSelector")]
        public static extern uint getServiceSelector(IntPtr handle);

        [DllImport(plfwDLLPath, EntryPoint = "getMessageLength")]
        public static extern uint getMessageLength(IntPtr handle);

        /// <summary>
        /// As with getAddress, b is filled through a pinned pointer with no size passed.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getMessageData")]
        public static extern void getMessageData(IntPtr handle, byte[] b);

        [DllImport(plfwDLLPath, EntryPoint = "getSession")]
        public static extern void getSession(IntPtr handle, byte[] b);

        /// <summary>
        /// UInt32 and uint are the same type; the mixed spellings change nothing.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "setMessageType")]
        public static extern void setMessageType(IntPtr handle, UInt32 t);

        [DllImport(plfwDLLPath, EntryPoint = "setServiceSelector")]
        public static extern void setServiceSelector(IntPtr handle, UInt32 s);

        /// <summary>
        /// len must not exceed b.Length, and nothing on this side enforces that.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "setMessageData")]
        public static extern void setMessageData(IntPtr handle, byte[] b, int len);

        [DllImport(plfwDLLPath, EntryPoint = "setSession")]
        public static extern void setSession(IntPtr handle, byte[] b);

        /// <summary>
        /// name goes as raw bytes, not a marshaled String, so no encoding conversion or terminating
        /// zero is added for it.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "advertiseService")]
        public static extern void advertiseService(UInt32 ssel, byte[] name);

        //file prototypes
        [DllImport(plfwDLLPath, EntryPoint = "compressBTB")]
        public static extern uint compressBTB(byte[] src, byte[] dst, UInt32 len);

        /// <summary>
        /// As in compressBTB, a single UInt32 len is passed for two pinned arrays, and the uint
        /// result comes back unchanged.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "uncompressBTB")]
        public static extern uint uncompressBTB(byte[] src, byte[] dst, UInt32 len);

        [DllImport(plfwDLLPath, EntryPoint = "compressBTF")]
        public static extern uint compressBTF(byte[] buf, UInt32 len, String file);

        [DllImport(plfwDLLPath, EntryPoint = "uncompressFTB")]
        public static extern uint uncompressFTB(String file, byte[] dst, UInt32 len);

        [DllImport(plfwDLLPath, EntryPoint = "compressFTF")]
        public static extern uint compressFTF(String src, String dst);

        [DllImport(plfwDLLPath, EntryPoint = "uncompressFTF")]
        public static extern uint uncompressFTF(String src, String dst);

        /// <summary>
        /// Only buf carries data, so whatever the export writes back can land only there; key
        /// crosses as an ANSI copy.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "decryptBuffer")]
        public static extern int decryptBuffer(byte[] buf, int len, String key);

        [DllImport(plfwDLLPath, EntryPoint = "encryptBuffer")]
        public static extern int encryptBuffer(byte[] buf, int len, String key);


        /// <summary>
        /// Here the key is a byte[] sent as-is, and output gets its own array ebuf, which must
        /// already be sized by the caller.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "encryptBuf")]
        public static extern uint encryptBuf(byte[] buf, byte[] ebuf, UInt32 len, byte[] key);

        [DllImport(plfwDLLPath, EntryPoint = "decryptBuf")]
        public static extern uint decryptBuf(byte[] buf, byte[] dbuf, UInt32 len, byte[] key);


        [DllImport(plfwDLLPath, EntryPoint = "encryptFile")]
        public static extern bool encryptFile(String file, String efile, String pubkeyf);

        [DllImport(plfwDLLPath, EntryPoint = "decryptFile")]
        public static extern bool decryptFile(String file, String dfile, String privkeyf);

        [DllImport(plfwDLLPath, EntryPoint = "genKeys")]
        public static extern bool genKeys(String pubkeyf, String privkeyf);

        //File Transfer Protocol prototypes
        [DllImport(plfwDLLPath, EntryPoint = "startFileTransferService")]
        public static extern UInt32 startFileTransferService();

        [DllImport(plfwDLLPath, EntryPoint = "getRemoteFile")]
        public static extern bool getRemoteFile(String host, String rpath, String lpath);

        [DllImport(plfwDLLPath, EntryPoint = "putRemoteFile")]
        public static extern bool putRemoteFile(String host, String rpath, String lpath);

        /// <summary>
        /// buffer is pinned with no length passed, so it must be allocated for the start-to-end
        /// range before the call.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getRemoteFilePart")]
        public static extern bool getRemoteFilePart(String host, String rpath, int start, int end, byte[] buffer);

        [DllImport(plfwDLLPath, EntryPoint = "appendRemoteFile")]
        public static extern bool appendRemoteFile(String host, String rpath, byte[] buffer, int length);

        /// <summary>
        /// The IntPtr result points at native data whose layout this class does not declare;
        /// reading it needs Marshal methods and that layout.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getRemoteFileInfo")]
        public static extern IntPtr getRemoteFileInfo(String host, String rpath);

        [DllImport(plfwDLLPath, EntryPoint = "getLocalFileInfo")]
        public static extern IntPtr getLocalFileInfo(String lpath);

        //System Update Language prototypes
        [DllImport(plfwDLLPath, EntryPoint = "openDB")]
        public static extern IntPtr openDB(String dbName);

        [DllImport(plfwDLLPath, EntryPoint = "closeDB")]
        public static extern bool closeDB(IntPtr dbh);

        [DllImport(plfwDLLPath, EntryPoint = "realizeDB")]
        public static extern bool realizeDB();

        [DllImport(plfwDLLPath, EntryPoint = "doQuery")]
        public static extern bool doQuery(IntPtr dbHandle, String query);

        //Configuration Repository prototypes
        [DllImport(plfwDLLPath, EntryPoint = "createConfigRepository")]
        public static extern bool createConfigRepository(String repoName);

        [DllImport(plfwDLLPath, EntryPoint = "createApplicationEntry")]
        public static extern bool createApplicationEntry(String repoName, String name);

        [DllImport(plfwDLLPath, EntryPoint = "deleteApplicationEntry")]
        public static extern bool deleteApplicationEntry(String repoName, String name);

        [DllImport(plfwDLLPath, EntryPoint = "createConfigString")]
        public static extern bool createConfigString(String repoName, String application, String key, String xvalue);

        /// <summary>
        /// The result is a native pointer, not a marshaled string, so the marshaler neither
        /// converts nor frees it; stringLength is written back after the call.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getConfigString")]
        public static extern IntPtr getConfigString(String repoName, String application, String key, out uint stringLength);

        [DllImport(plfwDLLPath, EntryPoint = "setConfigString")]
        public static extern bool setConfigString(String repoName, String application, String key, String xvalue);

        /// <summary>
        /// blobSize travels beside the pinned blob and is not checked against blob.Length.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "createConfigBlob")]
        public static extern bool createConfigBlob(String repoName, String application, String key, byte[] blob, uint blobSize);

        [DllImport(plfwDLLPath, EntryPoint = "setConfigBlob")]
        public static extern bool setConfigBlob(String repoName, String application, String key, byte[] blob, uint blobSize);

        [DllImport(plfwDLLPath, EntryPoint = "getConfigBlob")]
        public static extern IntPtr getConfigBlob(String repoName, String application, String key, out uint blobSize);

        /// <summary>
        /// Takes an IntPtr, the type getConfigString and getConfigBlob return; with no return
        /// value, the caller gets no confirmation.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "deleteConfigItem")]
        public static extern void deleteConfigItem(IntPtr blob);

        /// <summary>
        /// dest must already hold blobSize bytes; it is pinned, so what the export copies is
        /// visible afterwards.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "copyConfigItem")]
        public static extern void copyConfigItem(IntPtr blob, byte[] dest, uint blobSize);

        //Serial Number prototypes
        [DllImport(plfwDLLPath, EntryPoint = "validateSerialNumber")]
        public static extern bool validateSerialNumber(String Serial, uint Cookie, byte[] acctname,
            out uint m_AgentCount, out uint m_Product, out int month, out int day, out int year);

        //HTTP/Proxy prototypes
        [DllImport(plfwDLLPath, EntryPoint = "httpWriteHeaders")]
        public static extern bool httpWriteHeaders(IntPtr con, String service, String method, String urlparms,
                                                    int cl, String user, String password);

        /// <summary>
        /// The result is a second IntPtr, separate from con, with the same type the result calls
        /// below take.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getHttpResults")]
        public static extern IntPtr getHttpResults(IntPtr con);

        [DllImport(plfwDLLPath, EntryPoint = "getHttpResultCode")]
        public static extern int getHttpResultCode(IntPtr hr);

        [DllImport(plfwDLLPath, EntryPoint = "getHttpDataLength")]
        public static extern int getHttpDataLength(IntPtr hr);

        /// <summary>
        /// len is not checked against output.Length; the pinned array shows whatever the export
        /// writes into it.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "readHttpData")]
        public static extern int readHttpData(IntPtr con, int len, byte[] output);

        [DllImport(plfwDLLPath, EntryPoint = "writeHttpData")]
        public static extern int writeHttpData(IntPtr con, int len, byte[] output);

        [DllImport(plfwDLLPath, EntryPoint = "deleteHttpResult")]
        public static extern void deleteHttpResult(IntPtr hr);

        [DllImport(plfwDLLPath, EntryPoint = "getHttpParameterLength")]
        public static extern int getHttpParameterLength(IntPtr c, String key);

        /// <summary>
        /// key goes as ANSI text and val gets no size, so it has to be allocated before the call.
        /// </summary>
        [DllImport(plfwDLLPath, EntryPoint = "getHttpParameter")]
        public static extern int getHttpParameter(IntPtr c, String key, byte[] val);

    }
}

using System;
using System.Linq;
using System.Text;
using Fendelor.Runtime.Interop;
using Fendelor.Logging;
using System.Configuration;
using System.IO;
using Fendelor.Processes;
using Fendelor.Tuple;
using System.Web;
using System.Globalization;

namespace Fendelor.Security.Cryptography.Providers
{
	/// <summary>
	/// This routine provides for the RSA encryption on data blobs.  The data is always passed as a string
	/// and converted to a binary representation before encryption.  Limitation - cannot encrypt binary data
	/// which doesn't convert cleanly to Unicode as it's representation during processing.
	/// </summary>
	public class RSAProvider
	{
		/// <summary>
		/// Forcing 32bit encryption only effects attempts from within 64bit applications.
		/// </summary>
		/// <value></value>
		public bool Force32BitEncryption { get; set; }

		/// <summary>
		/// Checks the config file settings for the path to the 32bit encryption library.
		/// Throws an exception if the setting is not present, or the file can not be found.
		/// </summary>
		private string CommandAppPath
		{
			get
			{
				// A value starting with / or ~ is treated as a web-app virtual path and is mapped
				// only inside an HTTP request. Outside a request it is checked as given.
				string commandAppPath = ConfigurationManager.AppSettings["CommandEncryptionPath"];
				if (string.IsNullOrEmpty(commandAppPath))
				{
					throw new InvalidOperationException("CommandEncryptionPath must be defined in the configuration file.");
				}

				if (commandAppPath.StartsWith("/") || commandAppPath.StartsWith("~"))
				{
					if (HttpContext.Current != null && HttpContext.Current.Server != null)
					{
						commandAppPath = HttpContext.Current.Server.MapPath(commandAppPath);
					}
				}
				// The path is looked up again on every access, so each encrypt or decrypt call
				// checks that the file exists.
				if (!File.Exists(commandAppPath))
				{
					throw new FileNotFoundException("The CommandEncryptionPath defined in the configuration file was invalid.", commandAppPath);
				}

				return commandAppPath;
			}
		}

		/// <summary>
		/// Wraps a value in quotes so that it reaches the external application as a single argument.
		/// </summary>
		/// <param name="argument">the value to quote</param>
		private static string QuoteArgument(string argument)
		{
			// A null argument becomes an empty quoted argument, so the position of the later
			// arguments stays the same.
			if (argument == null)
			{
				return "\"\"";
			}

			StringBuilder quoted = new StringBuilder("\"");
			int backslashes = 0;
			foreach (char c in argument)
			{
				// Backslashes are counted rather than written right away, because how many to emit
				// depends on what follows them.
				if (c == '\\')
				{
					backslashes++;
					continue;
				}
				if (c == '"')
				{
					// Backslashes before a quote are doubled and one more escapes the quote. For
					// example, a\" becomes a\\\".
					quoted.Append('\\', backslashes * 2 + 1);
				}
				else
				{
					quoted.Append('\\', backslashes);
				}
				backslashes = 0;
				quoted.Append(c);
			}
			// Trailing backslashes are doubled so the closing quote is not escaped. For example,
			// c:\dir\ becomes "c:\dir\\".
			quoted.Append('\\', backslashes * 2);
			quoted.Append('"');
			return quoted.ToString();
		}

		/// <summary>
		/// This routine passes the provided encryption method to an external application.  While it isn't
		/// as efficient as the native calls, it's more efficient than writing a 32bit service to wrap
		/// calls to our library.
		/// This routine expects an output in the format CommandResult|CommandEncryptedValue.  
		/// For an example of the format, see OSArchitecture.cs
		/// </summary>
		/// <param name="value">the value to encrypt</param>
		/// <param name="key">the encryption key</param>
		private string CommandEncrypt(string value, string key)
		{
			string returnValue = string.Empty;
			// The helper gets 5000 ms. A false First value means failure, and Second then holds
			// the error text.
			Pair<bool, string> results = Cmd.Run(CommandAppPath, string.Format(CultureInfo.InvariantCulture, "/key:{0} /value:{1}", QuoteArgument(key), QuoteArgument(value)), 5000);
			if (results.First == true)
			{
				returnValue = results.Second;
				if (!string.IsNullOrEmpty(returnValue))
				{
					// Removes the newline(s) the helper writes after its output.
					returnValue = returnValue.TrimEnd(Environment.NewLine.ToCharArray());
				}
			}
			else
			{
				throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Unable to encrypt via the 32bit command line utility. The exception was \"{0}\".", results.Second));
			}
			return returnValue;
		}

		/// <summary>
		/// This routine passes the provided decryption method to an external application.  While it isn't
		/// as efficient as the native calls, it's more efficient than writing a 32bit service to wrap
		/// calls to our library.
		/// This routine expects an output in the format CommandResult|CommandDecryptedValue.  
		/// For an example of the format, see OSArchitecture.cs
		/// </summary>
		/// <param name="value">the value to encrypt</param>
		/// <param name="key">the encryption key</param>
		private string CommandDecrypt(string value, string key)
		{
			string returnValue = string.Empty;
			// Same as CommandEncrypt except for /method:decrypt; encrypt is the mode used when the
			// method is left out.
			Pair<bool, string> results = Cmd.Run(CommandAppPath, string.Format(CultureInfo.InvariantCulture, "/method:decrypt /key:{0} /value:{1}", QuoteArgument(key), QuoteArgument(value)), 5000);
			if (results.First == true)
			{
				returnValue = results.Second;
				if (!string.IsNullOrEmpty(returnValue))
				{
					returnValue = returnValue.TrimEnd(Environment.NewLine.ToCharArray());
				}
			}
			else
			{
				throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Unable to decrypt via the 32bit command line utility. The exception was \"{0}\".", results.Second));
			}
			return returnValue;
		}

		/// <summary>
		/// This routine wraps our library.  It will not work if called from within a 64bit process.
		/// Doing so will result in the process instantly crashing with an encryption error or
		/// a BadImageFormatException will be thrown.
		/// </summary>
		/// <param name="value">the value to encrypt</param>
		/// <param name="key">the encryption key</param>
		private string WrapperEncrypt(string value, string key)
		{
			uint outputLength = 0;

			bool libInitialized = false;
			byte[] outputBuffer = null;
			try
			{
				//Convert the inputs to byte arrays so they can be passed to PLFW
				byte[] keyBuf = Encoding.Default.GetBytes(key);
				// The plaintext is sent as UTF-16 bytes, so WrapperDecrypt must decode with
				// Encoding.Unicode.
				byte[] inputBuf = Encoding.Unicode.GetBytes(value);

				//Create the outputBuffer with a buffer of a size 2 * the input just to be safe...
				outputBuffer = new byte[inputBuf.Length * 2];

				//Call the appropriate wrapper for the 32 or 64 bit version of the library
				if (IntPtr.Size == 8)
				{
					libInitialized = PLFWWrapper64.PLFWStartup();
					// Input and output use separate buffers here. The output is twice the size of
					// the input.
					outputLength = PLFWWrapper64.encryptBuf(inputBuf, outputBuffer, (uint)inputBuf.Length, keyBuf);
				}
				else
				{
					libInitialized = PLFWWrapper.PLFWStartup();
					outputLength = PLFWWrapper.encryptBuf(inputBuf, outputBuffer, (uint)inputBuf.Length, keyBuf);
				}
			}
			catch (Exception ex)
			{
				Logger.Log(LogLevel.Error, ex);
				throw;
			}
			finally
			{
				if (libInitialized)
				{
					if (IntPtr.Size == 8)
					{
						PLFWWrapper64.PLFWShutdown();
					}
					else
					{
						PLFWWrapper.PLFWShutdown();
					}
				}
			}

			// Only the byte count the native call returned is encoded.
			return Convert.ToBase64String(outputBuffer, 0, (int)outputLength);
		}

		/// <summary>
		/// This routine wraps our library.  It will not work if called from within a 64bit process.
		/// Doing so will result in the process instantly crashing with an encryption error or
		/// a BadImageFormatException will be thrown.
		/// </summary>
		/// <param name="value">the value to encrypt</param>
		/// <param name="key">the encryption key</param>
		private string WrapperDecrypt(string value, string key)
		{
			uint outputLength = 0;
			bool libInitialized = false;
			byte[] outputBuffer = null;
			byte[] keyBuf, inputBuf;

			try
			{
				//Convert the inputs to byte arrays so they can be passed to PLFW
				keyBuf = Encoding.Default.GetBytes(key);
				inputBuf = Convert.FromBase64String(value);

				//Create the outputBuffer with a buffer of a size 2 * the input just to be safe...
				outputBuffer = new byte[inputBuf.Length * 2];

				//Call the appropriate wrapper for the 32 or 64 bit version of the library
				if (IntPtr.Size == 8)
				{
					libInitialized = PLFWWrapper64.PLFWStartup();
					outputLength = PLFWWrapper64.decryptBuf(inputBuf, outputBuffer, (uint)inputBuf.Length, keyBuf);
				}
				else
				{
					libInitialized = PLFWWrapper.PLFWStartup();
					outputLength = PLFWWrapper.decryptBuf(inputBuf, outputBuffer, (uint)inputBuf.Length, keyBuf);
				}
			}
			catch (Exception ex)
			{
				Logger.Log(LogLevel.Error, ex);
				throw;
			}
			finally
			{
				if (libInitialized)
				{
					if (IntPtr.Size == 8)
					{
						PLFWWrapper64.PLFWShutdown();
					}
					else
					{
						PLFWWrapper.PLFWShutdown();
					}
				}
			}

			// Decodes UTF-16 to match WrapperEncrypt, then strips trailing NULs.
			return Encoding.Unicode.GetString(outputBuffer, 0, (int)outputLength).TrimEnd('\0');
		}

		/// <summary>
		/// Returns an Base64 encoded encrypted value.  If running under a 64bit process an external command line will
		/// be used. 
		/// </summary>
		/// <param name="value">The value to encrypt. Can be string.Empty or null</param>
		/// <param name="key">The key to use for encryption.</param>
		/// <returns></returns>
		public string Encrypt(string value, string key)
		{
			string returnValue = string.Empty;
			// Null or empty input returns string.Empty without calling the native library.
			if (!string.IsNullOrEmpty(value))
			{
				//If not 64bit or force32bit encrypt
				if (IntPtr.Size == 8)
				{
					if (Force32BitEncryption)
					{
						returnValue = CommandEncrypt(value, key);
					}
					else
					{
						BlowfishProvider crypto = new BlowfishProvider();
						returnValue = crypto.Encrypt(value, key);
					}
				}
				else
				{
					//32 Bit as well
					returnValue = WrapperEncrypt(value, key);
				}
			}
			return returnValue;
		}

		/// <summary>
		/// Returns an Base64 encoded decrypted value.  If running under a 64bit process an external command line will
		/// be used. 
		/// </summary>
		/// <param name="value">The value to decrypt.</param>
		/// <param name="key">The key to use for decryption.</param>
		/// <returns></returns>
		public string Decrypt(string value, string key)
		{
			string returnValue = string.Empty;
			// Null or empty input returns string.Empty.
			if (!string.IsNullOrEmpty(value))
			{
				//If not 64bit or force32bit decrypt
				if (IntPtr.Size == 8)
				{
					if (Force32BitEncryption)
					{
						returnValue = CommandDecrypt(value, key);
					}
					else
					{
						BlowfishProvider crypto = new BlowfishProvider();
						returnValue = crypto.Decrypt(value, key);
					}
				}
				else
				{
					//32 Bit as well.
					returnValue = WrapperDecrypt(value, key);
				}
			}
			return returnValue;
		}
	}
}

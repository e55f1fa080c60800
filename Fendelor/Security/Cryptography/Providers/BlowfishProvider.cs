using System;
using System.Collections.Generic;
using System.Text;
using Fendelor.Runtime.Interop;

namespace Fendelor.Security.Cryptography.Providers
{
	/// <summary>
	/// The BlowfishCrypto class provides encryption routines using the Blowfish symmetric encryption algorithm
	/// At this time there is no SODA analog to this class, so the Encrypt/Decrypt routines may take liberties
	/// in the method they find most efficient to accomplish the desired encryption, so long as the consumer
	/// can still call that routine on the data to decipher it.
	/// </summary>
	public class BlowfishProvider : ICryptoProvider
	{
		#region public functions
		/// <summary>
		/// Encrypts the provided binary data using the provided key.  Check to be sure buffers are long enough...
		/// </summary>
		/// <param name="value">the value to be encrypted</param>
		/// <param name="key">the cryptographic key to use</param>
		/// <returns>the encrypted data</returns>
		public string Encrypt(string value, string key)
		{
			// Stays 0 if the native call throws, but the rethrow means the Base64 conversion at
			// the end is never reached in that case.
			int outputLength = 0;

			bool libInitialized = false;
			byte[] outputBuffer = null;
			try
			{
				//Convert the inputs to byte arrays so they can be passed to PLFW
				byte[] inputBuf = Encoding.Default.GetBytes(value);

				//Create the outputBuffer with a buffer of a size 2 * the input just to be safe...
				outputBuffer = new byte[inputBuf.Length * 2];
				// encryptBuffer works in place, so the plaintext is copied into the larger buffer
				// and the extra half is headroom for output growth. For example, 10 input bytes
				// give a 20-byte buffer.
				inputBuf.CopyTo(outputBuffer, 0);
				
				//Call the appropriate wrapper for the 32 or 64 bit version of the library
                if (IntPtr.Size == 8)
                {
                    // Startup and shutdown wrap each call, so every encryption initializes the
                    // library once and releases it once.
                    libInitialized = PLFWWrapper64.PLFWStartup();
                    outputLength = PLFWWrapper64.encryptBuffer(outputBuffer, inputBuf.Length, key);
                }
                else
                {
                    libInitialized = PLFWWrapper.PLFWStartup();
				    outputLength = PLFWWrapper.encryptBuffer(outputBuffer, inputBuf.Length, key);
                }
			}
			catch (Exception)
			{
				// Rethrows unchanged so the finally block still shuts the library down.
				throw;
			}
			finally
			{
				// Shutdown is skipped when startup failed or threw, which keeps the startup and
				// shutdown calls balanced.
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

			// Only the first outputLength bytes are ciphertext; the rest of the buffer is unused
			// headroom.
			return Convert.ToBase64String(outputBuffer, 0, outputLength);
		}

		/// <summary>
		/// Decrypts the provided binary data using the provided key.  Check to be sure buffers are long enough...
		/// </summary>
		/// <param name="value">the value to be decrypted</param>
		/// <param name="key">the cryptographic key to use</param>
		/// <returns>the decrypted data</returns>
		public string Decrypt(string value, string key)
		{
			int outputLength = 0;
			bool libInitialized = false;
			byte[] outputBuffer = null;
			byte[] inputBuf;
			try
			{
				//Convert the inputs to byte arrays so they can be passed to PLFW
				inputBuf = Convert.FromBase64String(value);

				//Create the outputBuffer with a buffer of a size 2 * the input just to be safe...
				outputBuffer = new byte[inputBuf.Length * 2];
				// Decryption is also in place. The buffer is twice the size of the Base64-decoded
				// ciphertext.
				inputBuf.CopyTo(outputBuffer, 0);
				
				//Call the appropriate wrapper for the 32 or 64 bit version of the library
				if (IntPtr.Size == 8)
				{
					libInitialized = PLFWWrapper64.PLFWStartup();
                    outputLength = PLFWWrapper64.decryptBuffer(outputBuffer, inputBuf.Length, key);
				}
				else
				{
					libInitialized = PLFWWrapper.PLFWStartup();
                    outputLength = PLFWWrapper.decryptBuffer(outputBuffer, inputBuf.Length, key);
				}
			}
			catch (Exception)
			{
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

			// Encoding.Default must match the encoding Encrypt used. Trailing NULs left by the
			// native side are removed.
			return Encoding.Default.GetString(outputBuffer, 0, outputLength).TrimEnd('\0');
		}
		#endregion
	}
}

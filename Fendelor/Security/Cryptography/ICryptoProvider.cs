/*
 * String encryption and decryption, each taking the value and a key.
 */
namespace Fendelor.Security.Cryptography
{
	public interface ICryptoProvider
	{
		string Encrypt(string value, string key);
		string Decrypt(string value, string key);
	}
}

namespace Fendelor.DirectoryServices.Users
{
	public enum PasswordFlag
	{
		/// <summary>
		/// Bits of the WinNT UserFlags value, tested with a bitwise AND.
		/// </summary>
		PasswordNeverExpires = 0x10000, // value as hex
		PasswordCantChange = 0x40	// value as hex
	}
}

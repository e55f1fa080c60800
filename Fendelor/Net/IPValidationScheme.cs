/*
 * Selects how IP address patterns are matched; each member's trailing comment shows sample input.
 */
namespace Fendelor.Net
{
	public enum IPValidationScheme
	{
		Standard,			//	192.168.1.1, fe80::20f:47ff:3232:3232
		Wildcards,			//	192.168.1.*, 192.168.*.*, 192.168.**
		WildcardsByOctet,	//	192.168.1.*, 192.168.*.*, 192.*.*.*
		NMap				//	192.168.1.1-254, 192.168.22,33,44.-100
	}
}

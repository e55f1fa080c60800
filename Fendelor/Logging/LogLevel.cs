/*
 * Severity values given to Logger.Log, from Information (0) to Error (3).
 */
namespace Fendelor.Logging
{
	public enum LogLevel
	{
		Information,
		Debug,
		Warning,
		Error
	}
}

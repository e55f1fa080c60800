namespace Fendelor.Security
{
	/// <summary>
	/// The different types of logon sessions that can be opened with the logon API
	/// </summary>
	public enum LogonSessionType : uint
	{
		// this is a normal logon, all login sessions are of this type, unless explictly opened as a different type
		Interactive = 2,

		// Network logins are normally done for access to resources via a share. When a logon type of Network is done, a pseudo logon is done 
		// and the user does not really log on. You cannot open an interactive windows station and a desktop, since the user is not really 
		// logged in at all. This type can be used to verify user credentials, as well as checking user group membership. 
		Network = 3,

		// usually not used. even the system uses interactive for batch processing.
		Batch = 4,

		// local system account is treated as the service logon type. Normally LocalSystem, LocalService and NetworkService are used for this logon type
		Service = 5,

		// this is always a network logon. Normally used when a user logs onto a machine to view resources on another machine via a share, as well as to 
		// process IIS requests. when clear text network login is done, the password is checked and also stored in the LSA credential so that the user does 
		// not have to re-enter the credential when accessing network resources
		NetworkCleartext = 8,
	
		// this is NOT a logon type. It basically lets you append a new credential without doing a logon or using existing credential.  
		// Another way of using this logon type is to use LOGON32_LOGON_NETWORK to authenticate the user and check-group.
		// then use this type to append the newly created credential into the current thread. This is useful in a way the the server 
		// does not really need the password except in the initial check and may reduce the risk of password trapping. The use of this type 
		// requires all client and server to be in the same domain for DES encryptions to work.
		NewCredentials = 9
	}
}

/*
 * Declares the COM interface of the IIS metabase admin object, used by MSAdminBaseClass to open
 * keys under /LM, read and write data items through METADATA_RECORD, and save changes with
 * SaveData. In a COM import the declaration order fixes each method's vtable slot. The methods
 * declared without parameters hold the positions of entries around the ones that are called, which
 * keeps OpenKey, CloseKey and SaveData on their slots.
 */
using System;
using System.Runtime.InteropServices; 

namespace Windows.Services.Iis.Metabase 
{
	[ComImport]
	[Guid("70B51430-B6CA-11d0-B9B9-00A0C922E750")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	internal interface  IMSAdminBase 
	{
		void	AddKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String	pszMDPath);
		void	DeleteKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String	pszMDPath);
		void	DeleteChildKeys(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String	pszMDPath);
		void	EnumKeys();
		void	CopyKey(IntPtr hMDSourceHandle, [MarshalAs(UnmanagedType.LPWStr)] String pszMDSourcePath, IntPtr hMDDestHandle, [MarshalAs(UnmanagedType.LPWStr)] String	pszMDDestPath, bool bMDOverwriteFlag, bool bMDCopyFlag);
		void	RenameKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String	pszMDPath, [MarshalAs(UnmanagedType.LPWStr)] String	pszMDNewName);

		void	SetData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String pszMDPath, ref METADATA_RECORD pmdrMDData);
		/// <summary>
		/// When the record's buffer is too small the call fails with 0x8007007A and
		/// pdwMDRequiredDataLen gives the size needed; GetMetabaseData then allocates that size and
		/// retries once.
		/// </summary>
		void	GetData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] string pszMDPath, [MarshalAs(UnmanagedType.Struct)] ref METADATA_RECORD pmdrMDData, out uint pdwMDRequiredDataLen);

		void	DeleteData(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String pszMDPath, uint dwMDIdentifier,	uint dwMDDataType);	
		void	EnumData();		
		void	GetAllData();
		void	DeleteAllData();
		void	CopyData();
		void	GetDataPaths();

		void	OpenKey(IntPtr hMDHandle, [MarshalAs(UnmanagedType.LPWStr)] String pszMDPath, uint dwMDAccessRequested, uint dwMDTimeOut,	out IntPtr phMDNewHandle);
		void	CloseKey(IntPtr	hMDHandle);
		void	ChangePermissions(IntPtr hMDHandle, uint dwMDTimeOut,	uint dwMDAccessRequested);
		void	SaveData();
		void	GetHandleInfo();
		void	GetSystemChangeNumber();
		void	GetDataSetNumber();
		void	SetLastChangeTime();
		void	GetLastChangeTime();
		void	KeyExchangePhase1();
		void	KeyExchangePhase2();
		void	Backup();
		void	Restore();
		void	EnumBackups();
		void	DeleteBackup();
		void	UnmarshalInterface();
		void	GetServerGuid();
	}
}

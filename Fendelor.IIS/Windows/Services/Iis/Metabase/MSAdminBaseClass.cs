using System;
using System.Collections;
using System.Text; 
using System.Runtime.InteropServices; 

namespace Windows.Services.Iis.Metabase
{

	/// <summary>Defines attributes for a metabase key or a data item.</summary>
	public enum METADATA_ATTRIBUTES : uint
	{
		/// <summary>
		/// Bit flags that may be combined, for example INHERIT | SECURE = 5.
		/// </summary>
		METADATA_NO_ATTRIBUTES = 0,
		METADATA_INHERIT = 1,
		METADATA_PARTIAL_PATH = 2,
		METADATA_SECURE = 4,
		METADATA_REFERENCE = 8,
		METADATA_VOLATILE	= 16,
		METADATA_ISINHERITED = 32, 
		METADATA_INSERT_PATH = 64, 
		METADATA_LOCAL_MACHINE_ONLY = 128, 
		METADATA_NON_SECURE_ONLY = 256
	}

	/// <summary>Defines data types for metabase data items.</summary>
	public enum METADATA_TYPES : uint
	{
		/// <summary>
		/// On a read, ALL_METADATA accepts any stored type. The type actually found is written back
		/// into the record.
		/// </summary>
		ALL_METADATA = 0,
		DWORD_METADATA, 
		STRING_METADATA, 
		BINARY_METADATA, 
		EXPANDSZ_METADATA, 
		MULTISZ_METADATA,  
		INVALID_END_METADATA
	}

	/// <summary>Defines valid user types for metabase data items. Generally used together with METADATA_AUTHORIZATION attributes, to define access levels.</summary>
	public enum METADATA_USER_TYPE : uint
	{
		IIS_MD_UT_SERVER = 1,
		IIS_MD_UT_FILE = 2,
		IIS_MD_UT_WAM	= 100,
		ASP_MD_UT_APP = 101,
		IIS_MD_UT_END_RESERVED	= 2000
	}

	/// <summary>Provides information on open handles to the IIS Administration Base. Used internally in the Adminisration Base interface implementation.</summary>
	public struct METADATA_HANDLE_INFO 
	{
		public uint dwMDPermissions;
		public uint dwMDSystemChangeNumber;
	}

	/// <summary>Specifies the data for a metabase data item. This is fundamental to most administrtion objects.</summary>
	public struct METADATA_RECORD
	{
		/// <summary>The metabase property identifier of the data. For example, each IIsWebVirtualDir has a UNCPassword property identifier of 7.</summary>
		public uint dwMDIdentifier;

		/// <summary>(See METADATA_ATTRIBUTES enumeration for more info) - Attributes of the metabase property. Any combination of the METADATA_ATTRIBUTES values can be performed.</summary>
		public uint dwMDAttributes;

		/// <summary>(See METADATA_USER_TYPE enumeration for more info) - The user type associated with the metabase property. User type specifies who is allowed to read, delete, or modify a piece of metadata. Metadata with user types METADATA_SERVER, METADATA_FILE, or METADATA_WAM should not be changed. Use of one of the other values for this field may cause errors.</summary>
		public uint dwMDUserType;

		/// <summary>(See METADATA_TYPES enumeration for more info) - The data type of the metabase property. For multistring data types, use a multistring ( { "str1", "str2" } )</summary>
		public uint dwMDDataType;

		/// <summary>The length of the value field.</summary>
		public uint dwMDDataLen;

		/// <summary>The metabase data to send to or receive from the metabase.</summary>
		public IntPtr pbMDData;

		/// <summary>Unused. Must be zero.</summary>
		public uint dwMDDataTag;
	}

	/// <summary>Provides native Win32 API wrappers exposed as IIS Administrative Base interface.</summary>
	[Guid("479ED58D-2833-4078-9401-7535B182B6A8")]
	[ProgId("IIS.MSAdminBase")]
	public class MSAdminBaseClass
	{
		#region /* Internal Consts/variables */

		private const uint METADATA_MAX_NAME_LEN = 256;
		private const uint METADATA_PERMISSION_READ = 0x00000001;
		private const uint METADATA_PERMISSION_WRITE = 0x00000002;
		private const uint METADATA_MASTER_ROOT_HANDLE = 0;

		private IMSAdminBase adminBaseInterface; 
	
		#endregion /* Internal Consts/variables */

		/// <summary>Provides instance access to the Administration Base interface calls and operations.</summary>
		public MSAdminBaseClass()
		{
			MSAdminBase activator = new MSAdminBase(); 
			adminBaseInterface = ((IMSAdminBase)(activator));
		}

		/// <summary>Reads a data item from the metabase.</summary>
		/// <param name="metabaseDataId">Specifies the ID of the metadata to be read.</param>
		/// <param name="metabaseDataPath">Specifies the path to the metabase target object containing the data item.</param>
		/// <returns>Returns metabase data in the form of a string, uint, byte array, or an array of strings; null when the path or value does not exist.</returns>
		public Object GetMetabaseData(uint metabaseDataId, string metabaseDataPath) 
		{
			// setup and define the metadata structure.
			METADATA_RECORD record = new METADATA_RECORD();  

			// specify the target metadata property.
			record.dwMDIdentifier = metabaseDataId; 

			// With INHERIT, a value that is not set on the path itself is returned from the
			// nearest parent key.
			record.dwMDAttributes = (uint)METADATA_ATTRIBUTES.METADATA_INHERIT;

			record.dwMDUserType = (uint)METADATA_USER_TYPE.IIS_MD_UT_SERVER;
		
			record.dwMDDataType = (uint)METADATA_TYPES.ALL_METADATA;

			record.pbMDData = IntPtr.Zero;

			// will hold the calculated return value for the metabase read.
			object retData = null;
	
			// will hold our handle from the OpenKey call.
			IntPtr mdHandle = new IntPtr(0);

			// The key is opened at /LM under the master root with a 20 ms timeout, so
			// metabaseDataPath is relative to /LM.
			try
			{
				// Our current, temporary metabase root handle.
				IntPtr mdMasterHandle = new IntPtr(0);

				// open the target metadata object/key.
				adminBaseInterface.OpenKey(mdMasterHandle, "/LM", METADATA_PERMISSION_READ, 20, out mdHandle);

				// if the handle doesn't test okay, fail.
				if(mdHandle == IntPtr.Zero)
					throw new ExternalException("Error opening handle to Metabase root.");

				try
				{
					// will hold the len of the returned data.
					uint requiredLen = 0;

					try
					{
						// The first call passes no buffer and is expected to fail with 0x8007007A
						// (insufficient buffer). That failure reports the size needed for the
						// second call.
						adminBaseInterface.GetData(mdHandle, metabaseDataPath, ref record, out requiredLen);
					}
					catch(COMException comEx)
					{
						// Not enough memory available in value, so we need to allocate the estimated size for the data item and acquire again.
						if((uint)comEx.ErrorCode == 0x8007007A)
						{
							// allocate the memory for the value. size/len estimate.
							record.pbMDData = Marshal.AllocCoTaskMem((int)requiredLen);

							// The buffer is allocated with AllocCoTaskMem and freed only in the
							// outer finally, after the key is closed.
							if(record.pbMDData == IntPtr.Zero)
								throw new ExternalException("Unable to allocate memory for Metabase data buffer.");
		
							// Explicitly state the size/len of the returned data.
							record.dwMDDataLen = requiredLen;

							// reacquire the data in the metabase.
							adminBaseInterface.GetData(mdHandle, metabaseDataPath, ref record, out requiredLen);
						}
						// A path (0x80070003) or value (0x800CC801) that does not exist gives null;
						// any other failure reaches the caller.
						else if((uint)comEx.ErrorCode != 0x80070003 && (uint)comEx.ErrorCode != 0x800CC801)
						{
							throw;
						}
					}


					// decide what type of data was acquired, and return it to the caller.
					switch(record.dwMDDataType)
					{
						// The result type follows the type the metabase reports. EXPANDSZ and any
						// other type return null.
						case (uint)METADATA_TYPES.BINARY_METADATA:
						{
							byte[] data = new byte[record.dwMDDataLen];
							Marshal.Copy(record.pbMDData, data, 0, data.Length);
							retData = data;				
						}
							break;
					case (uint)METADATA_TYPES.STRING_METADATA:
						{
							// Reads a NUL-terminated UTF-16 string from the buffer.
							retData = Marshal.PtrToStringUni(record.pbMDData);
						}
							break;

						// DWORD
						case (uint)METADATA_TYPES.DWORD_METADATA:
						{
							retData = (uint)Marshal.ReadInt32(record.pbMDData);
						}
							break;

						// MULTISZ
						case (uint)METADATA_TYPES.MULTISZ_METADATA:

						{
							byte[] data = new byte[record.dwMDDataLen];
							Marshal.Copy(record.pbMDData, data, 0, data.Length);
							// The last 4 bytes are the two UTF-16 NULs that end the list. For
							// example, "a\0b\0\0" is 10 bytes, which trims to 6 bytes, "a\0b", and
							// splits into {"a","b"}.
							string tempStr = System.Text.Encoding.Unicode.GetString(data, 0, (int)record.dwMDDataLen-4);
							retData = tempStr.Split(new char[]{'\0'});
						}
							break;
					}
				}
				finally
				{
					adminBaseInterface.CloseKey(mdHandle);
				}
			}
			finally
			{
				// Make sure we've freed the unmanaged memory allocated. 
				if(record.pbMDData != IntPtr.Zero)
					Marshal.FreeCoTaskMem(record.pbMDData);
			}

			return retData;
		}

		/// <summary>Writes a data item to the metabase.</summary>
		/// <param name="metabaseDataId">Specifies the ID of the metadata to be written (overwritten).</param>
		/// <param name="metabaseDataPath">Specifies the path to the metabase target object containing the data item.</param>
		/// <param name="data">Specifies the metabase data to write to the metabase. This value can simply be a string, uint, byte array, or string[] array. The casting of this value is done automatically behind the scenes a couple lines later based on type.</param>
		public void SetMetabaseData(uint metabaseDataId, string metabaseDataPath, object data) 
		{
	        // A null value has no metabase type, so it is rejected before any handle is opened.
	        if (data == null) throw new ArgumentNullException("data");

            METADATA_RECORD record = new METADATA_RECORD();

			record.dwMDIdentifier = metabaseDataId;

			// INHERIT lets keys below the path see this value unless they override it.
			record.dwMDAttributes = (uint)METADATA_ATTRIBUTES.METADATA_INHERIT;

            record.dwMDUserType = (uint)METADATA_USER_TYPE.IIS_MD_UT_SERVER;

			// No allocation has been done
			record.pbMDData = IntPtr.Zero;

			try
			{
				IntPtr metadataHandle = IntPtr.Zero;

				try
				{
					IntPtr currentRootHandle = new IntPtr(0);

					// Get the root handle
					adminBaseInterface.OpenKey(currentRootHandle, "/LM", METADATA_PERMISSION_READ | METADATA_PERMISSION_WRITE, 20, out metadataHandle);

					if(metadataHandle == IntPtr.Zero)
						throw new ExternalException("Error occured opening IIS Metabase!");

                    //apparently the Convert.To* methods AND the sizeof operator fail when calling setData. However, CLR defines the size of most
                    //types. We really only ever deal with ints, strings or string arrays 
					if(data is String) 
					{
						// assign metadata record values
						String tmp = data as string;
						record.dwMDDataType = (uint)METADATA_TYPES.STRING_METADATA;

						// The terminator is added before measuring, so the length includes it. For
						// example, "ab" becomes 6 bytes.
						tmp = tmp + '\0';
						record.dwMDDataLen = (uint)(Encoding.Unicode.GetByteCount(tmp));
						record.pbMDData = Marshal.StringToCoTaskMemUni(tmp);

						if(record.pbMDData == IntPtr.Zero)
							throw new Exception("Unable to allocate string data buffer for Metabase entry.");       

					} 
                    else if (data is Array)
                    {

                        byte[] tmp = data as byte[];
                        if (tmp != null)
                        {
                            record.dwMDDataType = (uint)METADATA_TYPES.BINARY_METADATA;
                            record.dwMDDataLen = (uint)tmp.Length;
                            
							record.pbMDData = Marshal.AllocCoTaskMem(tmp.Length);
							if(record.pbMDData == IntPtr.Zero)
								throw new Exception("Unable to allocate binary data buffer for Metabase entry.");

                            Marshal.Copy(tmp, 0, record.pbMDData, (int)record.dwMDDataLen);
                        }

                        string[] strings = data as string[];
                        if (strings != null)
                        {
                            record.dwMDDataType = (uint)METADATA_TYPES.MULTISZ_METADATA;
                            ArrayList arrStr = new ArrayList();

                            // Each string ends with one UTF-16 NUL. One more NUL closes the list,
                            // so {"a","b"} is 4 + 4 + 2 = 10 bytes.
                            foreach (string str in strings)
                                arrStr.AddRange(Encoding.Unicode.GetBytes(str + '\0'));

                            arrStr.AddRange(new byte[] {0, 0});

                            tmp = (byte[])arrStr.ToArray(System.Type.GetType("System.Byte"));

                            record.dwMDDataLen = (uint)tmp.Length;
                            record.pbMDData = Marshal.AllocCoTaskMem(tmp.Length);
                            Marshal.Copy(tmp, 0, record.pbMDData, (int)record.dwMDDataLen);
                        }                                                
                    }
					else if(data is uint)
					{
						// assign metadata record values
						uint dwTmp = (uint)data;
						record.dwMDDataType = (uint)METADATA_TYPES.DWORD_METADATA;
						// A DWORD is stored as 4 bytes, whether the value came from a uint or an
						// int.
						record.dwMDDataLen = (uint)(Marshal.SizeOf(typeof(uint)));
						record.pbMDData = Marshal.AllocCoTaskMem((int)(record.dwMDDataLen));
                        Marshal.WriteInt32(record.pbMDData, (int)dwTmp);
                        
                        if(record.pbMDData == IntPtr.Zero)
							throw new Exception("Unable to allocate DWORD data buffer for Metabase entry.");                        
					}
                    else if (data is int)
                    {
                        int tmp = (int)data;
                        record.dwMDDataType = (uint)METADATA_TYPES.DWORD_METADATA;
                        record.dwMDDataLen = (uint)(Marshal.SizeOf(typeof(uint)));
                        record.pbMDData = Marshal.AllocCoTaskMem((int)(record.dwMDDataLen));
                        Marshal.WriteInt32(record.pbMDData, tmp);

                        if (record.pbMDData == IntPtr.Zero)
                            throw new Exception("Unable to allocate DWORD data buffer for Metabase entry.");
                    }
                    
                    // The key is closed and SaveData is called in the finally block, so both run
                    // even if SetData throws. SaveData writes the metabase to disk.
                    adminBaseInterface.SetData(metadataHandle, metabaseDataPath, ref record); 
				}
				finally
				{
					// Close the metabase (re)write handle
					adminBaseInterface.CloseKey(metadataHandle);

					// Save the metabase write changes to disk
					adminBaseInterface.SaveData();
				}
			}
			finally
			{
				// Every buffer above comes from the CoTaskMem allocator, so one FreeCoTaskMem
				// covers each case.
				if(record.pbMDData != IntPtr.Zero)
					Marshal.FreeCoTaskMem(record.pbMDData);
			}
		}
	}
}

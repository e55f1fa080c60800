// Stand-in for the IIS 6 metabase COM class (IIS Admin Base), which cannot be had here. It is
// compiled into Fendelor.IIS because IMSAdminBase is internal there. Keys and data live in the XML
// file that IIS_METABASE_FILE names (default /var/lib/iis/MetaBase.xml):
//   <MetaBase><Key Path="/LM/W3SVC/1"><Data Id="1015" Type="2" UserType="1" Attributes="1">base64</Data></Key></MetaBase>
// Every change is written at once. Only the slots the project calls work; the rest throw.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Windows.Services.Iis.Metabase
{
    internal class MSAdminBase : IMSAdminBase
    {
        const int ErrorPathNotFound = unchecked((int)0x80070003);
        const int ErrorInsufficientBuffer = unchecked((int)0x8007007A);
        const int ErrorDataNotFound = unchecked((int)0x800CC801);

        static readonly Dictionary<IntPtr, string> handles = new Dictionary<IntPtr, string>();
        static int lastHandle;

        static string FilePath
        {
            get
            {
                string path = Environment.GetEnvironmentVariable("IIS_METABASE_FILE");
                return string.IsNullOrEmpty(path) ? "/var/lib/iis/MetaBase.xml" : path;
            }
        }

        static XElement Load()
        {
            return File.Exists(FilePath) ? XElement.Load(FilePath) : new XElement("MetaBase", new XElement("Key", new XAttribute("Path", "/LM")));
        }

        static void Save(XElement metabase)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FilePath)));
            metabase.Save(FilePath);
        }

        static string Combine(IntPtr handle, string path)
        {
            string basePath = handle == IntPtr.Zero ? "" : handles[handle];
            string full = (basePath + "/" + (path ?? "")).Replace('\\', '/');
            return "/" + string.Join("/", full.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries));
        }

        static XElement Key(XElement metabase, string path)
        {
            return metabase.Elements("Key").FirstOrDefault(k => string.Equals((string)k.Attribute("Path"), path, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// dwMDAccessRequested and dwMDTimeOut are ignored, so a handle opened for reading can
        /// still write and no call waits for another writer; IIS locks keys per handle and fails
        /// writes through a read handle.
        /// </summary>
        public void OpenKey(IntPtr hMDHandle, string pszMDPath, uint dwMDAccessRequested, uint dwMDTimeOut, out IntPtr phMDNewHandle)
        {
            string path = Combine(hMDHandle, pszMDPath);
            if (Key(Load(), path) == null)
                throw new COMException("Path not found: " + path, ErrorPathNotFound);
            lock (handles)
            {
                phMDNewHandle = new IntPtr(++lastHandle);
                handles[phMDNewHandle] = path;
            }
        }

        public void CloseKey(IntPtr hMDHandle)
        {
            lock (handles) handles.Remove(hMDHandle);
        }

        /// <summary>Adds the key and any missing keys above it.</summary>
        public void AddKey(IntPtr hMDHandle, string pszMDPath)
        {
            // An existing key is left as it is without error, whereas IIS fails AddKey with
            // ERROR_ALREADY_EXISTS.
            XElement metabase = Load();
            string path = "";
            foreach (string part in Combine(hMDHandle, pszMDPath).Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                path += "/" + part;
                if (Key(metabase, path) == null)
                    metabase.Add(new XElement("Key", new XAttribute("Path", path)));
            }
            Save(metabase);
        }

        /// <summary>Deletes the key and every key below it.</summary>
        public void DeleteKey(IntPtr hMDHandle, string pszMDPath)
        {
            XElement metabase = Load();
            string path = Combine(hMDHandle, pszMDPath);
            if (Key(metabase, path) == null)
                throw new COMException("Path not found: " + path, ErrorPathNotFound);
            metabase.Elements("Key").Where(k => string.Equals((string)k.Attribute("Path"), path, StringComparison.OrdinalIgnoreCase)
                || ((string)k.Attribute("Path")).StartsWith(path + "/", StringComparison.OrdinalIgnoreCase)).Remove();
            Save(metabase);
        }

        public void SetData(IntPtr hMDHandle, string pszMDPath, ref METADATA_RECORD pmdrMDData)
        {
            XElement metabase = Load();
            string path = Combine(hMDHandle, pszMDPath);
            XElement key = Key(metabase, path);
            if (key == null)
                throw new COMException("Path not found: " + path, ErrorPathNotFound);
            byte[] data = new byte[pmdrMDData.dwMDDataLen];
            if (data.Length > 0)
                Marshal.Copy(pmdrMDData.pbMDData, data, 0, data.Length);
            uint id = pmdrMDData.dwMDIdentifier;
            key.Elements("Data").Where(d => (uint)d.Attribute("Id") == id).Remove();
            key.Add(new XElement("Data", new XAttribute("Id", id), new XAttribute("Type", pmdrMDData.dwMDDataType),
                new XAttribute("UserType", pmdrMDData.dwMDUserType), new XAttribute("Attributes", pmdrMDData.dwMDAttributes),
                Convert.ToBase64String(data)));
            Save(metabase);
        }

        /// <summary>
        /// With METADATA_INHERIT, a value missing at an existing key is taken from the nearest key above it.
        /// A buffer smaller than the value fails with ERROR_INSUFFICIENT_BUFFER and the length needed.
        /// </summary>
        public void GetData(IntPtr hMDHandle, string pszMDPath, ref METADATA_RECORD pmdrMDData, out uint pdwMDRequiredDataLen)
        {
            pdwMDRequiredDataLen = 0;
            XElement metabase = Load();
            string path = Combine(hMDHandle, pszMDPath);
            // The requested dwMDDataType and dwMDUserType are not matched against the stored ones.
            // IIS treats any value other than ALL_METADATA as a filter and reports data not found
            // on a mismatch.
            uint id = pmdrMDData.dwMDIdentifier;
            bool inherit = (pmdrMDData.dwMDAttributes & (uint)METADATA_ATTRIBUTES.METADATA_INHERIT) != 0;
            if (Key(metabase, path) == null)
                throw new COMException("Path not found: " + path, ErrorPathNotFound);
            XElement found = null;
            for (; found == null && path.Length > 0; path = inherit ? path.Substring(0, path.LastIndexOf('/')) : "")
            {
                XElement key = Key(metabase, path);
                found = key == null ? null : key.Elements("Data").FirstOrDefault(d => (uint)d.Attribute("Id") == id);
            }
            if (found == null)
                throw new COMException("Data not found: " + id, ErrorDataNotFound);
            byte[] data = Convert.FromBase64String(found.Value);
            pdwMDRequiredDataLen = (uint)data.Length;
            if (pmdrMDData.pbMDData == IntPtr.Zero || pmdrMDData.dwMDDataLen < data.Length)
                throw new COMException("The data area passed is too small.", ErrorInsufficientBuffer);
            Marshal.Copy(data, 0, pmdrMDData.pbMDData, data.Length);
            pmdrMDData.dwMDDataLen = (uint)data.Length;
            pmdrMDData.dwMDDataType = (uint)found.Attribute("Type");
            pmdrMDData.dwMDUserType = (uint)found.Attribute("UserType");
        }

        /// <summary>
        /// This does nothing because each change has already been saved; the IIS metabase writes
        /// pending changes to disk only when SaveData is called.
        /// </summary>
        public void SaveData() { }

        public void DeleteChildKeys(IntPtr hMDHandle, string pszMDPath) { throw new NotSupportedException(); }
        public void EnumKeys() { throw new NotSupportedException(); }
        public void CopyKey(IntPtr hMDSourceHandle, string pszMDSourcePath, IntPtr hMDDestHandle, string pszMDDestPath, bool bMDOverwriteFlag, bool bMDCopyFlag) { throw new NotSupportedException(); }
        public void RenameKey(IntPtr hMDHandle, string pszMDPath, string pszMDNewName) { throw new NotSupportedException(); }
        public void DeleteData(IntPtr hMDHandle, string pszMDPath, uint dwMDIdentifier, uint dwMDDataType) { throw new NotSupportedException(); }
        public void EnumData() { throw new NotSupportedException(); }
        public void GetAllData() { throw new NotSupportedException(); }
        public void DeleteAllData() { throw new NotSupportedException(); }
        public void CopyData() { throw new NotSupportedException(); }
        public void GetDataPaths() { throw new NotSupportedException(); }
        public void ChangePermissions(IntPtr hMDHandle, uint dwMDTimeOut, uint dwMDAccessRequested) { throw new NotSupportedException(); }
        public void GetHandleInfo() { throw new NotSupportedException(); }
        public void GetSystemChangeNumber() { throw new NotSupportedException(); }
        public void GetDataSetNumber() { throw new NotSupportedException(); }
        public void SetLastChangeTime() { throw new NotSupportedException(); }
        public void GetLastChangeTime() { throw new NotSupportedException(); }
        public void KeyExchangePhase1() { throw new NotSupportedException(); }
        public void KeyExchangePhase2() { throw new NotSupportedException(); }
        public void Backup() { throw new NotSupportedException(); }
        public void Restore() { throw new NotSupportedException(); }
        public void EnumBackups() { throw new NotSupportedException(); }
        public void DeleteBackup() { throw new NotSupportedException(); }
        public void UnmarshalInterface() { throw new NotSupportedException(); }
        public void GetServerGuid() { throw new NotSupportedException(); }
    }
}

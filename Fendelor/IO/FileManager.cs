using System;
using System.IO;
using System.Collections.ObjectModel;
using ICSharpCode.SharpZipLib.Zip;
using Fendelor.Logging;

namespace Fendelor.IO
{
    /// <summary>
    /// Stores the unzipped file object.
    /// </summary>
    public sealed class UnZippedFile
    {
        #region FIELDS
        private string _fileName;
        private byte[] _fileBytes;
        #endregion

        #region CONSTRUCTOR METHODS
        /// <summary>
        /// Creates an unzipped file object with default parameters.
        /// </summary>
        public UnZippedFile() {}

        /// <summary>
        /// Creates an UnZippedFile file object
        /// </summary>
        /// <param name="fileName">The file name.</param>
        /// <param name="fileBytes">The file bytes.</param>
        public UnZippedFile(string fileName, byte[] fileBytes)
        {
            FileName = fileName;
            FileBytes = fileBytes;
        }
        #endregion

        #region PROPERTIES
        /// <summary>
        /// Returns or sets the unzipped file's name.
        /// </summary>
        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }

        /// <summary>
        /// Returns bytes that represent the unzipped file.
        /// </summary>
        public byte[] FileBytes
        {
            get { return _fileBytes; }
            set { _fileBytes = value; }
        }
        #endregion
    }

    /// <summary>
    /// Static file helpers. Delete, read and unzip catch errors and log them; the read-only helpers
    /// let exceptions through.
    /// </summary>
    public class FileManager
    {
        #region PUBLIC STATIC METHODS
        /// <summary>
        /// Deletes the specified file.
        /// </summary>
        /// <param name="fileName">File to delete.</param>
        /// <returns>true if the file was deleted; otherwise false.</returns>
        public static bool DeleteFile(string fileName)
        {
            bool success = false;

            try
            {
                // A null or empty name returns false without touching the disk.
                if (!string.IsNullOrEmpty(fileName))
                {
                    if (File.Exists(fileName))
                    {
                        File.Delete(fileName);
                    }

                    // Success is judged by the file being gone, so a name that never existed also
                    // returns true.
                    success = !File.Exists(fileName);
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Warning, e);
            }

            return success;
        }

        /// <summary>
        /// Read the specified file.
        /// </summary>
        /// <param name="path">File to read.</param>
        /// <returns>File contents; otherwise a blank string.</returns>
        public static string ReadFile(string path)
        {
            // A missing file and a failed read both return an empty string, the same as an empty
            // file.
            string contents = string.Empty;

            try
            {
                if (File.Exists(path))
                {
                    using (StreamReader reader = new StreamReader(path))
                    {
                        if (reader != null)
                        {
                            contents = reader.ReadToEnd();
                            reader.Close();
                        }
                    }
                }
                else
                {
                    Logger.Log(LogLevel.Warning, string.Format("Attempt to read file \"{0}\" failed because the file does not exist.", path));
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Warning, e);
            }

            return contents;
        }

        /// <summary>
        /// Unzips a file in memory.
        /// </summary>
        /// <param name="zipFileName">The zip file to unzip.</param>
        /// <returns>Collection of UnZippedFile objects; empty if unsuccessful.</returns>
        public static Collection<UnZippedFile> UnzipFileToMemory(string zipFileName)
        {
            Collection<UnZippedFile> unzippedFiles = new Collection<UnZippedFile>();

            try
            {
                if (File.Exists(zipFileName))
                {
                    using (FileStream fs = new FileStream(zipFileName, FileMode.Open, FileAccess.Read))
                    {
                        using (ZipInputStream zis = new ZipInputStream(fs))
                        {
                            ZipEntry theEntry;

                            while ((theEntry = zis.GetNextEntry()) != null)
                            {
                                // Entries with no name are skipped.
                                if (!string.IsNullOrEmpty(theEntry.Name))
                                {
                                    // The entry is read to its end, so an entry whose size is
                                    // only in a trailing data descriptor is read whole too.
                                    MemoryStream entryStream = new MemoryStream();
                                    zis.CopyTo(entryStream);
                                    byte[] bytes = entryStream.ToArray();

                                    // The whole archive is held in memory, one array per entry.
                                    unzippedFiles.Add(new UnZippedFile(theEntry.Name, bytes));

                                    bytes = null;
                                }
                            }

                            theEntry = null;

                            zis.Close();
                        }

                        fs.Close();
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
                unzippedFiles.Clear();
            }

            return unzippedFiles;
        }

        /// <summary>
        /// Unzips a stream of bytes in memory.
        /// </summary>
        /// <param name="fileStream">A stream that contains a zip file.</param>
        /// <returns>Collection of UnZippedFile objects; empty if unsuccessful.</returns>
        public static Collection<UnZippedFile> UnzipFileToMemory(Stream fileStream)
        {
            Collection<UnZippedFile> unzippedFiles = new Collection<UnZippedFile>();

            try
            {
                // Disposing the zip stream also closes fileStream, so the caller cannot keep using
                // it.
                using (ZipInputStream zis = new ZipInputStream(fileStream))
                {
                    ZipEntry theEntry;

                    while ((theEntry = zis.GetNextEntry()) != null)
                    {
                        if (!string.IsNullOrEmpty(theEntry.Name))
                        {
                            // Read to the entry's end, the same as the path overload.
                            MemoryStream entryStream = new MemoryStream();
                            zis.CopyTo(entryStream);
                            byte[] bytes = entryStream.ToArray();

                            unzippedFiles.Add(new UnZippedFile(theEntry.Name, bytes));

                            bytes = null;
                        }
                    }

                    theEntry = null;

                    zis.Close();
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
                unzippedFiles.Clear();
            }

            return unzippedFiles;
        }

        /// <summary>
        /// Removes the read only flag for specified file.
        /// </summary>
        /// <param name="fileName">File to modify.</param>
        public static void RemoveReadOnly(string fileName)
        {
            // Throws FileNotFoundException when the file is missing, unlike the other helpers
            // here.
            if (File.Exists(fileName))
            {
                FileAttributes attrib = File.GetAttributes(fileName);
                // Clears only the ReadOnly bit and keeps every other attribute.
                attrib = attrib & ~FileAttributes.ReadOnly;

                File.SetAttributes(fileName, attrib);
            }
            else
            {
                throw new FileNotFoundException("Unable to remove the read only flag because the file does not exist.", fileName);
            }
        }

        /// <summary>
        /// Adds the read only flag to the specified file.
        /// </summary>
        /// <param name="fileName">File to modify.</param>
        public static void AddReadOnly(string fileName)
        {
            if (File.Exists(fileName))
            {
                File.SetAttributes(fileName, File.GetAttributes(fileName) | FileAttributes.ReadOnly);
            }
            else
            {
                throw new FileNotFoundException("Unable to add the read only flag because the file does not exist.", fileName);
            }
        }
        #endregion
    }
}

/*
 * Static helpers for the install script commands. They check that files, directories and
 * parameters exist and throw if not, adding the script line to the message when one is given. They
 * also parse attribute booleans such as continueonerror, run the comparison a while element tests,
 * split T-SQL scripts at GO lines, open zip archives with a password, and read a service password
 * from the registry. None of them keeps state between calls.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Ionic.Zip;

namespace Fendelor.InstallManager.InstallTool.Utility
{
    public static class InstallUtility
    {
        /// <summary>
        /// Multiline makes ^ and $ match at each line, so only a line holding GO alone, in any case
        /// and with optional spaces, separates batches; a line such as "GO 5" stays inside its
        /// batch.
        /// </summary>
        private static readonly Regex GoLine = new Regex(@"^\s*GO\s*$", RegexOptions.IgnoreCase | RegexOptions.Multiline);

        public static void ValidateFile(string filename)
        {
            if (string.IsNullOrEmpty(filename) || !File.Exists(filename))
            {
                throw new FileNotFoundException(string.Format("File '{0}' does not exist.", filename), filename);
            }
        }

        /// <summary>
        /// Same check as the overload above; only the message gains the script line, so a command
        /// can report where the missing file is named.
        /// </summary>
        public static void ValidateFile(string filename, int lineNumber)
        {
            if (string.IsNullOrEmpty(filename) || !File.Exists(filename))
            {
                throw new FileNotFoundException(string.Format("Error on line {0}. File '{1}' does not exist.", lineNumber, filename), filename);
            }
        }

        public static void ValidateDirectory(string dirname)
        {
            if (string.IsNullOrEmpty(dirname) || !Directory.Exists(dirname))
            {
                throw new DirectoryNotFoundException(string.Format("Directory '{0}' does not exist.", dirname));
            }
        }

        public static void ValidateDirectory(string dirname, int lineNumber)
        {
            if (string.IsNullOrEmpty(dirname) || !Directory.Exists(dirname))
            {
                throw new DirectoryNotFoundException(string.Format("Error on line {0}. Directory '{1}' does not exist.", lineNumber, dirname));
            }
        }

        /// <summary>
        /// A parameter is missing when it is null or its text is empty.
        /// </summary>
        public static void ValidateParameter(object value, string name)
        {
            // Only null and empty text count as missing; a string of spaces passes.
            if (value == null || value.ToString().Length == 0)
            {
                throw new ArgumentException(string.Format("Missing parameter '{0}'.", name), name);
            }
        }

        public static void ValidateParameter(object value, string name, int lineNumber)
        {
            if (value == null || value.ToString().Length == 0)
            {
                throw new ArgumentException(string.Format("Error on line {0}. Missing parameter '{1}'.", lineNumber, name), name);
            }
        }

        public static ZipFile GetZipFile(string archivePath, string password)
        {
            // ZipFile is disposable and the caller owns it; the password set here applies when
            // entries are extracted later.
            ZipFile zipFile = ZipFile.Read(archivePath);
            zipFile.Password = password;
            return zipFile;
        }

        /// <summary>
        /// "true" in any case is true; anything else, "" included, is false.
        /// </summary>
        public static bool ParseBoolean(string value)
        {
            bool result;
            // TryParse leaves result false on failure, so null, "", "yes" and "1" all give false.
            return bool.TryParse(value, out result) && result;
        }

        /// <summary>
        /// Compares a variable's value with the expected text. Equal, NotEqual, StartsWith and
        /// Contains compare text ignoring case (numbers by value); the ordering comparisons need
        /// two numbers. A variable that is not set compares as "".
        /// </summary>
        public static bool Compare(string actual, string expected, eCompareType compareType, int lineNumber)
        {
            actual = actual ?? string.Empty;
            double actualNumber, expectedNumber = 0;
            bool numbers = double.TryParse(actual, NumberStyles.Float, CultureInfo.InvariantCulture, out actualNumber)
                && double.TryParse(expected, NumberStyles.Float, CultureInfo.InvariantCulture, out expectedNumber);
            // Two numbers are compared by value, so "1.50" Equal "1.5" is true; otherwise the text
            // is ordered ignoring case, so "abc" against "ABD" gives a negative order.
            int order = numbers ? actualNumber.CompareTo(expectedNumber) : string.Compare(actual, expected, StringComparison.OrdinalIgnoreCase);

            switch (compareType)
            {
                case eCompareType.Equal:
                    return order == 0;
                case eCompareType.NotEqual:
                    return order != 0;
                // StartsWith and Contains always look at the text, even for numbers: "10" does not
                // start with "1.0".
                case eCompareType.StartsWith:
                    return actual.StartsWith(expected, StringComparison.OrdinalIgnoreCase);
                case eCompareType.Contains:
                    return actual.IndexOf(expected, StringComparison.OrdinalIgnoreCase) > -1;
            }

            // Only the ordering comparisons reach here; for them a non-number, such as an unset
            // variable turned into "", is an error instead of a text order.
            if (!numbers)
            {
                throw new Exception(string.Format("Error on line {0}. '{1}' and '{2}' must be numbers for {3}.", lineNumber, actual, expected, compareType));
            }
            switch (compareType)
            {
                case eCompareType.GreaterThan:
                    return order > 0;
                case eCompareType.GreaterThanOrEqual:
                    return order >= 0;
                case eCompareType.LessThan:
                    return order < 0;
                // Covers LessThanOrEqual; with actual "3" and expected "7" the order is -1, so
                // LessThan and LessThanOrEqual hold.
                default:
                    return order <= 0;
            }
        }

        /// <summary>
        /// Splits a T-SQL script into the batches between its GO lines; empty batches are left out.
        /// </summary>
        public static string[] SplitScript(string script)
        {
            List<string> batches = new List<string>();
            foreach (string batch in GoLine.Split(script))
            {
                // Each piece is trimmed, so "A\nGO\n\nGO\nB" gives ["A", "B"], the blank middle
                // batch dropped.
                if (batch.Trim().Length > 0)
                {
                    batches.Add(batch.Trim());
                }
            }
            return batches.ToArray();
        }

        public static bool IsPowerOfTwo(ulong value)
        {
            // Clearing the lowest set bit leaves zero only for a single bit: 8 & 7 is 0, 6 & 5 is
            // 4. The zero check is needed because 0 - 1 wraps to ulong.MaxValue and 0 & anything
            // is 0.
            return value != 0 && (value & (value - 1)) == 0;
        }

        public static bool Is64BitMode
        {
            // This is the bitness of this process, which can be 32-bit on a 64-bit Windows.
            get { return ExecutionEnvironment.ProcessMode == ProcessMode.SixtyFourBit; }
        }

        /// <summary>
        /// The update server's service account password: its ServicePassword value decrypted with
        /// the product serial (dashes removed) as the key; null when none is stored.
        /// </summary>
        public static string GetServiceAccountPassword(bool is64Bit)
        {
            string serial = RegistryUtility.GetRegData(HiveType.LocalMachine, @"SOFTWARE\DraroRo", "Serial", is64Bit);
            string p = RegistryUtility.GetRegData(HiveType.LocalMachine, @"SOFTWARE\DraroRo\Update Server", "ServicePassword", is64Bit);

            // A missing or blank value returns null before the serial is used.
            if (p == null || p.Trim().Length == 0)
            {
                return null;
            }

            byte[] baSerial = Encoding.ASCII.GetBytes(serial.Replace("-", string.Empty));
            // The stored value is Base64 text; its bytes go to decryptBuf, and the output buffer
            // of the same length is read back as UTF-16 text.
            byte[] baPassword = Convert.FromBase64String(p);
            byte[] buffer = new byte[baPassword.Length];

            PLFWWrapper.decryptBuf(baPassword, buffer, (uint)baPassword.Length, baSerial);
            return Encoding.Unicode.GetString(buffer);
        }
    }
}

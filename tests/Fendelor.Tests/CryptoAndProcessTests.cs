/*
 * Round-trips strings through the Blowfish and RSA providers, runs child processes through Cmd
 * with output capture and time limits, and drives RegistryManager through backslash paths whose
 * last segment can name a value. The Cmd cases expect a Unix shell with /bin/sh, /usr/bin/seq and
 * /bin/sleep. The registry case creates its own key, works inside it and deletes it again.
 */
using System;
using Fendelor.Processes;
using Fendelor.Security.Cryptography.Providers;
using Fendelor.Tuple;
using Fendelor.Win32;
using Microsoft.Win32;
using Xunit;

namespace Fendelor.Tests
{
    public class CryptoAndProcessTests
    {
        [Fact]
        public void BlowfishAndRsaProvidersRoundTrip()
        {
            BlowfishProvider blowfish = new BlowfishProvider();
            string secret = blowfish.Encrypt("service password", "K3y-Serial");
            Assert.NotEqual("service password", Convert.FromBase64String(secret).ToString());
            Assert.Equal("service password", blowfish.Decrypt(secret, "K3y-Serial"));
            Assert.NotEqual("service password", blowfish.Decrypt(secret, "other key"));

            RSAProvider rsa = new RSAProvider();
            Assert.Equal("pw", rsa.Decrypt(rsa.Encrypt("pw", "key"), "key"));
            // A null plaintext encrypts to an empty string rather than throwing.
            Assert.Equal(string.Empty, rsa.Encrypt(null, "key"));
        }

        [Fact]
        public void CmdRunsReadsLargeOutputAndTimesOut()
        {
            // The three-argument form reports success in First (false here for exit code 3) and
            // the captured output in Second; its limit counts milliseconds, since a five-second
            // sleep must fail under 200 below.
            Pair<bool, string> result = Cmd.Run("/bin/sh", "-c \"echo hi; exit 3\"", 5000);
            Assert.False(result.First);
            Assert.Equal("hi\n", result.Second);

            // Two hundred thousand lines are more than a pipe buffer holds, so this passes only if
            // output is drained while the child runs; this form returns the output itself and its
            // limit is in seconds, as the timeout message shows.
            string output = Cmd.Run("/usr/bin/seq", "1 200000", 10, false);
            Assert.EndsWith("199999\n200000\n", output);

            Assert.Equal("Timed out at 1 seconds waiting for /bin/sleep to exit.", Cmd.Run("/bin/sleep", "5", 1, false));

            // A child that closes its output and keeps running is killed and reported as failed.
            Assert.False(Cmd.Run("/bin/sh", "-c \"exec >&-; sleep 5\"", 200).First);
            // So is one that keeps its output open past the limit.
            Assert.False(Cmd.Run("/bin/sleep", "5", 200).First);
            // A shown window's output is not read, with or without a time limit.
            Assert.Equal(string.Empty, Cmd.Run("/bin/true", "", 0, true));
        }

        [Fact]
        public void RegistryManagerWritesReadsAndDeletesThroughHivePaths()
        {
            const string key = @"HKLM\Software\FendelorTests";
            // Writing a value fails while its key does not exist yet; the last path segment is
            // taken as the value name.
            Assert.False(RegistryManager.SetKeyValue(key + @"\Name", "abc"));
            Assert.True(RegistryManager.CreateRegistryKey(key));
            Assert.True(RegistryManager.SetKeyValue(key + @"\Name", "abc"));
            Assert.True(RegistryManager.SetKeyValue(key, "Count", 7));
            Assert.Equal("abc", RegistryManager.ReadRegistryKeyStringValue(key + @"\Name"));
            Assert.Equal(7, RegistryManager.ReadRegistryKeyIntValue(key, "Count"));
            object value;
            Assert.True(RegistryManager.RegistryKeyValueExists(key, "Name", out value));
            Assert.Equal("abc", value);

            Assert.True(RegistryManager.DeleteValue(key + @"\Name"));
            Assert.False(RegistryManager.RegistryKeyValueExists(key + @"\Name"));
            // A missing value reads as an empty string, not null.
            Assert.Equal("", RegistryManager.ReadRegistryKeyStringValue(key + @"\Name"));
            Assert.True(RegistryManager.DeleteRegistryKey(key));
            Assert.False(RegistryManager.RegistryKeyExists(key));

            // Without a hive prefix the path falls to HKEY_LOCAL_MACHINE and splits at its last
            // backslash into key path and value name; long hive names match regardless of case.
            Troika<RegistryHive, string, string> parts = RegistryManager.ParseRegistryPartsFromKey(@"Software\App\Version");
            Assert.Equal(RegistryHive.LocalMachine, parts.First);
            Assert.Equal(@"Software\App", parts.Second);
            Assert.Equal("Version", parts.Third);
            Assert.Equal(RegistryHive.CurrentUser, RegistryManager.ParseRegistryHiveFromKey(@"hkey_current_user\X").First);
        }
    }
}

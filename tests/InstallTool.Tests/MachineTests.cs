/*
 * Xunit tests for the registry, eventlog, process, if, service-account, iis, database and service
 * elements. They run against the registry and event log folders named by the MONO_REGISTRY_PATH
 * and MONO_EVENTLOG_TYPE environment variables. Scripts that change the machine run through
 * RunWithRollback, and the test checks after runner.Rollback that the previous values, keys,
 * sources or processes are back. Value reads HKLM values, and Running inspects /proc to tell live
 * processes from exited or zombie ones. Some facts call InstallUtility.SplitScript,
 * DatabaseCommand and FileUtility.DecryptFile directly, to check steps that come before a server
 * or the service manager is used.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using Fendelor.InstallManager.InstallTool;
using Fendelor.InstallManager.InstallTool.ScriptCommands;
using Fendelor.InstallManager.InstallTool.Utility;
using Microsoft.Win32;
using Xunit;

namespace InstallTool.Tests
{
    /// <summary>
    /// Registry, event log, process, var, iis and database elements, on this test run's registry
    /// (MONO_REGISTRY_PATH) and event log (MONO_EVENTLOG_TYPE) folders.
    /// </summary>
    public class MachineTests : IDisposable
    {
        /// <summary>
        /// A new runner for each fact, released in Dispose.
        /// </summary>
        readonly ScriptRunner runner = new ScriptRunner();

        public void Dispose() { runner.Dispose(); }

        /// <summary>
        /// Registry.GetValue returns the null default when the key or the value is missing. The
        /// rollback asserts depend on that.
        /// </summary>
        static object Value(string key, string name)
        {
            return Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + key, name, null);
        }

        [Fact]
        public void RegistryKeysAndValuesAreWrittenReadAndRolledBack()
        {
            // Existing values seeded before the run. Rollback must restore Mode's old data and
            // Home as an ExpandString whose text is not expanded.
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\ItApp", "Mode", "old");
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\ItApp", "Home", "%HOME%/x", RegistryValueKind.ExpandString);
            // dword '7' is stored as int 7. qword 8589934592 (2^33, too large for int) is stored
            // as long. multistring splits 'a,b' on the comma. binary reads '0aff' as hex, giving
            // 0x0a and 0xff. mode='32' writes under the 32-bit view. getvalue with searchboth
            // reads Mode back.
            string rollback = runner.RunWithRollback(@"<registry action='add' key='Software\ItApp\Sub'/>
<registry action='update' key='Software\ItApp' valuename='Mode' valuedata='new'/>
<registry action='update' key='Software\ItApp' valuename='Home' valuedata='plain'/>
<registry action='add' key='Software\ItApp' valuename='Count' valuedata='7' valuekind='dword'/>
<registry action='add' key='Software\ItApp' valuename='Big' valuedata='8589934592' valuekind='qword'/>
<registry action='add' key='Software\ItApp' valuename='Paths' valuedata='a,b' valuekind='multistring'/>
<registry action='add' key='Software\ItApp' valuename='Blob' valuedata='0aff' valuekind='binary'/>
<registry action='add' key='Software\ItApp\New\Deep' valuename='X' valuedata='1' mode='32'/>
<registry action='getvalue' key='Software\ItApp' valuename='Mode' varout='mode' mode='searchboth'/>");
            Assert.Equal("new", runner.Var("mode"));
            Assert.Equal(7, Value(@"Software\ItApp", "Count"));
            Assert.Equal(8589934592L, Value(@"Software\ItApp", "Big"));
            Assert.Equal(new[] { "a", "b" }, Value(@"Software\ItApp", "Paths"));
            Assert.Equal(new byte[] { 0x0a, 0xff }, Value(@"Software\ItApp", "Blob"));
            // The value written in 32-bit mode is found under the wow6432node path.
            Assert.Equal("1", Value(@"software\wow6432node\itapp\new\deep", "X"));

            // Rollback restores the changed values with their kinds and removes the added values
            // and keys.
            runner.Rollback(rollback);
            Assert.Equal("old", Value(@"Software\ItApp", "Mode"));
            // DoNotExpandEnvironmentNames shows that the value came back as ExpandString and not
            // as plain text.
            Assert.Equal("%HOME%/x", Registry.LocalMachine.OpenSubKey(@"Software\ItApp").GetValue("Home", null, RegistryValueOptions.DoNotExpandEnvironmentNames));
            Assert.Null(Value(@"Software\ItApp", "Count"));
            Assert.Null(Registry.LocalMachine.OpenSubKey(@"Software\ItApp\Sub"));
            // Mono's registry keeps keys deleted by a name ending in "\" in its cache, so the
            // folder that holds the key is checked.
            Assert.False(Directory.Exists(Path.Combine(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "LocalMachine", "software", "wow6432node", "itapp")));

            // A deleted value is recorded so that rollback recreates it with its old data.
            rollback = runner.RunWithRollback(@"<registry action='delete' key='Software\ItApp' valuename='Mode'/>");
            Assert.Null(Value(@"Software\ItApp", "Mode"));
            runner.Rollback(rollback);
            Assert.Equal("old", Value(@"Software\ItApp", "Mode"));

            // The child key shows that deleting a key removes its whole subtree.
            Registry.LocalMachine.CreateSubKey(@"Software\ItApp\Child").Close();
            runner.Run("<section name='install'>\n<registry action='delete' key='Software\\ItApp'/>\n</section>");
            Assert.Null(Registry.LocalMachine.OpenSubKey(@"Software\ItApp"));

            Exception missing = Assert.Throws<Exception>(() => runner.Run("<section name='install'>\n\n<registry action='clearsecurity' key='Software\\ItMissing'/>\n</section>"));
            Assert.Equal("Error on line 3. Registry key doesn't exist.", missing.Message);
        }

        [Fact]
        public void EventSourcesAndLogsAreCreatedDeletedAndRolledBack()
        {
            // createsource also creates ItLog. Rollback must remove both the source and the log.
            string rollback = runner.RunWithRollback("<eventlog action='createsource' source='ItSource' logname='ItLog'/>");
            Assert.True(EventLog.SourceExists("ItSource"));
            // Windows keeps a log's sources under this key; deletelog reads them from there.
            Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\services\eventlog\ItLog\ItSource").Close();
            Assert.Equal("ItLog", EventLog.LogNameFromSourceName("ItSource", "."));
            runner.Rollback(rollback);
            Assert.False(EventLog.SourceExists("ItSource"));
            Assert.False(EventLog.Exists("ItLog"));

            // A source made outside the script. deletesource removes it and rollback brings it
            // back.
            EventLog.CreateEventSource("ItOld", "ItOldLog");
            rollback = runner.RunWithRollback("<eventlog action='deletesource' source='ItOld'/>");
            Assert.False(EventLog.SourceExists("ItOld"));
            runner.Rollback(rollback);
            Assert.True(EventLog.SourceExists("ItOld"));

            // deletelog is run with the source key present under the log, and rollback recreates
            // the log together with its source.
            Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\services\eventlog\ItOldLog\ItOld").Close();
            rollback = runner.RunWithRollback("<eventlog action='deletelog' logname='ItOldLog'/>");
            Assert.False(EventLog.Exists("ItOldLog"));
            runner.Rollback(rollback);
            Assert.Equal("ItOldLog", EventLog.LogNameFromSourceName("ItOld", "."));
            // Removes the recreated log so later runs start clean.
            EventLog.Delete("ItOldLog");
        }

        /// <summary>Alive and not a zombie waiting to be reaped.</summary>
        static bool Running(int pid)
        {
            // The stat file's state letter follows the first ')' that closes the command name, and
            // 'Z' marks a zombie. The 100 ms sleep gives a signal time to land before the check.
            string stat = "/proc/" + pid + "/stat";
            System.Threading.Thread.Sleep(100);
            return File.Exists(stat) && File.ReadAllText(stat).Split(')')[1].Trim()[0] != 'Z';
        }

        [Fact]
        public void ProcessesAreStartedWaitedForAndStopped()
        {
            // The script writes its first argument to out.txt and exits with 3, which becomes
            // job.returncode.
            File.WriteAllText(runner.PathOf("job.sh"), "echo \"$1\" > out.txt\nexit 3\n");
            // A copy of sleep under its own name, so that stopping by command reaches only
            // processes this test started.
            File.Copy("/bin/sleep", runner.PathOf("itsleeper"));
            // engine runs the command through /bin/sh and waits for it. An asynch start returns at
            // once. The varout prefix X receives X.pid and X.returncode.
            string rollback = runner.RunWithRollback(@"<process action='start' engine='/bin/sh' command='job.sh' arguments='hello' varout='job'/>
<process action='start' command='itsleeper' arguments='30' asynch='true' varout='bg'/>
<process action='start' command='itsleeper' arguments='30' asynch='true' varout='named'/>");
            Assert.Equal("hello", File.ReadAllText(runner.PathOf("out.txt")).Trim());
            Assert.Equal("3", runner.Var("job.returncode"));
            int bg = int.Parse(runner.Var("bg.pid")), named = int.Parse(runner.Var("named.pid"));
            Assert.True(Running(bg));
            // Only asynchronous starts are recorded for rollback: the finished job's pid is absent
            // and bg's pid is present.
            string script = File.ReadAllText(Path.Combine(rollback, "rollback.xml"));
            Assert.DoesNotContain("pid=\"" + runner.Var("job.pid") + "\"", script);
            Assert.Contains("pid=\"" + bg + "\"", script);

            // Rollback stops bg through its recorded pid.
            runner.Rollback(rollback);
            Assert.False(Running(bg));

            // Stopping one pid succeeds while another process of the same name runs on.
            runner.Run("<section name='install'>\n<process action='start' command='itsleeper' arguments='30' asynch='true' varout='one'/>\n"
                + "<process action='start' command='itsleeper' arguments='30' asynch='true' varout='named'/>\n</section>");
            int one = int.Parse(runner.Var("one.pid"));
            named = int.Parse(runner.Var("named.pid"));
            // Giving a pid together with the command stops only that pid, so named keeps running.
            runner.Run("<section name='install'>\n<process action='stop' command='itsleeper' pid='" + one + "'/>\n</section>");
            Assert.False(Running(one));
            Assert.True(Running(named));

            // A killed pid that its parent has not reaped yet counts as stopped.
            runner.Run("<section name='install'>\n<process action='start' command='/bin/sh' arguments='-c \"sleep 30 &amp; echo $! > orphan.pid; exec sleep 30\"' asynch='true' varout='parent'/>\n</section>");
            string orphanFile = runner.PathOf("orphan.pid"), parent = runner.Var("parent.pid");
            // Waits up to 5 seconds for the pid file to hold a value.
            System.Threading.SpinWait.SpinUntil(() => File.Exists(orphanFile) && File.ReadAllText(orphanFile).Trim() != "", 5000);
            int orphan = int.Parse(File.ReadAllText(orphanFile));
            // After the orphan is killed it stays a zombie until its parent dies. Running counts a
            // zombie as stopped.
            runner.Run("<section name='install'>\n<process action='stop' pid='" + orphan + "'/>\n<process action='stop' pid='" + parent + "'/>\n</section>");
            Assert.False(Running(orphan));
            Assert.False(Running(int.Parse(parent)));

            // A stop by command alone reaches every running process with that name, including
            // named.
            runner.Run("<section name='install'>\n<process action='stop' command='itsleeper'/>\n</section>");
            Assert.False(Running(named));

            // UsePath matches the full executable path instead of the bare name.
            runner.Run("<section name='install'>\n<process action='start' command='itsleeper' arguments='30' asynch='true' varout='p'/>\n"
                + "<process action='stop' command='" + runner.PathOf("itsleeper") + "' UsePath='true' recursive='true'/>\n</section>");
            Assert.False(Running(int.Parse(runner.Var("p.pid"))));

            // TimeOut='1' expires while the shell waits on its child. The stop then also kills the
            // child sleep, and slow is set to "-1".
            Exception timeout = Assert.Throws<Exception>(() => runner.Run("<section name='install'>\n<process action='start' command='/bin/sh' arguments='-c \"sleep 30 &amp; echo $! > child.pid; wait\"' TimeOut='1' varout='slow'/>\n</section>"));
            Assert.Equal("Error on line 2. Process timed out", timeout.Message);
            Assert.Equal("-1", runner.Var("slow"));
            Assert.False(Running(int.Parse(File.ReadAllText(runner.PathOf("child.pid")))));
        }

        [Fact]
        public void ConditionsReadTheRegistryFilesAndProcesses()
        {
            // The registry condition compares valueData with the seeded value.
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\ItCond", "Edition", "pro");
            // The Ionic.Zip assembly gives a real file whose version and size the file conditions
            // can read.
            string dll = typeof(Ionic.Zip.ZipFile).Assembly.Location;
            // Type and cType are matched regardless of case. version gteq 1.15.9 holds. The size
            // check size LT 1 fails for a real assembly, so the else branch sets large.
            runner.Run(@"<section name='install'>
<if type='registry' key='Software\ItCond' valueName='Edition' valueData='pro'>
<var name='registry' type='static' varvalue='yes'/>
</if>
<if type='file' fileName='" + dll + @"' version='1.15.9' cType='gteq'>
<var name='version' type='static' varvalue='yes'/>
</if>
<if type='File' fileName='" + dll + @"' size='1' cType='LT'>
<var name='size' type='static' varvalue='small'/>
<else>
<var name='size' type='static' varvalue='large'/>
</else>
</if>
<if type='process' processName='no-such-process' exists='false'>
<var name='process' type='static' varvalue='absent'/>
</if>
</section>");
            Assert.Equal("yes", runner.Var("registry"));
            Assert.Equal("yes", runner.Var("version"));
            Assert.Equal("large", runner.Var("size"));
            Assert.Equal("absent", runner.Var("process"));
        }

        [Fact]
        public void ServiceAccountPasswordIsDecryptedWithTheSerial()
        {
            // The plaintext is UTF-16 and is encrypted with the serial's characters minus the
            // dash. The engine has to derive that key from the stored serial to get the text back.
            byte[] plain = Encoding.Unicode.GetBytes("s3cret");
            byte[] cipher = new byte[plain.Length];
            PLFWWrapper.encryptBuf(plain, cipher, (uint)plain.Length, Encoding.ASCII.GetBytes("ABCD1234"));
            // Written under both the native and the wow6432node roots, so the value is found
            // whichever view is read.
            foreach (string root in new[] { @"SOFTWARE\DraroRo", @"software\wow6432node\draroro" })
            {
                Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + root, "Serial", "ABCD-1234");
                Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + root + @"\Update Server", "ServicePassword", Convert.ToBase64String(cipher));
            }
            // The var type serviceaccountpassword and the lm_svcaccountpwd server variable should
            // both give the decrypted text.
            InstallToolConfig config = runner.Config(@"<section name='install'>
<var name='pw' type='serviceaccountpassword'/>
<var name='lm' type='static' varvalue='%lm_svcaccountpwd%'/>
</section>");
            config.IncludeLEMSSServerVariables = true;
            runner.Run(config);
            Assert.Equal("s3cret", runner.Var("pw"));
            Assert.Equal("s3cret", runner.Var("lm"));
        }

        [Fact]
        public void WebSitesAreCreatedAndDeletedThroughTheIisPart()
        {
            // The environment variables point the IIS configuration and the SSL binding store at
            // files in the test folder. The InetStp value makes IIS appear installed as version
            // 7.5.
            Environment.SetEnvironmentVariable("IIS_APPLICATIONHOST_CONFIG", runner.PathOf("applicationHost.config"));
            Environment.SetEnvironmentVariable("HTTPSYS_SSL_BINDINGS", runner.PathOf("sslbindings.txt"));
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\Microsoft\InetStp", "VersionString", "Version 7.5");
            // The parameters file for deletewebsite. Its %site% is expanded from the script
            // variable, just like the inline block.
            File.WriteAllText(runner.PathOf("site.xml"), "<WebConfiguration><WebSites><WebSite Id='3' Path='%site%' Port='8081' PhysicalPath='/srv/it' /></WebSites></WebConfiguration>");
            runner.Run(@"<section name='install'>
<var name='site' type='static' varvalue='ItSite'/>
<iis action='createwebsite'>
<parameters>
<WebConfiguration><WebSites><WebSite Id='3' Path='%site%' Port='8081' PhysicalPath='/srv/it' ShouldStart='true' /></WebSites></WebConfiguration>
</parameters>
</iis>
</section>");
            // createwebsite wrote a site whose name is the expanded %site%.
            Assert.Equal("ItSite", (string)XElement.Load(runner.PathOf("applicationHost.config")).Element("system.applicationHost").Element("sites").Element("site").Attribute("name"));

            // The site named in the file is removed from applicationHost.config.
            runner.Run("<section name='install'>\n<var name='site' type='static' varvalue='ItSite'/>\n<iis action='deletewebsite' parametersfile='site.xml'/>\n</section>");
            Assert.Null(XElement.Load(runner.PathOf("applicationHost.config")).Element("system.applicationHost").Element("sites").Element("site"));
        }

        [Fact]
        public void DatabaseScriptsArePreparedBeforeTheServerIsReached()
        {
            // Lines holding only go, in any case and with spaces around it, end a batch. The
            // trailing empty batch is dropped, and lines inside a batch stay joined by \n.
            Assert.Equal(new[] { "CREATE TABLE t (a int)", "INSERT t VALUES (1)\nSELECT 1" },
                InstallUtility.SplitScript("CREATE TABLE t (a int)\ngo\nINSERT t VALUES (1)\nSELECT 1\n  GO  \n"));

            // The command is built directly with an empty config. ConnectionString is non-public,
            // so it is read by reflection.
            InstallToolContext context = new InstallToolContext(new InstallToolConfig());
            PropertyInfo connection = typeof(DatabaseCommand).GetProperty("ConnectionString", BindingFlags.NonPublic | BindingFlags.Instance);
            // Without userid the connection uses integrated security. With userid and dbpassword
            // it uses those credentials.
            Assert.Equal("Data Source=db;Initial Catalog=main;Integrated Security=SSPI;",
                connection.GetValue(new DatabaseCommand("<database action='tsql' server='db' catalog='main'/>", context), null));
            Assert.Equal("Data Source=db;Initial Catalog=main;User Id=sa;Password=pw;",
                connection.GetValue(new DatabaseCommand("<database action='tsql' server='db' catalog='main' userid='sa' dbpassword='pw'/>", context), null));

            // tsql without command fails with ArgumentException before any connection is made.
            ArgumentException missing = Assert.Throws<ArgumentException>(() => runner.Run("<section name='install'>\n<database action='tsql' server='db'/>\n</section>"));
            Assert.StartsWith("Error on line 2. Missing parameter 'command'.", missing.Message);

            // A secure script decrypts with its password before the connection is opened.
            byte[] key = Encoding.Unicode.GetBytes("pass1234");
            // Encrypts with the 16 bytes of the UTF-16 password as both key and IV. Disposing the
            // CryptoStream writes the final padded block.
            using (FileStream file = File.Create(runner.PathOf("secure.sql")))
            using (CryptoStream crypt = new CryptoStream(file, new RijndaelManaged().CreateEncryptor(key, key), CryptoStreamMode.Write))
            {
                byte[] sql = Encoding.UTF8.GetBytes("SELECT 1");
                crypt.Write(sql, 0, sql.Length);
            }
            // DecryptFile returns a reader over the decrypted text.
            using (StreamReader reader = FileUtility.DecryptFile(runner.PathOf("secure.sql"), "pass1234"))
                Assert.Equal("SELECT 1", reader.ReadToEnd());
            // With the wrong password the decrypted padding fails to check. ThrowsAny also accepts
            // subclasses of CryptographicException.
            Assert.ThrowsAny<CryptographicException>(() => FileUtility.DecryptFile(runner.PathOf("secure.sql"), "wrong123").ReadToEnd());
        }

        [Fact]
        public void ServicesNeedTheirNameBeforeTheServiceManagerIsAsked()
        {
            // A service action without a name is rejected with ArgumentException and the script
            // line.
            ArgumentException missing = Assert.Throws<ArgumentException>(() => runner.Run("<section name='install'>\n<service action='start'/>\n</section>"));
            Assert.StartsWith("Error on line 2. Missing parameter", missing.Message);
        }
    }
}

/*
 * Xunit tests for the file, directory, textedit, xmledit and zip elements. Most scripts run
 * through RunWithRollback, which returns the folder where the run recorded its rollback.xml.
 * runner.Rollback replays that script, and the test then checks that the earlier disk or archive
 * state has returned. The Write helper prepares input files under the runner's folder. Error cases
 * check the exception type, the script line prefix, and the continueonerror path that logs instead
 * of throwing.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Fendelor.InstallManager.InstallTool;
using Ionic.Zip;
using Xunit;

namespace InstallTool.Tests
{
    /// <summary>
    /// File-system elements run through Installer, with their rollback recorded in a rollback
    /// folder and run by Installer.Rollback.
    /// </summary>
    public class FileSystemTests : IDisposable
    {
        /// <summary>
        /// A new runner for each fact, released in Dispose.
        /// </summary>
        readonly ScriptRunner runner = new ScriptRunner();

        public void Dispose() { runner.Dispose(); }

        /// <summary>
        /// Creates the parent folders first, because File.WriteAllText fails when the directory is
        /// missing. Returns the full path so callers can reload the file.
        /// </summary>
        string Write(string name, string text)
        {
            string path = runner.PathOf(name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void DirectoriesAreCreatedCopiedRenamedAndRolledBack()
        {
            Write("src/a.txt", "a");
            Write("src/sub/b.txt", "b");
            // The directory copy includes subfolders, so sub/b.txt arrives. rename moves copy to
            // copy2. gettemp writes a path under the system temp folder into tmp.
            string rollback = runner.RunWithRollback(@"<directory action='create' dirname='made/deep'/>
<directory action='copy' dirname='src' destination='copy'/>
<directory action='rename' dirname='copy' newname='copy2'/>
<directory action='gettemp' varout='tmp'/>");
            Assert.True(Directory.Exists(runner.PathOf("made/deep")));
            Assert.Equal("b", File.ReadAllText(runner.PathOf("copy2/sub/b.txt")));
            Assert.StartsWith(Path.GetTempPath(), runner.Var("tmp"));

            // Rollback removes the created made/deep and both the copy and its renamed form. The
            // source folder is untouched.
            runner.Rollback(rollback);
            Assert.False(Directory.Exists(runner.PathOf("made/deep")));
            Assert.False(Directory.Exists(runner.PathOf("copy2")));
            Assert.False(Directory.Exists(runner.PathOf("copy")));
            Assert.Equal("a", File.ReadAllText(runner.PathOf("src/a.txt")));
        }

        [Fact]
        public void FilesAreCopiedRenamedInspectedDeletedAndRolledBack()
        {
            Write("src/a.txt", "hello");
            Write("src/c.log", "log");
            // The wildcard *.txt copies only a.txt, so c.log stays behind. getinfo size gives the
            // byte length, 5 for "hello". getinfo exists gives "0" for the file that was renamed
            // away.
            string rollback = runner.RunWithRollback(@"<file action='copy' source='src' filename='*.txt' destination='out'/>
<file action='rename' source='out' filename='a.txt' destination='out' newname='renamed.txt'/>
<file action='getinfo' source='out' filename='renamed.txt' prop='size' varout='size'/>
<file action='getinfo' source='out' filename='a.txt' prop='exists' varout='exists'/>");
            Assert.Equal("5", runner.Var("size"));
            Assert.Equal("0", runner.Var("exists"));
            Assert.False(File.Exists(runner.PathOf("out/c.log")));

            // Rollback undoes the rename and the copy, and also removes the out folder that the
            // copy created.
            runner.Rollback(rollback);
            Assert.False(File.Exists(runner.PathOf("out/renamed.txt")));
            Assert.False(Directory.Exists(runner.PathOf("out")));

            // A plain Run without rollback. The *.log wildcard deletes only c.log.
            runner.Run("<section name='install'>\n<file action='delete' source='src' filename='*.log'/>\n</section>");
            Assert.False(File.Exists(runner.PathOf("src/c.log")));
            Assert.True(File.Exists(runner.PathOf("src/a.txt")));
        }

        [Fact]
        public void ArchiveFilesAndFoldersAreExtractedAndAdded()
        {
            string archive = runner.PathOf("package.zip");
            // Builds the archive that the extract elements read and that the add element writes
            // into.
            using (ZipFile zip = new ZipFile())
            {
                zip.AddEntry("bin/x86/f.dll", "dll");
                zip.AddEntry("bin/readme.txt", "read");
                zip.AddEntry("conf/sub/app.config", "cfg");
                zip.Save(archive);
            }
            Write("extra.txt", "extra");
            InstallToolConfig config = runner.Config(@"<section name='install'>
<file action='extract' filename='bin/*.dll' recursive='true' destination='out'/>
<file action='extract' filename='bin/readme.txt' destination='out'/>
<directory action='extract' dirname='conf' destination='cfg'/>
<file action='add' source='extra.txt' destination='added'/>
</section>");
            // The archive path travels on the config, so the rollback folder is set here by hand
            // instead of through RunWithRollback.
            config.ArchivePath = archive;
            config.RollbackDirectory = runner.PathOf("rollback");
            runner.Run(config);

            Assert.Equal("dll", File.ReadAllText(runner.PathOf("out/x86/f.dll")));
            Assert.Equal("read", File.ReadAllText(runner.PathOf("out/readme.txt")));
            Assert.Equal("cfg", File.ReadAllText(runner.PathOf("cfg/sub/app.config")));
            using (ZipFile zip = ZipFile.Read(archive))
                Assert.NotNull(zip["added/extra.txt"]);

            // Rollback deletes the extracted files again.
            runner.Rollback(config.RollbackDirectory);
            Assert.False(File.Exists(runner.PathOf("out/x86/f.dll")));
            Assert.False(File.Exists(runner.PathOf("cfg/sub/app.config")));
        }

        [Fact]
        public void TextIsReplacedInPlaceAndIntoANewFile()
        {
            Write("web/a.config", "server=OLD");
            Write("web/sub/b.config", "server=OLD;OLD");
            // A recursive replace reaches web/sub and replaces every occurrence, so
            // "server=OLD;OLD" becomes "server=NEW;NEW".
            runner.Run("<section name='install'>\n<textedit action='replace' dirname='web' filename='*.config' recursive='true' oldtext='OLD' newtext='NEW'/>\n</section>");
            Assert.Equal("server=NEW;NEW", File.ReadAllText(runner.PathOf("web/sub/b.config")));

            Write("web/tpl.txt", "x=OLD");
            // With newfile, the result goes to out.txt in the same folder. %who% is undefined and
            // stays literal in the output.
            string rollback = runner.RunWithRollback("<textedit action='replace' dirname='web' filename='tpl.txt' oldtext='OLD' newtext='%who%' newfile='out.txt'/>");
            Assert.Equal("x=%who%", File.ReadAllText(runner.PathOf("web/out.txt")));
            // Rollback deletes the file that newfile created.
            runner.Rollback(rollback);
            Assert.False(File.Exists(runner.PathOf("web/out.txt")));
        }

        [Fact]
        public void XmlEditsAreAppliedAndRolledBack()
        {
            string original = "<configuration><appSettings><add key='a' value='1'/><add key='b' value='2'/></appSettings><old>t</old></configuration>";
            string file = Write("web.config", original);
            // The parameters file holds one bare element, and that element is what gets inserted.
            Write("params.xml", "<add key='c' value='3'/>");
            // Each node's own old value is restored; merging matching text adds nothing.
            string rollback = runner.RunWithRollback(@"<xmledit action='setattribute' filename='web.config' xpath='/configuration/appSettings/add' attributename='value' attributevalue='9'/>
<xmledit action='add' filename='web.config' xpath='/configuration' insert='into' merge='true'>
<parameters>
<old>t</old>
</parameters>
</xmledit>
<xmledit action='add' filename='web.config' xpath='/configuration/appSettings' insert='into' parametersfile='params.xml'/>
<xmledit action='add' filename='web.config' xpath='/configuration/appSettings/add[1]' insert='before'>
<parameters>
<add key='first' value='0'/>
</parameters>
</xmledit>
<xmledit action='setattribute' filename='web.config' xpath='/configuration/appSettings/add[@key=""b""]' attributename='value' attributevalue='20'/>
<xmledit action='delattribute' filename='web.config' xpath='/configuration/appSettings/add[@key=""a""]' attributename='value'/>
<xmledit action='delete' filename='web.config' xpath='/configuration/old'/>
<xmledit action='delete' filename='web.config' xpath='/configuration/appSettings/add[@key=""b""]'/>");
            // Traced in order: both add nodes get value 9. The merge adds nothing. c is appended,
            // and first goes before add[1]. b becomes 20, a loses its value, then old and b are
            // deleted. That leaves first, a, c.
            XElement edited = XElement.Load(file);
            Assert.Equal(new[] { "first", "a", "c" }, edited.Descendants("add").Select(a => (string)a.Attribute("key")));
            Assert.Null(edited.Descendants("add").Single(a => (string)a.Attribute("key") == "a").Attribute("value"));
            Assert.Null(edited.Element("old"));

            runner.Rollback(rollback);
            // DeepEquals compares names, attributes and text, so quote style in the source does
            // not matter.
            Assert.True(XNode.DeepEquals(XElement.Parse(original), XElement.Load(file)));
        }

        [Fact]
        public void FoldersAreZippedUnzippedAndCustomRollbackIsKept()
        {
            Write("site/index.html", "index");
            Write("site/css/a.css", "css");
            // The zip is protected with zippassword and unpacked with the same value. The unzip
            // keeps the zipped folder's name under restored. The customrollback body is stored for
            // rollback, not run now.
            string rollback = runner.RunWithRollback(@"<zip action='zip' dirname='site' zipfile='site.zip' zippassword='pw'/>
<zip action='unzip' zipfile='site.zip' dirname='restored' zippassword='pw'/>
<customrollback><event type='info' message='first'/><event type='info' message='second %who%'/></customrollback>");
            Assert.Equal("css", File.ReadAllText(runner.PathOf("restored/site/css/a.css")));

            // The customrollback children are copied into rollback.xml as written, so %who% is not
            // expanded at install time.
            string script = File.ReadAllText(Path.Combine(rollback, "rollback.xml"));
            Assert.Contains("message=\"first\"", script);
            Assert.Contains("message=\"second %who%\"", script);
            // Rollback removes both the zip and the unzipped folder.
            runner.Rollback(rollback);
            Assert.False(File.Exists(runner.PathOf("site.zip")));
            Assert.False(Directory.Exists(runner.PathOf("restored")));

            // Without a rollback folder, customrollback is passed over. Its delete of a file that
            // does not exist never runs, and the later event still fires.
            runner.Run("<executionScript>\n<section name='install'>\n<customrollback><file action='delete' filename='x.txt'/></customrollback>\n<event type='info' message='after'/>\n</section>\n</executionScript>");
            Assert.Contains("Info: after", runner.Events);
        }

        [Fact]
        public void MissingFilesNameTheirLineUnlessErrorsMayContinue()
        {
            // xmledit on a missing file throws FileNotFoundException with the script line prefix.
            FileNotFoundException missing = Assert.Throws<FileNotFoundException>(() =>
                runner.Run("<section name='install'>\n<xmledit action='delete' filename='none.xml' xpath='/a'/>\n</section>"));
            Assert.StartsWith("Error on line 2. File 'none.xml' does not exist.", missing.Message);

            // An unknown file action is rejected with a plain Exception.
            Exception invalid = Assert.Throws<Exception>(() => runner.Run("<section name='install'>\n<file action='explode'/>\n</section>"));
            Assert.StartsWith("Error on line 2. Invalid action 'explode'", invalid.Message);

            // 1024001 characters is one more than the 1024000 limit. With continueonerror the
            // error is logged as an Error event and Run returns normally.
            Write("web/big.txt", new string('x', 1024001));
            runner.Run("<section name='install'>\n<textedit action='replace' dirname='web' filename='big.txt' oldtext='x' newtext='y' continueonerror='true'/>\n</section>");
            Assert.Contains("Error: Error on line 2. Filesize exceeded limit of 1024000", runner.Events);
        }
    }
}

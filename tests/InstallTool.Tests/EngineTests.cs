/*
 * Xunit tests that run small inline execution scripts through ScriptRunner and check the installer
 * engine's variables, logged event lines and exception messages. Each test gets its own runner,
 * because xunit builds a new class instance per fact and calls Dispose afterwards. runner.Var
 * reads a script variable and returns null when it was never set. runner.Events holds the logged
 * lines in order. The tests cover which section runs, system variables, flow-control elements,
 * includes and settings, and errors that carry the script line and section name.
 */
using System;
using System.IO;
using Fendelor.InstallManager.InstallTool;
using Xunit;

namespace InstallTool.Tests
{
    public class EngineTests : IDisposable
    {
        /// <summary>
        /// One runner per test instance, so no variables, events or files carry over from one fact
        /// to the next.
        /// </summary>
        readonly ScriptRunner runner = new ScriptRunner();

        public void Dispose() { runner.Dispose(); }

        [Fact]
        public void RunsTheChosenSectionAfterTheCommandsBeforeIt()
        {
            // The commands at the top level run, then only the section chosen by name. The name is
            // matched regardless of case, so "install" finds 'Install'. The 'other' section never
            // runs. The second var named mine does not replace the first.
            runner.Run(@"<executionScript>
<var name='shared' type='static' varvalue='1'/><var name='adjacent' type='static' varvalue='2'/>
<section name='other'><var name='other' type='static' varvalue='x'/></section>
<section name='Install'><steps><var name='mine' type='static' varvalue='%shared%%adjacent%'/><var name='mine' type='static' varvalue='ignored'/></steps></section>
</executionScript>", "install");
            // %shared% expands to 1 and %adjacent% to 2, and the two are joined into "12". The
            // later 'ignored' value was not applied.
            Assert.Equal("12", runner.Var("mine"));
            // A variable set only inside the section that was not chosen stays unset, so Var
            // returns null.
            Assert.Null(runner.Var("other"));
            Assert.Contains("Command: Line 4: Var mine", runner.Events);

            // A caller that names no section runs "install".
            runner.Run(new InstallToolConfig { InitialScriptPath = runner.PathOf("script.xml") });
            // The config points at the script.xml that the previous Run left in the runner's
            // folder. The section falls back to install and gives the same result.
            Assert.Equal("12", runner.Var("mine"));
        }

        [Fact]
        public void SystemVariablesComeFromTheRegistry()
        {
            // Seeds the registry value that %lm_webpath% is expected to read once the
            // server-variable flag below is set.
            Microsoft.Win32.Registry.SetValue(@"HKEY_LOCAL_MACHINE\Software\Wow6432Node\Draroro\Update Server", "Path", "/srv/web");
            InstallToolConfig config = runner.Config(@"<section name='install'>
<var name='web' type='static' varvalue='%lm_webpath%|%sys_is64bit%|%sys_mainscriptpath%'/>
</section>");
            // Set before Run so the lm_ variables are filled when the script expands them.
            config.IncludeLEMSSServerVariables = true;
            runner.Run(config);
            // The expected value is built piece by piece: the registry path, True for the 64-bit
            // check, and the folder that holds the main script.
            Assert.Equal("/srv/web|True|" + runner.Folder, runner.Var("web"));
            // A static var that targets a sys_ name is refused with a plain Exception, not an
            // ArgumentException.
            Exception readOnly = Assert.Throws<Exception>(() => runner.Run(
                "<section name='install'>\n<var name='sys_is64bit' type='static' varvalue='x'/>\n</section>"));
            Assert.Equal("Illegal attempt to set system variable sys_is64bit", readOnly.Message);
        }

        [Fact]
        public void ConditionsLoopsAndGroupsSteerTheRun()
        {
            // Both files must exist for the while loop to make exactly two passes. The first pass
            // deletes a.txt and leaves left at 1 because b.txt still exists. The second pass
            // deletes b.txt, so getinfo writes 0 and the loop stops.
            File.WriteAllText(runner.PathOf("a.txt"), "");
            File.WriteAllText(runner.PathOf("b.txt"), "");
            // gt compares as numbers, so 10 > 9 sets big to yes. exists='false' on an undefined
            // variable holds true. A group with execute='false' is skipped. A wait with a
            // non-numeric TimeOut does not stop the run. quit ends the section before afterQuit is
            // set.
            runner.Run(@"<executionScript>
<section name='install'>
  <var name='n' type='static' varvalue='10'/>
  <if type='Var' varname='n' varvalue='9' cType='gt'>
    <var name='big' type='static' varvalue='yes'/>
    <else>
      <var name='big' type='static' varvalue='no'/>
    </else>
  </if>
  <if type='var' varname='undefined' exists='false'>
    <var name='undefinedChecked' type='static' varvalue='yes'/>
  </if>
  <var name='left' type='static' varvalue='1'/>
  <while varname='left' varvalue='1'>
    <event type='info' message='pass'/>
    <if type='file' filename='a.txt'>
      <file action='delete' source='.' filename='a.txt'/>
      <else>
        <file action='delete' source='.' filename='b.txt'/>
      </else>
    </if>
    <file action='getinfo' source='.' filename='b.txt' prop='exists' varout='left'/>
  </while>
  <foreach values='x, y' varout='item'>
    <event type='info' message='item %item%'/>
  </foreach>
  <group name='skipped' execute='false'>
    <var name='grouped' type='static' varvalue='yes'/>
  </group>
  <wait TimeOut='x'/>
  <quit/>
  <var name='afterQuit' type='static' varvalue='yes'/>
</section>
</executionScript>");
            Assert.Equal("yes", runner.Var("big"));
            Assert.Equal("yes", runner.Var("undefinedChecked"));
            // One "pass" event for each of the two loop passes traced above.
            Assert.Equal(2, runner.Events.FindAll(e => e == "Info: pass").Count);
            // foreach splits "x, y" on the comma and trims each item, so the second message is
            // "item y" with a single space.
            Assert.Equal(new[] { "Info: item x", "Info: item y" }, runner.Events.FindAll(e => e.StartsWith("Info: item")));
            Assert.Null(runner.Var("grouped"));
            Assert.Null(runner.Var("afterQuit"));
        }

        [Fact]
        public void IncludeSettingsAndParametersWork()
        {
            // The included file has a top-level var that expands %base% from the including script,
            // plus a group that runs with the current loop item.
            File.WriteAllText(runner.PathOf("part.xml"), "<executionScript><var name='included' type='static' varvalue='%base%'/>\n<group name='common'>\n<event type='info' message='part %item%'/>\n</group></executionScript>");
            File.WriteAllText(runner.PathOf("app.config"), "<configuration><appSettings><add key='mode' value='old'/></appSettings></configuration>");
            // The include sits inside the foreach, so the included file runs once per item, a and
            // b. settings set writes the app.config value and get then reads it back into mode.
            runner.Run(@"<executionScript>
<section name='install'>
  <var name='base' type='static' varvalue='b'/>
  <foreach values='a,b' varout='item'>
    <include filename='part.xml'/>
  </foreach>
  <settings action='set' type='app' source='app.config' name='mode' value='new'/>
  <settings action='get' type='app' source='app.config' name='mode' varout='mode'/>
  <event type='error' message='told'/>
</section>
</executionScript>");
            // The include ran with base already set to b.
            Assert.Equal("b", runner.Var("included"));
            Assert.Equal("new", runner.Var("mode"));
            Assert.Contains("Error: told", runner.Events);
            Assert.Contains("Info: part a", runner.Events);
            Assert.Contains("Info: part b", runner.Events);
        }

        [Fact]
        public void LineNumbersSurviveParameterBlocks()
        {
            ArgumentException missing = Assert.Throws<ArgumentException>(() => runner.Run(@"<executionScript>
<section name='install'>
<group name='unused' execute='false'>
<xmledit action='add' filename='none.xml' xpath='/a'>
<parameters>
<b/>
</parameters>
</xmledit>
</group>
<foreach varout='x'/>
</section>
</executionScript>"));
            Assert.StartsWith("Error on line 10. Missing parameter 'values'.", missing.Message);
        }

        [Fact]
        public void ErrorsNameTheLineAndTheSection()
        {
            // An unknown section name fails during initialization. The message contains two spaces
            // before "Section".
            Exception notFound = Assert.Throws<Exception>(() => runner.Run("<section name='install'/>", "deploy"));
            Assert.Equal("Error initializing installer.  Section deploy not found", notFound.Message);

            // settings rejects an action it does not know and reports the script line of the
            // element.
            Exception invalid = Assert.Throws<Exception>(() => runner.Run("<section name='install'>\n<settings action='remove' name='x'/>\n</section>"));
            Assert.StartsWith("Error on line 2. Invalid action 'remove'", invalid.Message);

            // The lowercase ctype attribute is still read as gt. Undefined x expands to '' and is
            // compared with 'a', and both sides must parse as numbers.
            Exception loop = Assert.Throws<Exception>(() => runner.Run("<section name='install'>\n<if type='var' varname='x' varvalue='a' ctype='gt'/>\n</section>"));
            Assert.Equal("Error on line 2. '' and 'a' must be numbers for GreaterThan.", loop.Message);
        }
    }
}

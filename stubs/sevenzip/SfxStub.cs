// Stand-in for 7-Zip's Windows console SFX module (7zConModule.sfx), which cannot be had here: a
// PE program, so that signcode can sign it, that extracts the 7z archive appended to it by
// handing its own file to 7za, into the folder given with -o (the current folder by default).
using System;
using System.Diagnostics;
using System.Linq;

namespace SfxStub
{
    static class Program
    {
        static int Main(string[] args)
        {
            string output = args.FirstOrDefault(a => a.StartsWith("-o")) ?? "-o.";
            Process sevenZip = Process.Start(new ProcessStartInfo("7za", "x -y \"" + typeof(Program).Assembly.Location + "\" \"" + output + "\"") { UseShellExecute = false });
            sevenZip.WaitForExit();
            return sevenZip.ExitCode;
        }
    }
}

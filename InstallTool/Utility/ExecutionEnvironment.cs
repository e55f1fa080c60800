using System;

namespace Fendelor.InstallManager.InstallTool.Utility
{
    /// <summary>
    /// The bitness of this process and of the operating system.
    /// </summary>
    public static class ExecutionEnvironment
    {
        public static ProcessMode ProcessMode
        {
            get { return Environment.Is64BitProcess ? ProcessMode.SixtyFourBit : ProcessMode.ThirtyTwoBit; }
        }

        public static WindowsArchitecture WindowsArchitecture
        {
            get { return Environment.Is64BitOperatingSystem ? WindowsArchitecture.x64 : WindowsArchitecture.x86; }
        }
    }
}

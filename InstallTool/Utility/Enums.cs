namespace Fendelor.InstallManager.InstallTool.Utility
{
    /// <summary>
    /// Bitness to run a process under.
    /// </summary>
    public enum ProcessMode { ThirtyTwoBit, SixtyFourBit }
    /// <summary>
    /// Which registry view a registry command reads or writes.
    /// </summary>
    public enum RegistryMode 
    { 
        /// <summary>
        /// Will use 32 or 64 bit depending on the operating system.
        /// </summary>
        Auto,
        /// <summary>
        /// Forces 32 bit. Fails silently on 32 bit OS.
        /// </summary>
        ThirtyTwoBit,
        /// <summary>
        /// Forces 64 bit. Fails silently on 64 bit OS.
        /// </summary>
        SixtyFourBit,
        /// <summary>
        /// Used for retrieving a value.
        /// Will search in 32 bit and if that fails will search 64 bit.
        /// </summary>
        SearchBoth
    }
    /// <summary>
    /// Processor architecture of the machine.
    /// </summary>
    public enum WindowsArchitecture { x86, x64 }
}

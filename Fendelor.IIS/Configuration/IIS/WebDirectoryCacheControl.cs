namespace Fendelor.Configuration.IIS {
    /// <summary>
    /// Web directory cache control.
    /// </summary>
    public enum WebDirectoryCacheControl {

        /// <summary>
        /// No control.
        /// </summary>
        NoControl,

        /// <summary>
        /// Disabling cache control.
        /// </summary>
        DisableCache,

        /// <summary>
        /// Using max age.
        /// </summary>
        UseMaxAge,

        /// <summary>
        /// Using expires
        /// </summary>
        UseExpires

    }

}

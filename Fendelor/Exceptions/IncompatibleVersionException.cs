/*
 * Defines an exception that carries an expected and an actual version string and keeps them
 * through binary serialization. GetObjectData writes them under two keys, and the protected
 * constructor reads them back under the same keys. Only the two-string constructor sets them, so
 * the other constructors leave both null.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Fendelor.Exceptions
{
    /// <summary>
    /// Thrown when an application is expecting a different version than specified.
    /// </summary>
    [Serializable]
    public class IncompatibleVersionException : Exception
    {
        /// <summary>
        /// The formatter calls this when deserializing. The key names must match those written in
        /// GetObjectData, or GetString throws.
        /// </summary>
        protected IncompatibleVersionException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            ExpectedVersion = info.GetString("ExpectedVersion");
            ActualVersion = info.GetString("ActualVersion");
        }

        public IncompatibleVersionException(string message)
            : base(message)
        {
        }

        public IncompatibleVersionException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public IncompatibleVersionException()
            : base("The expected version was different than then actual version.")
        {
        }

        /// <summary>
        /// The message is formatted with the invariant culture, so "1.2" and "1.3" give "The
        /// expected version was 1.2 but the actual version is 1.3."
        /// </summary>
        public IncompatibleVersionException(string expectedVersion, string actualVersion)
            : base(
                String.Format(System.Globalization.CultureInfo.InvariantCulture
                              , "The expected version was {0} but the actual version is {1}.", expectedVersion,
                              actualVersion))
        {
            ExpectedVersion = expectedVersion;
            ActualVersion = actualVersion;
        }

        public string ExpectedVersion { get; private set; }

        public string ActualVersion { get; private set; }

        #region ISerializable Members

        [SecurityPermission(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The base call stores the message and inner exception before the two version values
            // are added.
            base.GetObjectData(info, context);
            if (info != null)
            {
                info.AddValue("ExpectedVersion", ExpectedVersion);
                info.AddValue("ActualVersion", ActualVersion);
            }
        }
        #endregion
    }
}

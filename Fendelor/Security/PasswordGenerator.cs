using System.Web.Security;

namespace Fendelor.Security
{
    /// <summary>
    /// This class provides static methods to generate a password.
    /// </summary>
    public static class PasswordGenerator
    {
        /// <summary>
        /// Generates a password of 10 characters with at least 4 non-alphanumeric characters.
        /// </summary>
        /// <returns>a password of 10 characters</returns>
        public static string Generate()
        {
            // Membership.GeneratePassword sets a minimum count of non-alphanumeric characters, so
            // the result may have more than 4.
            return Membership.GeneratePassword(10, 4);
        }

        /// <summary>
        /// Generate a password with the given length and number of non-alphanumeric characters.
        /// </summary>
        /// <param name="length">The number of characters in the generated password. The length must be between 1 and 128 characters.</param>
        /// <param name="nonAlphanumericCount">The minimum number of non-alphanumeric characters (such as !, #, $, %, &amp;, *, @, ^) in the generated password.</param>
        /// <returns>a password with the given length and number of non-alphanumeric characters</returns>
        public static string Generate(int length, int nonAlphanumericCount)
        {
            // Membership throws ArgumentException when length is outside 1 to 128 or
            // nonAlphanumericCount is negative or greater than length.
            return Membership.GeneratePassword(length, nonAlphanumericCount);
        }
    }
}

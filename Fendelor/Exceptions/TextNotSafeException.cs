/*
 * Defines an exception type whose message is the text given at construction.
 */
using System;

namespace Fendelor.Exceptions
{
    public class TextNotSafeException : Exception
    {
        /// <summary>
        /// The text is passed to the base constructor, so it becomes Message.
        /// </summary>
        public TextNotSafeException(string text) : base(text)
        {
         
        }
    }
}

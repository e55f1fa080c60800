/*
 * Renders bytes as one uppercase hex string after "0x", two digits each: { 10, 255 } gives
 * "0x0AFF".
 */
using System;
using Fendelor.Logging;

namespace Fendelor.Converters
{
    public class ByteConverter
    {
        #region STATIC METHODS
        public static string ToHex(byte[] bytes)
        {
            String bytestring = "0x";

            try
            {
                foreach (byte passnum in bytes)
                {
                    int number = passnum;

                    //pad with leading zero
                    bytestring += number.ToString("X2");
                }
            }
            catch (Exception e)
            {
                Logger.Log(LogLevel.Error, e);
            }

            // Null or empty input yields just "0x"; null throws inside the loop and is logged
            // first.
            return bytestring;
        }
        #endregion
    }
}

// Stand-in for Microsoft.VisualBasic.Compatibility.VB6.Format (the VB6 compatibility library is not
// on this machine): VB6's date format tokens as pdklib uses them, and numbers through .NET's
// custom numeric format.
using System;
using System.Globalization;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;

namespace Microsoft.VisualBasic.Compatibility.VB6
{
    [StandardModule]
    public static class Support
    {
        /// <summary>
        /// Dates: yyyy/yy year, m/mm month (minutes right after an hour token), d/dd day, h/hh hour
        /// (12-hour when AM/PM is in the style), n/nn minutes, s/ss seconds, AM/PM; letters are
        /// matched in any case and every other character is kept. Numbers: the style as a .NET
        /// custom numeric format.
        /// </summary>
        public static string Format(object expression, string style = "")
        {
            if (expression is DateTime)
                return FormatDate((DateTime)expression, style);
            if (expression is TimeSpan)
                return FormatDate(DateTime.MinValue + (TimeSpan)expression, style);
            return Convert.ToDouble(expression, CultureInfo.InvariantCulture).ToString(style, CultureInfo.InvariantCulture);
        }

        static string FormatDate(DateTime date, string style)
        {
            bool twelveHour = style.IndexOf("AM/PM", StringComparison.OrdinalIgnoreCase) >= 0;
            StringBuilder result = new StringBuilder();
            bool afterHour = false;
            for (int i = 0; i < style.Length; )
            {
                char c = char.ToLowerInvariant(style[i]);
                int run = 1;
                while (i + run < style.Length && char.ToLowerInvariant(style[i + run]) == c) run++;

                if (string.Compare(style, i, "AM/PM", 0, 5, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    result.Append(date.Hour < 12 ? "AM" : "PM");
                    i += 5;
                    continue;
                }
                switch (c)
                {
                    case 'y':
                        result.Append(run >= 4 ? date.Year.ToString("0000") : (date.Year % 100).ToString("00"));
                        break;
                    case 'm':
                        result.Append(Number(afterHour ? date.Minute : date.Month, run));
                        break;
                    case 'd':
                        result.Append(Number(date.Day, run));
                        break;
                    case 'h':
                        int hour = twelveHour ? (date.Hour % 12 == 0 ? 12 : date.Hour % 12) : date.Hour;
                        result.Append(Number(hour, run));
                        break;
                    case 'n':
                        result.Append(Number(date.Minute, run));
                        break;
                    case 's':
                        result.Append(Number(date.Second, run));
                        break;
                    default:
                        result.Append(style, i, run);
                        break;
                }
                if (char.IsLetter(c))
                    afterHour = c == 'h';
                i += run;
            }
            return result.ToString();
        }

        static string Number(int value, int width)
        {
            return width >= 2 ? value.ToString("00") : value.ToString();
        }
    }
}

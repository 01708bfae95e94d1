/*
 * Renders a DateTime as local short date, a space, then short time; Utc and Unspecified values are
 * converted as if UTC.
 */
using System;

namespace Core.Extensions
{
    public static class DateTimeExtension
    {
        public static string GetLocalDateString(this DateTime value)
        {
            DateTime temp = value.Kind == DateTimeKind.Local ? value : value.ToLocalTime();

            return temp.ToShortDateString() + " " + temp.ToShortTimeString();
        }
    }
}

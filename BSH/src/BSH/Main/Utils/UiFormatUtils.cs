/*
 * Formats a timestamp for display, labelling today and yesterday in German and otherwise writing
 * the full date, always followed by the short local time.
 */
using System;

namespace BSH.Main.Utils
{
    public static class UiFormatUtils
    {
        public static string HumanizeDate(this DateTime date)
        {
            if (date.Date == DateTime.Today)
                return "Heute " + date.ToShortTimeString();
            // Only the date part is compared, so any time on the previous calendar day counts as
            // yesterday.
            if (date.Date.AddDays(1d) == DateTime.Today)
                return "Gestern " + date.ToShortTimeString();

            return date.Date.ToString("dd. MMMM yyyy ") + date.ToShortTimeString();
        }
    }
}

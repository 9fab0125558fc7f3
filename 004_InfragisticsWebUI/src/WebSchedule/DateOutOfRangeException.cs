/*
 * Exception for a date outside an allowed range, keeping the given date and both bounds for its
 * Message.
 */
using System;

namespace Infragistics.WebUI.WebSchedule
{
    public class DateOutOfRangeException : System.Exception
    {
        private DateTime supplied;
        private DateTime min;
        private DateTime max;

        public DateOutOfRangeException(DateTime supplied, DateTime min, DateTime max)
        {
            this.supplied = supplied;
            this.min = min;
            this.max = max;
        }

        public override string Message
        {
            get
            {
                // ToShortDateString formats each date in the current culture, so the text follows
                // the thread's culture.
                return string.Format("The Date entered ({0}) was out of range.  Please enter a date between {1} and {2}.",
                    supplied.ToShortDateString(),
                    min.ToShortDateString(),
                    max.ToShortDateString());
            }
        }
    }
}

/*
 * Exception for a date string that could not be parsed; Message puts the string it was given into
 * a fixed English prompt.
 */
using System;

namespace Infragistics.WebUI.WebSchedule
{
    public class DateFormatException : System.Exception
    {
        private string date;

        public DateFormatException(string date)
        {
            this.date = date;
        }
        public override string Message
        {
            get
            {
                return string.Format("Please enter a valid Date string.  The value entered ({0}), is not a valid format.", date);
            }
        }
    }
}

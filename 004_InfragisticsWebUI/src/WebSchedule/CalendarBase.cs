using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.ComponentModel;
using Infragistics.WebUI.Shared;

namespace Infragistics.WebUI.WebSchedule
{
    /// <summary>
    /// Base class for custom calendars.
    /// </summary>
    public abstract class CalendarBase : WebControl, ICalendar 
    {
        /// <summary>
        /// Gets or sets the currently selected date.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]		
        public virtual DateTime SelectedDate
        {
            get{ return DateTime.Today; }
            set{ }
        }
    }
}

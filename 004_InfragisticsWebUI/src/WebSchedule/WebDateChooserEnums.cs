using System;

namespace Infragistics.WebUI.WebSchedule
{
	#region WebDateChooserAutoPostBack

	/// <summary>
	/// Specifies whether certain events cause automatic postback.
	/// </summary>
	internal enum PostChange
	{
		/// <summary>
		/// No automatic posting will take place. 
		/// </summary>
		None
			= 0,

		/// <summary>
		/// Turns on automatic posting. To turn it on for all 
		/// supported properties pass a reference to a 
		/// WebDateChooserAutoPostBack class instance in which all properties are set to true.
		/// </summary>
		On
			= 1,

		/// <summary>
		/// No automatic posting will take place.
		/// </summary>
		Off
			= 2

	}
	#endregion WebDateChooserAutoPostBack

	#region NullValueRepresentation

	/// <summary>
	/// Determines how to represent a null value in the Control's textbox.
	/// Valid values are 'NotSet' , 'DBNull', 'Null', 'DateTime_MinValue'.
	/// </summary>
	public enum NullValueRepresentation
	{
		/// <summary>
		/// When set to NotSet, nothing will be displayed in the Control's textbox when the value is null. If no date is selected, a watermark(Watermark property) will be set. 
		/// </summary>
		NotSet
			= 0,

		/// <summary>
		/// Will display '(DBNull)', when the value is null.
		/// </summary>
		DBNull
			= 1,

		/// <summary>
		/// Will display '(Null)', when the Control's Value property is null.
		/// </summary>
		Null
			= 2,

		/// <summary>
		/// Will display '(DateTime.MinValue)', when the Control's Value property is null.
		/// </summary>
		DateTime_MinValue
			= 3
	}
	#endregion NullValueRepresentation

	#region WebCalendar

	#region VisibleDays
	/// <summary>
	/// Determines which days are visible in the Calendar.
	/// Valid values are 'None', 'WeekDays' and 'AllDays'.
	/// </summary>
	public enum VisibleDays
	{
		/// <summary>
		/// Displays every day in the months.
		/// </summary>
		AllDays
			= 0,

		/// <summary>
		/// Displays only the weekdays (Monday ... Friday).
		/// </summary>
		WeekDays
			= 1,

		/// <summary>
		/// Does not display any days in the months.
		/// </summary>
		None
			= 2
	}
	#endregion VisibleDays

	#region BrowserTarget
	/// <summary>
	/// Specifies the default target browser type for the control. 
	/// </summary>
	public enum BrowserTarget
	{
		/// <summary>
		/// Sets Browser type to Internet Explorer 5.5 (or higher).
		/// JavaScript automatically takes advantage of IE-specific capabilities when IE is the 
		/// browser type. When this option is selected, the control automatically detects 
		/// the browser type at runtime and renders for the matching browser capabilities.
		/// Makes use of WebUIValidation.js client-file
		/// </summary>
		UpLevel
			= 0,

		/// <summary>
		/// Sets Browser type to a browser other than Internet Explorer 5.5 or higher.
		/// </summary>
		DownLevel
			= 1,

		/// <summary>
		/// Sets Browser type to auto detect. At run time, the control automatically checks the browser it is being requested by and 
		/// sets BrowserTarget type to matching properties.
		/// </summary>
		Auto

			= 2,
	}
	#endregion BrowserTarget
	#region CalendarPresetNextPrevFormat
	/// <summary>
	/// Determines how to format the NextMonthText and PreviousMonthText 
	/// properties of a Calendar instance. 
	/// </summary>
	public enum CalendarPresetNextPrevFormat
	{
		/// <summary>
		/// No format will be imposed on the next month's text property.
		/// </summary>
		NoChange
			= -1,

		/// <summary>
		/// No format will be imposed on the next month's text property.
		/// </summary>
		CustomText
			= 0,

		/// <summary>
		/// Displays the previous and next months as abbreviated text
		/// values on the next and previous buttons.
		/// </summary>
		ShortMonth
			= 1,

		/// <summary>
		/// Displays the next and previous months as general
		/// text (e.g., June, July) or as month and year values 
		/// (e.g., June 2004, July 2004) on the next and previous buttons, 
		/// depending on whether the Calendar.Month and Calendar.Year
		/// properties are set.
		/// </summary>
		FullMonth
			= 2,

		/// <summary>
		/// Displays a triangle next to the previous month and
		/// next month. The preview of the respective month
		/// is shown in a tooltip.
		/// </summary>
		SmallTriangle
			= 3,

		/// <summary>
		/// Displays a triangle next to the previous month and
		/// next month. The preview of the respective month
		/// is shown in a tooltip.
		/// </summary>
		Triangle
			= 4
	}
	#endregion  CalendarPresetDateFormat
	#region CalendarStylePreset
	/// <summary>
	/// This enumeration specifies the preset styles for the Calendar.
	/// </summary>
	public enum CalendarStylePreset
	{
		/// <summary>
		/// Do not change the current style.
		/// </summary>
		NoChange
			= 0,

		/// <summary>
		/// Portray the default style.
		/// </summary>
		Default
			= 1,

		/// <summary>
		/// Portray a simple style.
		/// </summary>
		Simple
			= 2,

		/// <summary>
		/// Portray a professional style 1.
		/// </summary>
		Professional1
			= 3,

		/// <summary>
		/// Portray a professional style 2.
		/// </summary>
		Professional2
			= 4,

		/// <summary>
		/// Portray a classic style.
		/// </summary>
		Classic
			= 5,

		/// <summary>
		/// Portray a colorful style 1.
		/// </summary>
		Colorful1
			= 6,

		/// <summary>
		/// Portray a colorful style 2.
		/// </summary>
		Colorful2
			= 7,

		/// <summary>
		/// [Obsolete] Portray a blue style 1.
		/// </summary>
		Blue1
			= 8,

		/// <summary>
		/// [Obsolete] Portray a blue style 2.
		/// </summary>
		Blue2
			= 9,

		/// <summary>
		/// [Obsolete] Portray a blue style 3.
		/// </summary>
		Blue3
			= 10,

		/// <summary>
		/// (Obsolete) Portray a Rose style.
		/// </summary>
		Rose
			= 11,

		/// <summary>
		/// (Obsolete) Portray a silver style.
		/// </summary>
		Silver
			= 12,

		/// <summary>
		/// [Obsolete] Portray a metal style.
		/// </summary>
		Metal
			= 13,

		/// <summary>
		/// [Obsolete] Portray a light gray 1 style.
		/// </summary>
		LightGray1
			= 14,

		/// <summary>
		/// [Obsolete] Portray a light gray 2 style.
		/// </summary>
		LightGray2
			= 15,

		/// <summary>
		/// [Obsolete] Portray a light gray 3 style.
		/// </summary>
		LightGray3
			= 16,

		/// <summary>
		/// [Obsolete] Portray a light gray with borders style.
		/// </summary>
		LightGrayWithBorders
			= 17,

		/// <summary>
		/// [Obsolete] Portray a blue with borders style.
		/// </summary>
		BlueWithBorders
			= 18,

		/// <summary>
		/// Portray a Black style.
		/// </summary>
		Black
			= 19
	}
	#endregion CalendarStylePreset

	/// <summary>
	/// Specifies the grid lines to display.
	/// </summary>
	public enum GridLinesType
	{
		/// <summary>
		/// No grid lines will be drawn.
		/// </summary>
		None	= 0,
		/// <summary>
		/// Only vertical grid lines will be drawn.
		/// </summary>
		Vertical	= 1,
		/// <summary>
		/// Only horizontal grid lines will be drawn.
		/// </summary>
		Horizontal	= 2,
		/// <summary>
		/// Both vertical and horizontal grid lines will be drawn.
		/// </summary>
		Both	= 3
	}
	#region DateFormat
	/// <summary>
	/// Custom formatting for the display of the dates.
	/// Valid values are 'Short' and 'Long'
	/// </summary>
	public enum DateFormat
	{
		/// <summary>
		/// Displays the day number followed by the short month name and the full year. 
		/// </summary>
		Short
			= 0,

		/// <summary>
		/// Displays the day number, followed by the full month name, followed by the year. 
		/// </summary>
		Long
			= 1
	}
	#endregion DateFormat
	#endregion WebCalendar

}

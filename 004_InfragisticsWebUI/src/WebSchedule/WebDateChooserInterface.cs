using System;
using System.Security.Permissions;
using Infragistics.WebUI.WebDropDown;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	///  Defines drop-down functionality
	/// </summary>
	public interface ICanDropDown
	{
		/// <summary>
		/// Visibility of the dropdown panel
		/// </summary>
		bool DropDownVisible { get; set; }
	}

	/// <summary>
	/// Defines Calendar functionality
	/// </summary>
	public interface ICalendar
	{
		/// <summary>
		/// The selected date for the calendar
		/// </summary>
		DateTime SelectedDate { get; set; }
	}
}

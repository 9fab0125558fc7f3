namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// Specifies which calendar events post the page back.
	/// </summary>
	public class CalendarAutoPostBack
	{
		/// <summary>
		/// Whether a change of the visible month posts the page back.
		/// </summary>
		public bool VisibleMonthChanged { get; set; }
	}
}

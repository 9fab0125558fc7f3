namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// The data of a <see cref="VisibleMonthChangedHandler"/> event.
	/// </summary>
	public class VisibleMonthChangedEventArgs : System.EventArgs
	{
	}
}

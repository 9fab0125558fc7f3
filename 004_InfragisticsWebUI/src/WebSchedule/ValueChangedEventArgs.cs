namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// The data of a <see cref="ValueChangedHandler"/> event.
	/// </summary>
	public class ValueChangedEventArgs : System.EventArgs
	{
	}
}

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// Represents the method that handles a change of the selected value.
	/// </summary>
	/// <param name="sender">The source of the event.</param>
	/// <param name="e">The event data.</param>
	public delegate void ValueChangedHandler( object sender, ValueChangedEventArgs e );
}

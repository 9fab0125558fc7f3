// A page author's part: set up a date chooser (the drop-down with its calendar), apply the
// browser's client state, keep the settings in view state across a postback, and report a date error.
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using Infragistics.WebUI.WebDropDown;
using Infragistics.WebUI.WebSchedule;
using Infragistics.WebUI.WebSchedule.Util;

class Program
{
	static readonly LosFormatter formatter = new LosFormatter();

	// What the page writes into its hidden view state field, and reads back on the postback.
	static string Save(IStateManager part)
	{
		StringWriter field = new StringWriter();
		formatter.Serialize(field, part.SaveViewState());
		return field.ToString();
	}

	static void Load(IStateManager part, string field)
	{
		part.LoadViewState(formatter.Deserialize(field));
	}

	static WebDateChooser Chooser(out WebDateChooserClientSideEvents events)
	{
		WebDateChooser chooser = new WebDateChooser();
		chooser.ID = "birthday";
		events = new WebDateChooserClientSideEvents(chooser);
		return chooser;
	}

	static void Main()
	{
		CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture;
		WebDateChooserClientSideEvents events;
		WebDateChooser chooser = Chooser(out events);
		CalendarLayout layout = chooser.Calendar.Layout;
		chooser.MinDate = new DateTime(1900, 1, 1);
		chooser.MaxDate = DateTime.Today;

		// The page starts tracking view state after its markup's settings are in.
		events.CalendarDateClicked = "dateClicked";
		((IStateManager)layout).TrackViewState();
		((IStateManager)events).TrackViewState();
		((IStateManager)chooser.DropButton).TrackViewState();
		((IStateManager)chooser.ExpandEffects).TrackViewState();

		layout.Culture = new CultureInfo("de-DE");
		layout.DayNameFormat = DayNameFormat.FirstTwoLetters;
		layout.FirstDayOfWeek = FirstDayOfWeek.Monday;
		layout.SelectedDayStyle.BackColor = Color.Navy;
		events.InitializeDateChooser = "initChooser";
		events.CalendarValueChanged = "calendarValueChanged";
		chooser.ClientSideEvents.BeforeDropDown = "beforeDropDown";
		chooser.DropButton.ImageUrl1 = "images/down.gif";
		chooser.DropButton.HoverStyle.BackColor = Color.LightBlue;
		chooser.ExpandEffects.Type = ExpandEffectType.Slide;
		chooser.ExpandEffects.ShadowWidth = 4;

		// The browser posts its client state back as XML.
		XmlDocument clientState = new XmlDocument();
		clientState.LoadXml("<WebDateChooser Text=\"1985-07-14\" DropDownAlignment=\"Right\">"
			+ "<DropButton AlternateText=\"Open%20calendar\" /><ExpandEffects Duration=\"150\" /></WebDateChooser>");
		ClientStateXmlParser.ProcessXmlData(chooser, clientState.DocumentElement, chooser);

		string layoutField = Save(layout), eventsField = Save(events);
		string buttonField = Save(chooser.DropButton), effectsField = Save(chooser.ExpandEffects);
		Console.WriteLine("view state: {0} characters", layoutField.Length + eventsField.Length + buttonField.Length + effectsField.Length);

		// The postback: a new control is built and its view state reloaded.
		WebDateChooserClientSideEvents backEvents;
		WebDateChooser back = Chooser(out backEvents);
		Load(back.Calendar.Layout, layoutField);
		Load(backEvents, eventsField);
		Load(back.DropButton, buttonField);
		Load(back.ExpandEffects, effectsField);

		Console.WriteLine("text:            {0} (aligned {1})", chooser.Text, chooser.DropDownAlignment);
		Console.WriteLine("culture:         {0}, day names {1}, week from {2}", back.Calendar.Layout.Culture.Name, back.Calendar.Layout.DayNameFormat, back.Calendar.Layout.FirstDayOfWeek);
		Console.WriteLine("selected day:    {0}", back.Calendar.Layout.SelectedDayStyle.BackColor.Name);
		Console.WriteLine("events:          init={0}, calendar value changed={1}", backEvents.InitializeDateChooser, backEvents.CalendarValueChanged);
		Console.WriteLine("button:          {0} '{1}' hover {2}", back.DropButton.ImageUrl1, back.DropButton.AlternateText, back.DropButton.HoverStyle.BackColor.Name);
		Console.WriteLine("effects:         {0}, {1} ms", back.ExpandEffects, back.ExpandEffects.Duration);

		DateTime date = DateTime.Parse(chooser.Text, CultureInfo.InvariantCulture);
		Console.WriteLine("chosen date:     {0:yyyy-MM-dd}", date);
		DateTime tooLate = DateTime.Today.AddYears(1);
		if (tooLate > chooser.MaxDate)
			Console.WriteLine("date error:      {0}", new DateOutOfRangeException(tooLate, chooser.MinDate, chooser.MaxDate).Message);
	}
}

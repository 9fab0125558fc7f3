/*
 * Tests for the calendar layout, the date chooser and its drop-down, the client state XML parser,
 * the date exceptions and the design-time date editor, using xUnit. Most tests use the same round
 * trip. They start view state tracking, set properties, save the state, pass it through RoundTrip
 * and load it into a fresh object, then compare the values. Tracking has to start before the
 * values are set, because a StateBag only saves entries that changed while it was tracking.
 * Loading comes before tracking, in the order a page uses on postback.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Xml;
using Infragistics.WebUI.Design;
using Infragistics.WebUI.WebDropDown;
using Infragistics.WebUI.WebSchedule;
using Infragistics.WebUI.WebSchedule.Util;
using Xunit;

namespace InfragisticsWebUI.Tests
{
	/// <summary>
	/// Calendar layout tests; the other test classes also use their RoundTrip helper.
	/// </summary>
	public class CalendarLayoutTests
	{
		// Passes the state through the page's own view state formatter, as a postback does.
		internal static object RoundTrip(object state)
		{
			// LosFormatter is the formatter a page uses for its view state. Serializing to a
			// string and reading it back fails on any state item the formatter cannot write, which
			// an in-memory handoff would let through.
			LosFormatter formatter = new LosFormatter();
			StringWriter writer = new StringWriter();
			formatter.Serialize(writer, state);
			return formatter.Deserialize(writer.ToString());
		}

		[Fact]
		public void Layout_keeps_dates_culture_day_names_and_styles_in_view_state_and_resets()
		{
			// Tracking starts before any setting, so each value set below is recorded in the saved
			// state.
			CalendarLayout layout = new WebCalendar().Layout;
			((IStateManager)layout).TrackViewState();
			layout.SelectedDate = new DateTime(2024, 3, 15);
			// With no VisibleMonth of its own, the layout reads back the selected date itself, not
			// the first day of its month.
			Assert.Equal(new DateTime(2024, 3, 15), layout.VisibleMonth);
			layout.VisibleMonth = new DateTime(2024, 5, 1);
			layout.MinDate = new DateTime(2024, 1, 1);
			layout.MaxDate = new DateTime(2024, 12, 31);
			layout.Culture = new CultureInfo("de-DE");
			layout.DayNameFormat = DayNameFormat.Full;
			layout.VisibleDayNames = VisibleDays.WeekDays;
			layout.DayStyle.BackColor = Color.Yellow;
			layout.CalendarStyle.Width = Unit.Pixel(200);

			// The copy loads the state first and only then starts tracking.
			CalendarLayout copy = new WebCalendar().Layout;
			((IStateManager)copy).LoadViewState(RoundTrip(((IStateManager)layout).SaveViewState()));
			((IStateManager)copy).TrackViewState();

			Assert.Equal(new DateTime(2024, 3, 15), copy.SelectedDate);
			Assert.Equal(new DateTime(2024, 5, 1), copy.VisibleMonth);
			Assert.Equal(new DateTime(2024, 1, 1), copy.MinDate);
			Assert.Equal(new DateTime(2024, 12, 31), copy.MaxDate);
			Assert.Equal("de-DE", copy.Culture.Name);
			Assert.Equal(DayNameFormat.Full, copy.DayNameFormat);
			Assert.Equal(VisibleDays.WeekDays, copy.VisibleDayNames);
			Assert.Equal(Color.Yellow, copy.DayStyle.BackColor);
			Assert.Equal(Unit.Pixel(200), copy.CalendarStyle.Width);
			// Once any setting is held, ToString reports "(Has Data)".
			Assert.Equal("(Has Data)", copy.ToString());

			// Reset returns the dates, the day name format and the styles to their defaults:
			// MinDate becomes DateTime.MinValue, the format becomes Short and the style values
			// become empty.
			copy.Reset();
			Assert.Equal(DateTime.MinValue, copy.MinDate);
			Assert.Equal(DayNameFormat.Short, copy.DayNameFormat);
			Assert.True(copy.DayStyle.BackColor.IsEmpty);
			Assert.True(copy.CalendarStyle.Width.IsEmpty);
		}

		[Fact]
		public void Layout_without_null_dates_selects_today()
		{
			CalendarLayout layout = new WebCalendar().Layout;
			((IStateManager)layout).TrackViewState();
			// While nulls are allowed, an unset SelectedDate reads as DateTime.MinValue; once
			// AllowNull is off it reads as today, and so does VisibleMonth.
			Assert.Equal(DateTime.MinValue, layout.SelectedDate);
			layout.AllowNull = false;
			Assert.Equal(DateTime.Today, layout.SelectedDate);
			Assert.Equal(DateTime.Today, layout.VisibleMonth);
		}

		[Fact]
		public void Layout_of_a_date_chooser_takes_its_range_from_the_chooser()
		{
			// A chooser's MinDate and MaxDate win over the layout: the MaxDate set on the layout
			// below does not show through.
			WebDateChooser chooser = new WebDateChooser();
			chooser.MinDate = new DateTime(2020, 1, 1);
			chooser.MaxDate = new DateTime(2020, 6, 30);
			CalendarLayout layout = chooser.Calendar.Layout;
			layout.MaxDate = new DateTime(2030, 1, 1);
			Assert.Equal(new DateTime(2020, 1, 1), layout.MinDate);
			Assert.Equal(new DateTime(2020, 6, 30), layout.MaxDate);
		}

		[Fact]
		public void Layout_without_view_state_keeps_dates_in_the_layout()
		{
			// With view state off, the layout still holds the date for the current request, but
			// SaveViewState returns null.
			WebCalendar calendar = new WebCalendar();
			calendar.EnableViewState = false;
			CalendarLayout layout = calendar.Layout;
			((IStateManager)layout).TrackViewState();
			layout.SelectedDate = new DateTime(2024, 7, 4);
			Assert.Equal(new DateTime(2024, 7, 4), layout.SelectedDate);
			Assert.Null(((IStateManager)layout).SaveViewState());
		}

		[Fact]
		public void Layout_on_its_own_takes_and_resets_a_culture()
		{
			// A layout made on its own, with no calendar, still takes a culture; ResetCulture sets
			// it back to null.
			CalendarLayout layout = new CalendarLayout();
			layout.Culture = new CultureInfo("de-DE");
			Assert.Equal("de-DE", layout.Culture.Name);
			layout.ResetCulture();
			Assert.Null(layout.Culture);
		}

		[Fact]
		public void Layout_styles_made_before_its_view_state_are_tracked_and_reset()
		{
			// The style is made and set before tracking. Only the change made after tracking
			// starts is checked on the copy, since only that one is saved.
			CalendarLayout layout = new CalendarLayout();
			layout.DayStyle.BackColor = Color.Yellow;
			((IStateManager)layout).TrackViewState();
			layout.DayStyle.ForeColor = Color.Red;
			CalendarLayout copy = new CalendarLayout();
			((IStateManager)copy).LoadViewState(RoundTrip(((IStateManager)layout).SaveViewState()));
			Assert.Equal(Color.Red, copy.DayStyle.ForeColor);

			// ResetAppearance clears a style even when no tracking ever started.
			CalendarLayout untracked = new CalendarLayout();
			untracked.DayStyle.BackColor = Color.Yellow;
			untracked.ResetAppearance();
			Assert.True(untracked.DayStyle.BackColor.IsEmpty);
		}

		[Fact]
		public void Layout_refuses_a_neutral_culture()
		{
			CalendarLayout layout = new WebCalendar().Layout;
			// A neutral culture such as "de" is refused with an ArgumentException; the specific
			// culture "de-DE" is accepted in the tests above.
			ArgumentException error = Assert.Throws<ArgumentException>(() => layout.Culture = new CultureInfo("de"));
			Assert.Contains("neutral culture", error.Message);
		}
	}

	/// <summary>
	/// Tests that the chooser's client events and auto-postback wrappers pass their
	/// Calendar-prefixed settings on to the calendar inside the chooser.
	/// </summary>
	public class DateChooserTests
	{
		[Fact]
		public void Client_events_and_postback_settings_pass_to_the_calendar()
		{
			WebDateChooser chooser = new WebDateChooser();
			// CalendarDateClicked is stored as the calendar's DateClicked. It is set before
			// tracking, so it is not checked after the reload.
			WebDateChooserClientSideEvents events = new WebDateChooserClientSideEvents(chooser);
			events.CalendarDateClicked = "dateClicked";
			Assert.Equal("dateClicked", chooser.Calendar.ClientSideEvents.DateClicked);
			events.TrackViewState();
			events.InitializeDateChooser = "init";
			events.CalendarValueChanged = "valueChanged";
			events.CalendarRenderDay = "renderDay";

			// CalendarMonthChanged maps to the calendar's VisibleMonthChanged. ToString lists the
			// flags that are on, separated by a space.
			WebDateChooserAutoPostBack postBack = new WebDateChooserAutoPostBack(chooser);
			postBack.ValueChanged = true;
			postBack.CalendarMonthChanged = true;
			Assert.True(chooser.Calendar.AutoPostBack.VisibleMonthChanged);
			Assert.Equal("ValueChanged CalendarMonthChanged", postBack.ToString());

			WebDateChooser reloaded = new WebDateChooser();
			WebDateChooserClientSideEvents reloadedEvents = new WebDateChooserClientSideEvents(reloaded);
			// After reloading into a new chooser, InitializeDateChooser reads back from the
			// wrapper and CalendarValueChanged lands on the new calendar's ValueChanged.
			reloadedEvents.LoadViewState(CalendarLayoutTests.RoundTrip(events.SaveViewState()));
			Assert.Equal("init", reloadedEvents.InitializeDateChooser);
			Assert.Equal("valueChanged", reloaded.Calendar.ClientSideEvents.ValueChanged);
			Assert.Equal("renderDay", reloadedEvents.CalendarRenderDay);
		}

		[Fact]
		public void Postback_on_month_change_follows_the_calendar_until_set()
		{
			WebDateChooser chooser = new WebDateChooser();
			WebDateChooserAutoPostBack postBack = new WebDateChooserAutoPostBack(chooser);
			// Until it is set on the wrapper, CalendarMonthChanged reads the calendar's own
			// VisibleMonthChanged flag.
			Assert.False(postBack.CalendarMonthChanged);
			chooser.Calendar.AutoPostBack.VisibleMonthChanged = true;
			Assert.True(postBack.CalendarMonthChanged);
			Assert.Equal("CalendarMonthChanged", postBack.ToString());
		}
	}

	public class DropDownTests
	{
		// What the page does with the control's view state.
		private class PageDateChooser : WebDateChooser
		{
			public void Track() { TrackViewState(); }
			public object Save() { return SaveViewState(); }
			public void Reload(object state) { LoadViewState(state); }
		}

		[Fact]
		public void Drop_down_settings_are_kept_in_view_state()
		{
			PageDateChooser chooser = new PageDateChooser();
			chooser.Track();
			chooser.Editable = false;
			chooser.Text = "15.03.2024";
			chooser.DropDownAlignment = DropDownAlignment.Right;
			chooser.ExpandEffects.Type = ExpandEffectType.Fade;
			chooser.ExpandEffects.ShadowWidth = 3;
			chooser.ClientSideEvents.BeforeDropDown = "beforeDropDown";
			chooser.PanelStyle.BackColor = Color.Blue;

			PageDateChooser reloaded = new PageDateChooser();
			reloaded.Reload(CalendarLayoutTests.RoundTrip(chooser.Save()));
			Assert.False(reloaded.Editable);
			Assert.Equal("15.03.2024", reloaded.Text);
			Assert.Equal(DropDownAlignment.Right, reloaded.DropDownAlignment);
			// ExpandEffects describes itself as "Shadow: Npx, Effect: Type", here with 3 and Fade.
			Assert.Equal("Shadow: 3px, Effect: Fade", reloaded.ExpandEffects.ToString());
			Assert.Equal("beforeDropDown", reloaded.ClientSideEvents.BeforeDropDown);
			Assert.Equal(Color.Blue, reloaded.PanelStyle.BackColor);

			// The button's state is saved through its own IStateManager, separately from the
			// chooser state saved above.
			DropButton button = chooser.DropButton;
			((IStateManager)button).TrackViewState();
			button.ImageUrl1 = "up.gif";
			button.HoverStyle.BackColor = Color.Red;
			DropButton reloadedButton = new DropButton();
			((IStateManager)reloadedButton).LoadViewState(CalendarLayoutTests.RoundTrip(((IStateManager)button).SaveViewState()));
			Assert.Equal("up.gif", reloadedButton.ImageUrl1);
			Assert.Equal(Color.Red, reloadedButton.HoverStyle.BackColor);
			// A style made before tracking starts keeps the changes made after it.
			DropButton styled = new DropButton();
			// The style is fetched before the button starts tracking; its later change must still
			// reach the saved state.
			var style = styled.Style;
			((IStateManager)styled).TrackViewState();
			style.BackColor = Color.Green;
			DropButton reloadedStyled = new DropButton();
			((IStateManager)reloadedStyled).LoadViewState(CalendarLayoutTests.RoundTrip(((IStateManager)styled).SaveViewState()));
			Assert.Equal(Color.Green, reloadedStyled.Style.BackColor);
			// A button that holds settings reports "(Has Data)", and an empty string after Reset.
			Assert.Equal("(Has Data)", reloadedButton.ToString());
			reloadedButton.Reset();
			Assert.Equal("", reloadedButton.ToString());
		}

		[Fact]
		public void Drop_down_renders_its_style_and_panel()
		{
			WebDateChooser chooser = new WebDateChooser();
			chooser.ID = "chooser";
			// Setting PanelTemplate makes DropDownPanel the chooser's first child control. No size
			// or border is set, so the width, height and inset border checked below are the
			// rendered defaults.
			chooser.PanelTemplate = new CompiledTemplateBuilder(panel => panel.Controls.Add(new LiteralControl("<b>calendar</b>")));
			Assert.Same(chooser.DropDownPanel, chooser.Controls[0]);
			StringWriter text = new StringWriter();
			chooser.RenderControl(new HtmlTextWriter(text));
			string html = text.ToString();
			Assert.Contains("id=\"chooser\"", html);
			Assert.Contains("width:200px", html);
			Assert.Contains("height:22px", html);
			Assert.Contains("border-style:Inset", html);
			Assert.Contains("<b>calendar</b>", html);
		}

		[Fact]
		public void Render_props_refuse_a_foreign_view_state()
		{
			PageDateChooser chooser = new PageDateChooser();
			// A Pair whose first part is null and whose second is a two-item array is refused with
			// the exact message checked below.
			ArgumentException error = Assert.Throws<ArgumentException>(() => chooser.Reload(new Pair(null, new object[2])));
			Assert.Equal("The view state is not valid for this control.", error.Message);
		}

	}

	public class ClientStateTests
	{
		/// <summary>
		/// Parses the text and returns its root element, which is the form the parser takes.
		/// </summary>
		private static XmlNode Xml(string xml)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(xml);
			return doc.DocumentElement;
		}

		[Fact]
		public void Client_state_xml_sets_the_control_and_its_parts()
		{
			WebDateChooser chooser = new WebDateChooser();
			// Attribute values are URL-encoded: "%2E" decodes to a dot. The unknown attribute is
			// ignored. Child elements named after the control's parts (DropButton, ExpandEffects)
			// set those parts' properties.
			ClientStateXmlParser.ProcessXmlData(chooser, Xml(
				"<WebDateChooser Text=\"15%2E03%2E2024\" Editable=\"False\" DropDownAlignment=\"Center\" Value=\"x\" Unknown=\"1\">" +
				"<DropButton ImageUrl1=\"up.gif\" /><ExpandEffects Type=\"Iris\" Duration=\"500\" /></WebDateChooser>"), chooser);
			Assert.Equal("15.03.2024", chooser.Text);
			Assert.False(chooser.Editable);
			Assert.Equal(DropDownAlignment.Center, chooser.DropDownAlignment);
			Assert.Equal("x", chooser.Value);
			Assert.Equal("up.gif", chooser.DropButton.ImageUrl1);
			Assert.Equal(ExpandEffectType.Iris, chooser.ExpandEffects.Type);
			Assert.Equal(500, chooser.ExpandEffects.Duration);
		}

		[Fact]
		public void Client_state_xml_ignores_case_down_to_the_parts_when_asked()
		{
			WebDateChooser chooser = new WebDateChooser();
			// With the last argument true, element and attribute names match without regard to
			// case, in the child parts as well as on the control.
			ClientStateXmlParser.ProcessXmlData(chooser, Xml("<c text=\"a\"><dropbutton imageurl2=\"down.gif\" /></c>"), chooser, true);
			Assert.Equal("a", chooser.Text);
			Assert.Equal("down.gif", chooser.DropButton.ImageUrl2);
		}

		[Fact]
		public void Client_state_xml_fills_an_array_by_index()
		{
			int[] values = new int[3];
			// With an array as the target, each child's Index picks a slot and its Value fills it.
			// The element without a Value leaves slot 2 at 0, and slot 0 is never named.
			ClientStateXmlParser.ProcessXmlData(new WebDateChooser(), Xml("<a><i Index=\"1\" Value=\"7\" /><i Index=\"2\" /></a>"), values);
			Assert.Equal(new[] { 0, 7, 0 }, values);
		}
	}

	public class DateErrorTests
	{
		[Fact]
		public void Date_errors_tell_what_is_wrong()
		{
			// The culture is switched to the invariant culture so the dates in the range message
			// come out as month/day/year. It is restored in finally so later tests on this thread
			// keep their culture.
			CultureInfo culture = Thread.CurrentThread.CurrentCulture;
			Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
			try
			{
				Assert.Equal("The Date entered (03/15/2024) was out of range.  Please enter a date between 01/01/2024 and 02/29/2024.",
					new DateOutOfRangeException(new DateTime(2024, 3, 15), new DateTime(2024, 1, 1), new DateTime(2024, 2, 29)).Message);
			}
			finally
			{
				Thread.CurrentThread.CurrentCulture = culture;
			}
			Assert.Equal("Please enter a valid Date string.  The value entered (31.02.), is not a valid format.", new DateFormatException("31.02.").Message);
			Assert.Equal("The date value is null.", new NullDateException().Message);
			Assert.Equal("no date", new NullDateException("no date").Message);
		}
	}

	public class DateValueEditorTests
	{
		/// <summary>
		/// Minimal designer context: its property is always the owner's MinDate, and it offers no
		/// services.
		/// </summary>
		private class Context : ITypeDescriptorContext
		{
			public object Owner;
			public IContainer Container { get; set; }
			public object Instance { get { return Owner; } }
			public PropertyDescriptor PropertyDescriptor { get { return TypeDescriptor.GetProperties(Owner)["MinDate"]; } }
			public bool OnComponentChanging() { return true; }
			public void OnComponentChanged() { }
			public object GetService(Type serviceType) { return null; }
		}

		// The designer's drop-down service; the user picks Picked, or closes the drop-down when it is null.
		private class EditorService : IWindowsFormsEditorService, IServiceProvider
		{
			public DateTime? Picked;
			public bool Closed;

			public object GetService(Type serviceType) { return serviceType == typeof(IWindowsFormsEditorService) ? this : null; }
			public void CloseDropDown() { Closed = true; }
			public DialogResult ShowDialog(Form dialog) { return DialogResult.None; }

			public void DropDownControl(System.Windows.Forms.Control control)
			{
				if (Picked == null) return;
				MonthCalendar calendar = (MonthCalendar)control;
				calendar.SetDate(Picked.Value);
				typeof(MonthCalendar).GetMethod("OnDateSelected", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
					.Invoke(calendar, new object[] { new DateRangeEventArgs(Picked.Value, Picked.Value) });
			}
		}

		/// <summary>
		/// Adding the chooser to a container gives it a site, as it would have in a designer.
		/// </summary>
		private static Context DesignerContext()
		{
			WebDateChooser chooser = new WebDateChooser();
			Container container = new Container();
			container.Add(chooser);
			return new Context { Owner = chooser, Container = container };
		}

		[Fact]
		public void Designer_edits_a_date_in_the_drop_down_calendar()
		{
			EditorService service = new EditorService { Picked = new DateTime(2024, 3, 15) };
			DateValueEditor editor = new DateValueEditor();
			Context context = DesignerContext();
			Assert.Equal(System.Drawing.Design.UITypeEditorEditStyle.DropDown, editor.GetEditStyle(context));
			// The editor returns the picked date and closes the drop-down.
			Assert.Equal(new DateTime(2024, 3, 15), editor.EditValue(context, service, new DateTime(2020, 1, 1)));
			Assert.True(service.Closed);
		}

		[Fact]
		public void Designer_closing_without_a_date_gives_no_date()
		{
			DateValueEditor editor = new DateValueEditor();
			// Closing without picking gives DBNull.Value. The pick made in the next call is not
			// carried over to the edit that follows it.
			Assert.Equal(DBNull.Value, editor.EditValue(DesignerContext(), new EditorService(), new DateTime(2020, 1, 1)));
			editor.EditValue(DesignerContext(), new EditorService { Picked = new DateTime(2024, 3, 15) }, null);
			Assert.Equal(DBNull.Value, editor.EditValue(DesignerContext(), new EditorService(), new DateTime(2020, 1, 1)));
			// With no context, the value comes back unchanged and the edit style is None.
			Assert.Equal("unchanged", editor.EditValue(null, new EditorService(), "unchanged"));
			Assert.Equal(System.Drawing.Design.UITypeEditorEditStyle.None, editor.GetEditStyle(null));
		}
	}
}

using System;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Globalization;
using System.Drawing;
using System.Drawing.Design;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.Design;

using Infragistics.WebUI.Design;
using Infragistics.WebUI.Shared;
using Infragistics.WebUI.WebDateChooser;

using Style = Infragistics.WebUI.Shared.Style;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// Supports the layout and most of the appearance settings of the <see cref="WebCalendar"/> control.
	/// </summary>
	/// <remarks>
	/// <p class="body">The <see cref="CalendarLayout"/> class provides most of the <see cref="WebCalendar"/> control functionality:
	/// <ul>
	/// <li>defines the calendar weekly or monthly layout </li>
	/// <li>defines the current date (through <see cref="SelectedDate"/>) and the month that's visible (through <see cref="VisibleMonth"/>)</li>
	/// <li>defines the options visible in dropdown lists </li>
	/// <li>enables/disables entire functional elements (like next/previous buttons or the header) </li>
	/// <li>provide a number of diffrent setting for the calendar appearance  </li>
	/// </ul>
	/// </p>
	/// <p class="body">In this class you can define the date that the calendar considers selected (<see cref="SelectedDate"/>) and
	/// the month that is visible (<see cref="VisibleMonth"/>). The calendar will display all the days of that month
	/// along with some of the days from the neighbouting months to make the calendar look rectangular (if the
	/// number of full rows is insufficient to display all the days of the visible month).</p>
	/// <p class="Body">When the user navigates to another month in the calendar the new month  becomes the value of the
	/// the <see cref="VisibleMonth"/> property . As the result the <see cref="CalendarLayout.GetVisibleMonth"/>
	/// function return a property value for all the <see cref="WebCalendar.Months"/> collection items.
	/// This applies also to the <see cref="WebCalendar.TodayMonth"/> property.
	/// Similarly when the user selects a date in the calendar the new value of the <see cref="SelectedDate"/> property
	/// is the value selected by the  user. The change of the selected date is automatically reflected in
	///  the <see cref="CalendarLayout.GetSelectedDate"/> function result for all the months collection items unless the
	///  <see cref="Month.SelectedDate"/> property is explicitly specified for the corresponding item.</p>
	/// </remarks>
	public class CalendarLayout : IStateManager
	{
		#region Constants

		private const string NextMonthTextDef = ">";
		private const string PrevMonthTextDef = "<";
		private const string FooterFormatDef = "Today: {0:d}";
		private const int DropDownYearsNumberDef = 20;
		private const int CellSpacingDef = 0;
		private const int CellPaddingDef = 2;

		#endregion //Constants

		#region Variables
		private Style dayStyle = null;
		private Style dayHeaderStyle = null;
		private Style weekendDayStyle = null;
		private Style todayDayStyle = null;
		private Style selectedDayStyle = null;
		private Style otherMonthDayStyle = null;
		private Style nextPrevStyle = null;
		private Style dropDownStyle = null;
		private Style titleStyle = null;
		private Style footerStyle = null;
		private Style calendarStyle = null;
		private ITemplate footerTemplate = null;
		private WebCalendar calendar = null;
		internal CultureInfo culture = null;
		private bool isTrackingViewState = false;
		private StateBag viewState = null;
		internal Object selectedDate = null;
		internal Object visibleMonth = null;

		// View State items keys.
		private const string CellPaddingID = "A";
		private const string CellSpacingID = "B";
		private const string DayNameFormatID = "C";
		private const string NextPrevFormatID = "D";
		private const string NextMonthImageUrlID = "E";
		private const string PrevMonthImageUrlID = "F";
		private const string ShowMonthDropDownID = "G";
		private const string ShowYearDropDownID = "H";
		private const string GridLineColorID = "I";
		private const string ShowGridLinesID = "J";
		private const string ShowFooterID = "K";
		private const string ShowNextPrevMonthID = "L";
		private const string ShowTitleID = "M";
		private const string NextMonthTextID = "P";
		private const string PrevMonthTextID = "Q";
		private const string TitleFormatID = "R";
		private const string FooterFormatID = "S";
		private const string FirstDayOfWeekID = "T";
		private const string SelectedDateID = "U";
		private const string VisibleDayNamesID = "V";
		private const string MaxDateID = "W";
		private const string MinDateID = "X";
		private const string VisibleMonthID = "Y";
		private const string ReadOnlyID = "Z";
		private const string AllowNullID = "A1";
		private const string DropDownYearsID = "B1";
		private const string ChangeMonthToDateClickedID = "C1";
		private const string MonthSelectorWidthID = "D1";
		private const string YearSelectorWidthID = "E1";
		private const string CultureID = "F1";
		private const string PrevMonthAlternateTextID = "G1";
		private const string NextMonthAlternateTextID = "M1";
		private const string WeekendStylePriorityID = "N1";
		private const string HideOtherMonthDaysID = "O1";

  		#endregion //Variables

		#region Constructor

		// Needed for drag-n-drop support.
		/// <summary>
		/// Constructor.
		/// </summary>
		public CalendarLayout()
		{
		}

		internal CalendarLayout( WebCalendar calendar, bool trackViewState )
		{
			this.calendar = calendar;
			if ( trackViewState )
			{
				( ( IStateManager ) this ).TrackViewState();
			}

			// Assign the localizable default footer format before it's been persisted.
			String s = SR.GetString( "L_Default_CalendarLayout_FooterFormat" );
			if ( s != null && s.Length > 0 && !CalendarLayout.FooterFormatDef.Equals( s ) )
			{
				this.FooterFormat = s;
			}
		}

		#endregion //Constructor

		#region Properties Accessible Through the Property Browser


			#region Behavior

		/// <summary>
		/// Exposes the <see cref="WebCalendar"/> instance that provides the functionality for the layout. 
		/// </summary>
		[
		DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
		Browsable( false )
		]
		public WebCalendar Calendar
		{
			get
			{
				return this.calendar;
			}
			set
			{
				this.calendar = value;
			}
		}

		/// <summary>
		/// Returns or sets a template that is used to replace the Eample of the calendar control.
		/// </summary>
        /// <remarks>
        /// <p class="body">By default, there is no TemplateContainer
		/// associated with this class.</p>
		/// <p class="body">By setting this an the designer will enable
		/// a TemplateContainer that you can use to layout the example
		/// for the header.</p></remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		TemplateContainer( typeof( WebCalendar ) ),
		Browsable( false ),
		DefaultValue ( null )
		]
		public ITemplate FooterTemplate
		{
			get
			{
				return this.footerTemplate;
			}
			set
			{
				this.footerTemplate = value;
			}
		}

		/// <summary>
		/// Indicates the selected date for calendar months displayed in the control. Settings this member to DateTime.MinValue removes the selected date. Day corresponding to SelectedDate is highlighted
		/// on the display unless it is hidden.
		/// </summary>
        /// <remarks>
        /// <p class="body">This property expresses the day that was selected by the user or being selected
		/// in a recent PostBack. The SelectedDate property doesn't control what is the day selected in the control --
		/// it only shows that date. Simiarlar to <see cref="CalendarLayout.VisibleMonth"/>,
		/// you should use the  <see cref="CalendarLayout.GetSelectedDate"/> function which resolves between per month
		/// selected date setting and the global selected date setting on any of the months contained within the control.
		/// Use that function in your code when talking to the control that is in User mode to get the information about the
		/// selected date.</p>
		/// <p class="body">In the control in the design mode you can use the SelectedDate property to specify the value of the
		///  selected date to be deisplayed to the end user. then you keep the AllowNull property set to true (its
		/// default value). In this case the control in the User mode will not use its "business layer" logic of
		/// selecting the current date automatically for you.</p>
		/// </remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_SelectedDate" ),
		DefaultValue( typeof( DateTime ), "" ),
		NotifyParentProperty( true ),
		]
		public DateTime SelectedDate
		{
			get
			{
				if ( this.calendar != null && this.calendar.owner != null && this.calendar.IsDesign )
					return DateTime.MinValue;
			
				Object dt = null;

				dt = this.selectedDate;
				if ( dt == null )
					dt = this.ViewState[ CalendarLayout.SelectedDateID ];

				if ( dt is DateTime && !DateTime.MinValue.Equals( dt ) )
					return ( DateTime ) dt;
				else
					return ( this.AllowNull == false && !this.IsDefault ) ? DateTime.Today : DateTime.MinValue;
			}
			set
			{
				if ( this.calendar != null && this.calendar.owner != null && this.calendar.IsDesign )
				{
					return;
				}

				if ( this.calendar != null && !this.calendar.IsDesign && !this.calendar.EnableViewState )
				{
					this.selectedDate = value;
					return;
				}
    
				this.ViewState[ CalendarLayout.SelectedDateID ] = value;
			}
		}

		/// <summary>
		/// Gets or setsthe  maximum valid date.
		/// </summary>
		/// <remarks>
        /// <p class="body">If the MaxDate is equal to DateTime.MinValue it means it is not set. Specifying this member overrides specifying MaxDate property of WebCalendar class. </p>
        /// </remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_MaxDate" ),
		DefaultValue( typeof( DateTime ), "" ),
		NotifyParentProperty( true )
		]
		public DateTime MaxDate
		{
			get
			{
				if ( this.calendar != null && this.calendar.owner != null )
					return this.calendar.IsDesign ? DateTime.MinValue : this.calendar.owner.MaxDate;

				Object dt = this.ViewState[ CalendarLayout.MaxDateID ];
				return ( dt is DateTime ) ? ( DateTime ) dt : DateTime.MinValue;
			}
			set
			{
				if ( this.calendar != null && this.calendar.owner != null )
				{
					return;
				}

				this.ViewState[ CalendarLayout.MaxDateID ] = value;
			}
		}
		/// <summary>
		/// Gets or setsthe  minimum valid date.
		/// </summary>
		/// <remarks>
        /// <p class="body">If the MinDate is equal to DateTime.MinValue it means it is not set. Specifying this member overrides specifying MinDate property of WebCalendar class. </p>
        /// </remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_MinDate" ),
		DefaultValue( typeof( DateTime ), "" ),
		NotifyParentProperty( true )
		]
		public DateTime MinDate
		{
			get
			{
				if ( this.calendar != null && this.calendar.owner != null )
					return this.calendar.IsDesign ? DateTime.MinValue : this.calendar.owner.MinDate;


				Object dt = this.ViewState[ CalendarLayout.MinDateID ];
				return ( dt is DateTime ) ? ( DateTime ) dt : DateTime.MinValue;
			}
			set
			{
				if ( this.calendar != null && this.calendar.owner != null && this.calendar.IsDesign )
				{
					return;
				}

				this.ViewState[ CalendarLayout.MinDateID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a calendar month to display to the user.
		/// </summary>
        /// <remarks>
        /// <p class="body">By changing the VisibleMonth property you can change which month the calendar displays to the user.
        /// Displaying a given month does not imply that the user selected any date from it. If the property is not set its value is taken from the SelectedDate. If the SelectedDate is also not set then it defaults to current month. </p>
        /// </remarks>
		[
		NotifyParentProperty( true ),
		LocalizedDescription( "LD_CalendarLayout_VisibleMonth" ),
		DefaultValue( typeof( DateTime ), "" ),
		]
		public DateTime VisibleMonth
		{
			get
			{
				return this.GetVisibleMonth( true );
			}
			set
			{
				if ( this.calendar != null && this.calendar.owner != null && this.calendar.IsDesign )
				{
					return;
				}

				if ( this.calendar != null && !this.calendar.IsDesign && !this.calendar.EnableViewState )
				{
					this.visibleMonth = value;
					return;
				}

				DateTime month = DateTime.MinValue;
				if ( month.Equals( value ) && this.IsDefault )
				{
					if ( this.ViewState[ CalendarLayout.VisibleMonthID ] != null )
					{
						this.ViewState.Remove( CalendarLayout.VisibleMonthID );
					}

					return;
				}

				this.ViewState[ CalendarLayout.VisibleMonthID ] = value;
			}
		}

		internal DateTime GetVisibleMonth( bool property )
		{
			if ( property && this.calendar != null && this.calendar.owner != null && this.calendar.IsDesign )
			{
				return DateTime.MinValue;
			}

			Object dt = null;

			dt = this.visibleMonth;
			if ( dt == null )
				dt = this.ViewState[ CalendarLayout.VisibleMonthID ];

			DateTime emptyMonth = DateTime.MinValue;
			DateTime visibleMonth = ( dt is DateTime && !emptyMonth.Equals( dt ) ) ? ( DateTime ) dt : emptyMonth;

			if ( property && this.IsDefault )
				return visibleMonth;

			DateTime min = DateTime.MinValue;
			DateTime max = DateTime.MinValue;

			if ( min.Equals( visibleMonth ) )
			{
				max = DateTime.MinValue;
				if ( max.Equals( visibleMonth = this.SelectedDate ) )
					 visibleMonth = DateTime.Today;
			}

			if ( property )
				return visibleMonth;

			min = DateTime.MinValue;
			if ( !min.Equals( dt = this.MinDate ) && ( ( DateTime ) dt ) > visibleMonth ) return ( DateTime ) dt;

			max = DateTime.MinValue;
			if ( !max.Equals( dt = this.MaxDate ) && ( ( DateTime ) dt ) < visibleMonth ) return ( DateTime ) dt;

			return visibleMonth;
		}

		/// <summary>
		/// Returns or sets the cellspacing configuration property of the HTML table element which corresponds to the days area in Calendar month.
		/// </summary>
        /// <remarks>
        /// <p class="body">This property represents the width in pixels of the spaces between individual cells within a month table.
        /// The default value is 0.</p>
        /// </remarks>
		[
		DefaultValue( CalendarLayout.CellSpacingDef ),
		NotifyParentProperty( true ),
		LocalizedDescription( "LD_CalendarLayout_CellSpacing" )
		]
		public int CellSpacing
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.CellSpacingID ];

				// Default.
				if ( !( val is int ) )
				{
					return CalendarLayout.CellSpacingDef;
				}

				return ( int ) val;
			}
			set
			{
				ViewState[ CalendarLayout.CellSpacingID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the cellpadding configuration property of the HTML table element which corresponds to the days area in Calendar month.
		/// </summary>
        /// <remarks><p class="body">This property represents the width in pixels separating each table cell from the cells walls.
        /// The default value is 2.</p></remarks>
		[
		DefaultValue( CalendarLayout.CellPaddingDef ),
		NotifyParentProperty( true ),
		LocalizedDescription( "LD_CalendarLayout_CellPadding" )
		]
		public int CellPadding
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.CellPaddingID ];

				// Default.
				if ( !( val is int ) )
				{
					return CalendarLayout.CellPaddingDef;
				}

				return ( int ) val;
			}
			set
			{
				ViewState[ CalendarLayout.CellPaddingID ] = value;
			}
		}

		/// <summary>
		/// Represents the number of years displayed in the year dropdown.
		/// </summary>
        /// <remarks>
        /// <p class="body">Datechooser provides year dropdown in its title bar. The dropdown offers a set of yers that can be chosen by user.
        /// This set contains number of years (displayed years) calcualted from the year of the VisibleDate. Value of the member corresponds to that number. </p>
        /// </remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_DropDownYearsNumber" ),
		DefaultValue( CalendarLayout.DropDownYearsNumberDef ),
		NotifyParentProperty( true ),
		]
		public int DropDownYearsNumber
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.DropDownYearsID ];

				// Default.
				if ( !( val is int ) )
				{
					return CalendarLayout.DropDownYearsNumberDef;
				}

				return ( int ) val;
			}
			set
			{
				ViewState[ CalendarLayout.DropDownYearsID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the next month  navigation link caption.
		/// </summary>
        /// <remarks><p class="body">The setting of this member takes efect when <see cref="CalendarLayout.NextPrevFormat"/> is set to WebSchedule.NextPrevFormat.CustomText.</p></remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_NextMonthText" ),
		DefaultValue( CalendarLayout.NextMonthTextDef ),
		NotifyParentProperty( true )
		]
		public string NextMonthText
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.NextMonthTextID ];

				// Default.
				if ( !( val is string ) )
				{
					return NextMonthTextDef;
				}

				return ( string ) val;
			}
			set
			{
				ViewState[ CalendarLayout.NextMonthTextID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the src attribute of the img tag used for the next month navigation caption.
		/// </summary>
        /// <remarks>
        /// <p class="body">This member indciates the path for the img tag (that will appear if the caption is set to 'front image').
        /// If you need to create a caption that will be an image the <p> device-independent</p> way,
        /// use this member instead of arbitrarily supplying the path for the overall caption content (This content may be text, an image or a javascript call.
        /// The <see cref="NextPrevFormat"/> determines what is displayed).</p>
        /// </remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_NextMonthImageUrl" ),
		DefaultValue( "" ),
		NotifyParentProperty( true ),
		UrlProperty,
		Editor( typeof( FilePathUIEditor ), typeof( UITypeEditor ) )
		]
		public string NextMonthImageUrl
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.NextMonthImageUrlID ];

				// Default.
				if ( !( val is string ) || ( ( ( string ) val ).Length <= 0 ) )
				{
					return "";
				}

				return ( string ) val;
			}
			set
			{
				ViewState[ CalendarLayout.NextMonthImageUrlID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the caption for the  previous month navigation link.
		/// </summary>
		/// <remarks><p class="body">The setting of this member takes efect when <see cref="CalendarLayout.NextPrevFormat"/> is set to WebSchedule.NextPrevFormat.CustomText.</p></remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_PrevMonthText" ),
		DefaultValue( CalendarLayout.PrevMonthTextDef ),
		NotifyParentProperty( true )
		]
		public string PrevMonthText
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.PrevMonthTextID ];

				// Default.
				if ( !( val is string ) )
				{
					return CalendarLayout.PrevMonthTextDef;
				}

				return ( string ) val;
			}
			set
			{
				ViewState[ CalendarLayout.PrevMonthTextID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the src attribute of the img tag used for the previous month navigation caption.
		/// </summary>
        /// <remarks><p class="body">This member indciates the path for the img tag (that will appear if the caption is set to 'front image').
        /// If you need to create a caption that will be an image the <p>device-independent</p> way,
        /// use this member instead of arbitrarily supplying the path for the overall caption content (This content may be text, an image or a javascript call.
        /// The <see cref="NextPrevFormat"/> determines what is displayed).</p></remarks>
		[
		LocalizedDescription( "LD_CalendarLayout_PrevMonthImageUrl" ),
		DefaultValue( "" ),
		NotifyParentProperty( true ),
		UrlProperty,
		Editor( typeof( FilePathUIEditor ), typeof( UITypeEditor ) )
		]
		public string PrevMonthImageUrl
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.PrevMonthImageUrlID ];

				// Default.
				if ( !( val is string ) || ( ( ( string ) val ).Length <= 0 ) )
				{
					return "";
				}

				return ( string ) val;
			}
			set
			{
				ViewState[ CalendarLayout.PrevMonthImageUrlID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the text that appears in the footer.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property allows you to affect the size and contents of the
		/// Calendar footer by specifying the format of the DateTime that is used to display the
		/// current date. The default is a short date string.</p>
		/// </remarks>
		[
		DefaultValue( CalendarLayout.FooterFormatDef ),
		LocalizedDescription( "LD_CalendarLayout_FooterFormat" ),
		NotifyParentProperty( true )
		]
		public string FooterFormat
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.FooterFormatID ];

				// Default.
				if ( !( val is string ) )
				{
					return CalendarLayout.FooterFormatDef;
				}

				return ( string ) val;
			}
			set
			{
				ViewState[ CalendarLayout.FooterFormatID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the alternate text for the  next month navigation image.
		/// </summary>
		/// <remarks>
		/// <p class="body">This member defines the alt attribute of the image tag. <i>NextMOnthAlternateText</i> property
		/// impacts the accessibility of the Calendar control by describing the navigation action.</p>
		/// </remarks>
		[
		DefaultValue( "" ),
		LocalizedDescription( "LD_CalendarLayout_NextMonthAlternateText" ),
		NotifyParentProperty( true )
		]
		public string NextMonthAlternateText
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.NextMonthAlternateTextID ];
				return ( val is string ) ? ( string ) val : string.Empty;
			}
			set
			{
				ViewState[ CalendarLayout.NextMonthAlternateTextID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the alternate text for the previous month navigation image.
		/// </summary>
        /// <remarks>
        /// <p class="body">This member defines the alt attribute of the image tag. <i>PrevMOnthAlternateText</i> property
        /// impacts the accessibility of the Calendar control by describing the navigation action.</p>
        /// </remarks>
		[
		DefaultValue( "" ),
		LocalizedDescription( "LD_CalendarLayout_PrevMonthAlternateText" ),
		NotifyParentProperty( true )
		]
		public string PrevMonthAlternateText
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.PrevMonthAlternateTextID ];
				return ( val is string ) ? ( string ) val : string.Empty;
			}
			set
			{
				ViewState[ CalendarLayout.PrevMonthAlternateTextID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the next and previous navigation buttons appear at the top of the  month.
		/// </summary>
        /// <remarks>
        /// <p class="body">If the value os the member set to true (the default) then the  Next and Previous navigation buttons (captions)
        /// are visible in the header.Set to  false to hide the captions. </p>
        /// </remarks>
		[
		DefaultValue( true ),
		LocalizedDescription( "LD_CalendarLayout_ShowNextPrevMonth" ), 
		NotifyParentProperty( true )
		]
		public bool ShowNextPrevMonth
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ShowNextPrevMonthID ];

				// Default.
				if ( !( val is bool ) )
				{
					return true;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.ShowNextPrevMonthID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the calendar title (header) is visible.
		/// </summary>
        /// <remarks><p class="body">If set to true (the dafult value) the header appears that contains navigation elements as well as the caption.
        /// Set to false to hide the header.</p></remarks>
		[
		DefaultValue( true ),
		LocalizedDescription( "LD_CalendarLayout_ShowTitle" ),
		NotifyParentProperty( true )
		]
		public bool ShowTitle
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ShowTitleID ];

				// Default.
				if ( !( val is bool ) )
				{
					return true;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.ShowTitleID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the month dropdown list is visible. 
		/// </summary>
        /// <remarks><p class="body">The default value is true, indicating that the caption (header) part
        /// of the calendar contains a dropdown that allows the user to choose a month that is visible.</p></remarks>
		[
		DefaultValue( true ),
		LocalizedDescription( "LD_CalendarLayout_ShowMonthDropDown" ),
		NotifyParentProperty( true )
		]
		public bool ShowMonthDropDown
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ShowMonthDropDownID ];

				// Default.
				if ( !( val is bool ) )
				{
					return true;
				}

				return ( bool ) val;
			}
			set
			{

				ViewState[ CalendarLayout.ShowMonthDropDownID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the year dropdown list is visible. 
		/// </summary>
        /// <remarks><p class="body">The default value is true, indicating that the caption (header) part of the calendar
        /// contains a dropdown that allows the user to choose a month that is visible. </p></remarks>
		[
		DefaultValue( true ),
		LocalizedDescription( "LD_CalendarLayout_ShowYearDropDown" ),
		NotifyParentProperty( true )
		]
		public bool ShowYearDropDown
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ShowYearDropDownID ];

				// Default.
				if ( !( val is bool ) )
				{
					return true;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.ShowYearDropDownID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the calendar footer is visible.
		/// </summary>
		/// <remarks><p class="body">If set to true (the default) the footer appears. Set to  false to hide the footer.
        /// The footer displays the current date.</p></remarks>
		[
		DefaultValue( true ),
		LocalizedDescription( "LD_CalendarLayout_ShowFooter" ),
		NotifyParentProperty( true )
		]
		public bool ShowFooter
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ShowFooterID ];

				// Default.
				if ( !( val is bool ) )
				{
					return true;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.ShowFooterID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the calendar shell is read only.
		/// </summary>
        /// <remarks>
        /// <p class="body">If set to true, the control is displaying only. In the read only mode the name of the month and
        /// name of the year are not links anymore. They are displayed in the header but do not cause the calendar to change its view.
        /// They do not cause PostBack.The navigation buttons postback too.</p>
        /// </remarks>
		[
		DefaultValue( false ),
		LocalizedDescription( "LD_CalendarLayout_ReadOnly" ),
		NotifyParentProperty( true )
		]
		public bool ReadOnly
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ReadOnlyID ];

				// Default.
				if ( !( val is bool ) )
				{
					return false;
				}

				return ( bool ) val;
			}
			set
			{

				ViewState[ CalendarLayout.ReadOnlyID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the user is allowed not to select any date.
		/// </summary>
        /// <remarks>
        /// <p class="body">If set to false there is always the selected date. If the user caluse does not specify its value <see cref="DateTime.Today"/> is used. If set to true the control will allow a selected date to be set to null (value set to DateTime.MinValue)</p>
        /// </remarks>
		[
		DefaultValue( true ),
		LocalizedDescription( "LD_CalendarLayout_AllowNull" ),
		NotifyParentProperty( true )
		]
		public bool AllowNull
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.AllowNullID ];

				// Default.
				if ( !( val is bool ) )
				{
					return true;
				}

				return ( bool ) val;
			}
			set
			{

				ViewState[ CalendarLayout.AllowNullID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating whether the change month to clicked date option is enabled.
		/// </summary>
        /// <remarks>
        /// <p class="body">If this value is set to true the calendar will automatically navigate if the selected date or selected month is out of the range of currently diplayed month. the newly selected date or he selected month will actually become to the currently displayed month ond only days/monthslater will be selected.</p>
        /// </remarks>
		[
		DefaultValue( false ),
		LocalizedDescription( "LD_CalendarLayout_ChangeMonthToDateClicked" ),
		NotifyParentProperty( true )
		]
		public bool ChangeMonthToDateClicked
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ChangeMonthToDateClickedID ];

				// Default.
				if ( !( val is bool ) )
				{
					return false;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.ChangeMonthToDateClickedID ] = value;
			}
		}

		/// <summary>
		/// When set to true the weekend defined by <see cref="NonWorkingDays"/> is displayed using the WeekendDayStyle settings overriden by the day type specific settings.
		/// </summary>
		/// <remarks>
		/// <p class="body">The default is false.</p>
		/// <p class="body">When set to false (the default) the weekend style has priority, settings of the weekend day style will be overriden by the specific day type settings.</p>
		/// </remarks>
		[
		DefaultValue( false ),
		LocalizedDescription( "LD_CalendarLayout_WeekendStylePriority" ),
		NotifyParentProperty( true )
		]
		public bool WeekendStylePriority
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.WeekendStylePriorityID ];

				// Default.
				if ( !( val is bool ) )
				{
					return false;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.WeekendStylePriorityID ] = value;
			}
		}

		/// <summary>
		/// When set to true the days of the previous and the next months are not displayed.
		/// </summary>
		/// <remarks>
		/// <p class="body">The default is false.</p>
		/// <p class="body">When set to false (the default) the days of the previous and the next months displayed to make the calendar appear rectangular
		/// are styled using OtherMonthDayStyle (with normal settings taken from DayStyle). When set to true, those days will not be displayed at all (their display will be set to "None").</p>
		/// </remarks>
		[
		DefaultValue( false ),
		LocalizedDescription( "LD_CalendarLayout_HideOtherMonthDays" ),
		NotifyParentProperty( true )
		]
		public bool HideOtherMonthDays
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.HideOtherMonthDaysID ];

				// Default.
				if ( !( val is bool ) )
				{
					return false;
				}

				return ( bool ) val;
			}
			set
			{
				ViewState[ CalendarLayout.HideOtherMonthDaysID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating the format of the day name header of of the day area.
		/// </summary>
        /// <remarks><p class="body">You can select if the day names displayed over the arrow of the days to be short day name like "Mon", or full day name like "Monday".
        /// It does not effect the displayed days of the previous/next months.</p></remarks>
		[
		DefaultValue( DayNameFormat.Short ),
		LocalizedDescription( "LD_CalendarLayout_DayNameFormat" ),
		NotifyParentProperty( true )
		]
		public DayNameFormat DayNameFormat
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.DayNameFormatID ];

				// Default.
				if ( !( val is DayNameFormat ) )
				{
					return DayNameFormat.Short;
				}

				return ( DayNameFormat ) val;
			}
			set
			{
                ViewState[ CalendarLayout.DayNameFormatID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating which days  names are displayed over the arrow of the days.
		/// </summary>
        /// <remarks>
        /// <p class="Body">The value can be a enum combining any number of the enum values of WebCalendarEnums class. (ex. disp.VisibleDayNames = Weekdays|Saturday|Sunday)
        /// The names of the days that are not visible are not displayed but are replaced with space marker. As a result the location that would be occupied by a day name should it be present is preserved.</p>
        /// </remarks>
		[
		DefaultValue( VisibleDays.AllDays ),
		LocalizedDescription( "LD_CalendarLayout_VisibleDayNames" ),
		NotifyParentProperty( true )
		]
		public VisibleDays VisibleDayNames
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.VisibleDayNamesID ];

				// Default.
				if ( !( val is VisibleDays ) )
				{
					return VisibleDays.AllDays;
				}

				return ( VisibleDays ) val;
			}
			set
			{
			    ViewState[ CalendarLayout.VisibleDayNamesID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating the first day of the week for the week area.
		/// This is the way of telling which day (Monday, Saturday) is displayed in the first column in the leftmost position.
		/// </summary>
        /// <remarks><p class="body">You can select one of the values of FirstDayOfWeek enum in Web.UI.WebControls namespace -
        /// (FirstDayOfWeek.Friday, FirstDayOfWeek.Saturday, FirstDayOfWeek.Sunday ...etc).</p></remarks>
		[
		DefaultValue( FirstDayOfWeek.Default ),
		LocalizedDescription( "LD_CalendarLayout_FirstDayOfWeek" ),
		NotifyParentProperty( true )
		]
		public FirstDayOfWeek FirstDayOfWeek
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.FirstDayOfWeekID ];

				// Default.
				if ( !( val is FirstDayOfWeek ) )
				{
					return FirstDayOfWeek.Default;
				}

				return ( FirstDayOfWeek ) val;
			}
			set
			{
				this.ViewState[ CalendarLayout.FirstDayOfWeekID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating the format of the next and previous month navigation buttons.
		/// </summary>
        /// <remarks>
        /// <p class="body">The caption  can be text or can be an image.</p>
        /// </remarks>
		[
		DefaultValue( NextPrevFormat.CustomText ),
		LocalizedDescription( "LD_CalendarLayout_NextPrevFormat" ),
		NotifyParentProperty( true )
		]
		public NextPrevFormat NextPrevFormat
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.NextPrevFormatID ];

				// Default.
				if ( !( val is NextPrevFormat ) )
				{
					return NextPrevFormat.CustomText;
				}

				return ( NextPrevFormat ) val;
			}
			set
			{
				ViewState[ CalendarLayout.NextPrevFormatID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating the format of the grid lines between the days.
		/// </summary>
        /// <remarks><p class="body">Indicates what shall be the format of the gridlines between the days.</p></remarks>
		[
		DefaultValue( GridLinesType.None ),
		LocalizedDescription( "LD_CalendarLayout_ShowGridLines" ),
		NotifyParentProperty( true )
		]
		public GridLinesType ShowGridLines
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.ShowGridLinesID ];

				// Default.
				if ( !( val is GridLinesType ) )
				{
					return GridLinesType.None;
				}

				return ( GridLinesType ) val;
			}
			set
			{
				ViewState[ CalendarLayout.ShowGridLinesID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating the format of the calendar title.
		/// </summary>
        /// <remarks>
        /// <p class="body">Indicates what the format the title element (in the top section of a Calendar month).</p>
        /// <p class="body">The title may display just the caption &quot;MonthYear&quot; (the default) or display contain the
        /// the month and year caption along with dropdownlists that allow the user directly select the desired month and year.</p>
        /// </remarks>
		[
		DefaultValue( TitleFormat.MonthYear ),
		LocalizedDescription( "LD_CalendarLayout_TitleFormat" ),
		NotifyParentProperty( true )
		]
		public TitleFormat TitleFormat
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.TitleFormatID ];

				// Default.
				if ( !( val is TitleFormat ) )
				{
					return TitleFormat.MonthYear;
				}

				return ( TitleFormat ) val;
			}
			set
			{
				ViewState[ CalendarLayout.TitleFormatID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets a value indicating the color for grid lines.
		/// </summary>
        /// <remarks><p class="body">If the gridlines are enabled this property determines their color.</p></remarks>
		[
		DefaultValue( typeof( Color ), "" ),
		LocalizedDescription( "LD_CalendarLayout_GridLineColor" ),
		NotifyParentProperty( true )
		]
		public Color GridLineColor
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.GridLineColorID ];

				// Default.
				if ( !( val is Color ) )
				{
					return Color.Empty;
				}

				return ( Color ) val;
			}
			set
			{
				ViewState[ CalendarLayout.GridLineColorID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the width of the month selector (dropdwon where user selects the month).
		/// <p></p>
		/// </summary>
        /// <remarks>
        /// <p class="body">If the value is equal to webUnit.empty the with is calculated automatically.
        /// You can also set it to override the automatically calculated value.
		/// </p>
		/// <p>
		/// Note, that no matter what the name of the setting is, the monthSelectorWidth
		/// settings applies to the width of the dropdown control where user selects the month if the actual month names drop list is shown
		/// By default the auto width calculation procedure take into account the actual month dropdown lists (if ShowMonthDropDown is true)
		/// If you hide the dropdown lists by setting the ShowMonthDropDown and ShowYearDropDown to false the auto-width calculation procedure
		/// will be skipped and the month name will be displayed at auto width (that will be occupied by the month name text)</p>
		/// </remarks>
		[
		DefaultValue( typeof( Unit ), "" ),
		LocalizedDescription( "LD_CalendarLayout_MonthSelectorWidth" ),
		NotifyParentProperty( true )
		]
		public Unit MonthSelectorWidth
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.MonthSelectorWidthID ];

				// Default.
				if ( !( val is Unit ) )
				{
					return Unit.Empty;
				}

				return ( Unit ) val;
			}
			set
			{
				ViewState[ CalendarLayout.MonthSelectorWidthID ] = value;
			}
		}

		/// <summary>
		/// Returns or sets the width of the year selector (dropdwon where user selects the year).
		/// <p></p>
		/// </summary>
        /// <remarks>
        /// <p class="body">If the value is equal to webUnit.empty the with is calculated automatically.
        /// You can also set it to override the automatically calculated value.
		/// </p>
		/// <p>Note, that no matter what the name of the setting is, the yearSelectorWidth
		/// settings applies to the width of the dropdown control where user selects the month if the actual month names drop list is shown.
		/// By default the auto width calculation procedure take into account the actual year dropdown lists (if ShowYearDropDown is true)
		/// If you hide the dropdown lists by setting the ShowMonthDropDown and ShowYearDropDown to false the auto-width calculation procedure
		/// will be skipped and the year will be displayed at auto width (that will be occupied by the year text)</p>
		/// </remarks>
		[
		DefaultValue( typeof( Unit ), "" ),
		LocalizedDescription( "LD_CalendarLayout_YearSelectorWidth" ),
		NotifyParentProperty( true )
		]
		public Unit YearSelectorWidth
		{
			get
			{
				Object val = this.ViewState[ CalendarLayout.YearSelectorWidthID ];

				// Default.
				if ( !( val is Unit ) )
				{
					return Unit.Empty;
				}

				return ( Unit ) val;
			}
			set
			{
				ViewState[ CalendarLayout.YearSelectorWidthID ] = value;
			}
		}


			#endregion //Behavior


			#region Appearance

		/// <summary>
		///  Exposes a <see cref="Style"/> class object that contains the style properties used to display the entire calendar control including day, date and decorations.
		/// </summary>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_ControlStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style CalendarStyle
		{
			get
			{
				if ( this.calendarStyle == null )
				{
					this.calendarStyle = this.CreateStyle();
				}

				return this.calendarStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the calendarStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if CalendarStyle should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeCalendarStyle()
		{
			return Style.HasData( this.calendarStyle, true );
		}

		/// <summary>
		/// Resets the calendar style object to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetCalendarStyle()
		{
		    if ( this.calendarStyle != null )
		    {
		        this.calendarStyle.Reset( true );

		        this.UpdateDesigner();
		    }
		}


		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the day header area of the calendar.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the calendar day header.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_DayHeaderStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style DayHeaderStyle
		{
			get
			{
				if ( this.dayHeaderStyle == null )
				{
					this.dayHeaderStyle = this.CreateStyle();
				}

				return this.dayHeaderStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the DayHeaderStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the DayHeaderStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeDayHeaderStyle()
		{
			return Style.HasData( this.dayHeaderStyle );
		}

		/// <summary>
		/// Resets the DayHeaderStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetDayHeaderStyle()
		{
		    if ( this.dayHeaderStyle != null )
		    {
				this.dayHeaderStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the days of the month.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the calendar date.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_DayStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style DayStyle
		{
			get
			{
				if ( this.dayStyle == null )
				{
					this.dayStyle = this.CreateStyle();
				}

				return this.dayStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the DayStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the DayStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeDayStyle()
		{
			return Style.HasData( this.dayStyle );
		}

		/// <summary>
		/// Resets the DayStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetDayStyle()
		{
		    if ( this.dayStyle != null )
		    {
				this.dayStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font and colors for the next and prev navigation buttons.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the calendar next and prev navigation buttons.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_NextPrevStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style NextPrevStyle
		{
			get
			{
				if ( this.nextPrevStyle == null )
				{
					this.nextPrevStyle = this.CreateStyle();
				}

				return this.nextPrevStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the NextPrevStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the NextPrevStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeNextPrevStyle()
		{
			return Style.HasData( this.nextPrevStyle );
		}

		/// <summary>
		/// Resets the NextPrevStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetNextPrevStyle()
		{
		    if ( this.nextPrevStyle != null )
		    {
				this.nextPrevStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the days of the previous and the next months.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the days of the prev and the next month.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_OtherMonthDayStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style OtherMonthDayStyle
		{
			get
			{
				if ( this.otherMonthDayStyle == null )
				{
					this.otherMonthDayStyle = this.CreateStyle();
				}

				return this.otherMonthDayStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the OtherMonthDayStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the OtherMonthDayStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeOtherMonthDayStyle()
		{
			return Style.HasData( this.otherMonthDayStyle );
		}

		/// <summary>
		/// Resets the OtherMonthDayStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetOtherMonthDayStyle()
		{
		    if ( this.otherMonthDayStyle != null )
		    {
				this.otherMonthDayStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the selected day.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the calendar selected day.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_SelectedDayStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style SelectedDayStyle
		{
			get
			{
				if ( this.selectedDayStyle == null )
				{
					this.selectedDayStyle = this.CreateStyle();
				}

				return this.selectedDayStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the SelectedDayStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the SelectedDayStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeSelectedDayStyle()
		{
			return Style.HasData( this.selectedDayStyle );
		}

		/// <summary>
		/// Resets the SelectedDayStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetSelectedDayStyle()
		{
		    if ( this.selectedDayStyle != null )
		    {
				this.selectedDayStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the title of the month.
		/// </summary>
		/// <remarks>
		/// <p class="body">You can adjust the font, color, background and other aspect of the title including the styling of the dropdown lists,
		/// via this property. 
		/// </p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_TitleStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style TitleStyle
		{
			get
			{
				if ( this.titleStyle == null )
				{
					this.titleStyle = this.CreateStyle();
				}

				return this.titleStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the TitleStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the TitleStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeTitleStyle()
		{
			return Style.HasData( this.titleStyle );
		}

		/// <summary>
		/// Resets the TitleStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetTitleStyle()
		{
		    if ( this.titleStyle != null )
		    {
				this.titleStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the current day regardless of day type.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the calendar current day.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_TodayDayStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style TodayDayStyle
		{
			get
			{
				if ( this.todayDayStyle == null )
				{
					this.todayDayStyle = this.CreateStyle();
				}

				return this.todayDayStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the TodayDayStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the TodayDayStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeTodayDayStyle()
		{
			return Style.HasData( this.todayDayStyle );
		}

		/// <summary>
		/// Resets the TodayDayStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetTodayDayStyle()
		{
		    if ( this.todayDayStyle != null )
		    {
				this.todayDayStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the weekend days.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the dates that are positioned in the week area
		/// to the right of the vertical line indicated by Calendar.NonWorkingDays property setting.</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_WeekendDayStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style WeekendDayStyle
		{
			get
			{
				if ( this.weekendDayStyle == null )
				{
					this.weekendDayStyle = this.CreateStyle();
				}

				return this.weekendDayStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the WeekendDayStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the WeekendDayStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeWeekendDayStyle()
		{
			return Style.HasData( this.weekendDayStyle );
		}

		/// <summary>
		/// Resets the WeekendDayStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetWeekendDayStyle()
		{
		    if ( this.weekendDayStyle != null )
		    {
				this.weekendDayStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the display of the footer.
		/// </summary>
		/// <remarks>
		/// <p class="body">This property provides access to the Style object for the calendar footer.</p>
		/// <p class="body">Footer displays information about the current day.The footer cannot display information about the date that the user has selected.
		/// Styling of the footer is achieved by a Style class exposed through this property</p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		LocalizedDescription( "LD_CalendarLayout_FooterStyle" ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) )
		]
		public Style FooterStyle
		{
			get
			{
				if ( this.footerStyle == null )
				{
					this.footerStyle = this.CreateStyle();
				}

				return this.footerStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the FooterStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the FooterStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeFooterStyle()
		{
			return Style.HasData( this.footerStyle );
		}

		/// <summary>
		/// Resets the FooterStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetFooterStyle()
		{
		    if ( this.footerStyle != null )
		    {
				this.footerStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns a Style that allows you to access the font, forecolor, backcolor and other aspects of the display and position of list dropping
		/// when the state of the month navigation dropdown list changes.  
		/// </summary>
		/// <remarks>
		/// <p class="body">You can adjust the font, color, background and other aspect of the list. In addition you can
		/// modify the width and position of the drop-down portion of the monthDropDownControl and yearDropDownControl i.e those sections of the calendar
		/// navigation panel that allow you to select a month anda year, respectively. In order to do that use:<br>
		/// width property of monthDropDownControl and yearDropDownControl
		/// marginTop property - vertically offsets the high-level element of the page whose visibility relates to clicking the dropdown control;
		/// marginLeft property - horizontally offsets the high-level element of the page whose visibility relates to clicking the dropdown control.</br>
		/// </p>
		/// </remarks>
		[
		PersistenceMode( PersistenceMode.InnerProperty ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ),
		Editor( "Infragistics.WebUI.Design.StyleEditor, " + AssemblyRef.Design, typeof( UITypeEditor ) ),
		NotifyParentProperty( true ),
		TypeConverter( typeof( ExpandableObjectConverter ) ),
		LocalizedDescription( "LD_CalendarLayout_DropDownStyle" ),
		]
		public Style DropDownStyle
		{
			get
			{
				if ( this.dropDownStyle == null )
				{
					this.dropDownStyle = this.CreateStyle();
				}

				return this.dropDownStyle;
			}
		}

		/// <summary>
		/// Returns a value indicating if the DropDownStyle object needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the DropDownStyle object should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeDropDownStyle()
		{
			return Style.HasData( this.dropDownStyle );
		}

		/// <summary>
		/// Resets the DropDownStyle to its default values.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetDropDownStyle()
		{
		    if ( this.dropDownStyle != null )
		    {
				this.dropDownStyle.Reset();

		        this.UpdateDesigner();
		    }
		}

		/// <summary>
		/// Returns or sets a value indicating currently effective culture info.
		/// </summary>
		/// <remarks><p class="body">If this member is null the the thread culture is used to display the texts used in the calendar.
        /// If it is not null the texts are displayed using the culture stored in the member.</p></remarks>
		[
		LocalizedCategory( "LC_Appearance" ),
		LocalizedDescription( "LD_CalendarLayout_Culture" ),
		NotifyParentProperty( true ),
		Editor( typeof( System.Drawing.Design.UITypeEditor ), typeof( System.ComponentModel.CultureInfoConverter ) )
		]
		public CultureInfo Culture
		{
			get
			{
				if ( this.culture == null )
				{
					// Get the value from ViewState.
					Object val = this.ViewState[ CalendarLayout.CultureID ];
					// If there is some data in ViewState, retrieve it from the ViewState and set it as culture.
					if ( val is string && ( ( string ) val ).Length > 1 )
					{
						try
						{
							this.culture = new CultureInfo( ( string ) val );
						}
						catch ( ArgumentException )
						{
							// No need to do anything.
						}
					}
				}

				return this.culture;
			}
			set
			{
				if ( value != null )
				{
					if ( value.IsNeutralCulture )
					{
						throw new ArgumentException( SR.GetString( "LE_CalendarLayout_NoNeutralCultureInfo" ) );
					}

					// If it is at design time we should set it to null and preserver the empty string
					// in ViewState so that
					// the ShouldSerializeCulture and ResetCulture should work properly.
					if ( this.calendar != null && this.calendar.IsDesign && value.EnglishName.StartsWith( "Invariant" ) )
					{
						value = null;
					}
				}

				this.culture = value;

                if ( this.calendar != null && this.calendar.IsDesign && value == null )
                {
                    ViewState.Remove( CalendarLayout.CultureID );
                    return;
                }

				this.ViewState[ CalendarLayout.CultureID ] = value == null ? string.Empty : value.Name;
			}
		}

		/// <summary>
		/// Returns a value indicating if the Culture property needs to be serialized or not.
		/// </summary>
		/// <returns>Returns true if the Culture property should be serialized. Otherwise false.</returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		protected bool ShouldSerializeCulture()
		{
			Object val = this.ViewState[ CalendarLayout.CultureID ];

			if ( val is string && ( ( string ) val ).Length > 1 ) return true;

			return false;
		}

		/// <summary>
		/// Resets the Culture to its default value.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetCulture()
		{
			this.Culture = null;

			this.UpdateDesigner();
		}

			#endregion Appearance


		#endregion //Properties Accessible Through the Property Browser


		#region Implementation Details (some of which appear in the property bowser)

		/// <summary>
		/// Overriden.	Returns a string representation of an object.
		/// </summary>
		/// <returns>Default implementation of the ToString method.</returns>
		public override string ToString()
		{
			string toString = String.Empty;

			if ( this.HasData() )
			{
				try
				{
					toString = SR.GetString( "ToString_HasData" );
				}
				catch ( System.Resources.MissingManifestResourceException )
				{
				}
			}

			return toString;
		}

		internal bool HasData()
		{
			if ( 	 CalendarLayout.EqualDay( DateTime.MinValue, this.VisibleMonth )
				  && CalendarLayout.EqualDay( DateTime.MinValue, this.MaxDate )
				  && CalendarLayout.EqualDay( DateTime.MinValue, this.MinDate )
				  && CalendarLayout.EqualDay( DateTime.MinValue, this.SelectedDate )
				  && this.CellPadding == CalendarLayout.CellPaddingDef
				  && this.CellSpacing == CalendarLayout.CellSpacingDef
				  && this.NextMonthText.Equals( CalendarLayout.NextMonthTextDef )
				  && this.PrevMonthText.Equals( CalendarLayout.PrevMonthTextDef )
				  && this.FooterFormat.Equals( FooterFormatDef )
				  && this.NextMonthImageUrl.Length <= 0
				  && this.PrevMonthImageUrl.Length <= 0
				  && this.DayNameFormat == DayNameFormat.Short
				  && this.FirstDayOfWeek == FirstDayOfWeek.Default
				  && this.DropDownYearsNumber == DropDownYearsNumberDef
				  && this.TitleFormat == TitleFormat.MonthYear
				  && this.NextPrevFormat == NextPrevFormat.CustomText
				  && this.ShowGridLines == GridLinesType.None
				  && !this.ReadOnly
				  && this.ShowMonthDropDown && this.AllowNull && this.ShowNextPrevMonth && this.ShowYearDropDown && this.ShowTitle )
			{
                // No need to persist memebers that do not have data.
                // Return false if they all do not...
                //
                // If there is any data in this CalendarLayout property bag return true.
				if ( this.GridLineColor.IsEmpty
					 && this.Culture == null
					 && !Style.HasData( this.calendarStyle, true )
					 && !Style.HasData( this.dayHeaderStyle )
					 && !Style.HasData( this.dayStyle )
					 && !Style.HasData( this.weekendDayStyle )
					 && !Style.HasData( this.todayDayStyle )
					 && !Style.HasData( this.selectedDayStyle )
					 && !Style.HasData( this.titleStyle )
					 && !Style.HasData( this.otherMonthDayStyle )
					 && !Style.HasData( this.dropDownStyle )
					 && !Style.HasData( this.footerStyle )
					 && !Style.HasData( this.nextPrevStyle ) )
				{
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Removes the parts of the control's view state which affect its appearance.
		/// </summary>
		public void Reset()
		{
            Reset( true );
		}

        /// <summary>
        /// Removes the appearance settings from the view state and resets the styles.
        /// </summary>
        public void ResetAppearance()
        {
            Reset( false );
        }

		private void Reset( bool all )
		{
            // Reset all.
            if ( this.viewState != null && all )
            {
                this.viewState.Clear();
            }
            // Reset some.
            else if ( this.viewState != null )
            {
                char begin = 'A';
                char end = 'F';

                while ( begin <= end )
                {
        			String id = begin.ToString();
                    if ( this.viewState[ id ] != null )
                    {
                        this.viewState.Remove( id );
                    }
                    begin++;
                }

                begin = 'G';
                end = 'M';

                while ( begin <= end )
                {
                    String id = begin.ToString();
                    if ( this.viewState[ id ] != null )
                    {
                        this.viewState.Remove( id );
                    }
                    begin++;
                }
            }

            if ( this.calendarStyle != null )
            {
                this.calendarStyle.Reset( true );
            }

            if ( this.dayHeaderStyle != null )
            {
                this.dayHeaderStyle.Reset();
            }

            if ( this.dayStyle != null )
            {
                this.dayStyle.Reset();
            }

			if ( this.weekendDayStyle != null )
            {
                this.weekendDayStyle.Reset();
            }

            if ( this.todayDayStyle != null )
            {
                this.todayDayStyle.Reset();
            }

            if ( this.selectedDayStyle != null )
            {
                this.selectedDayStyle.Reset();
            }

            if ( this.titleStyle != null )
            {
                this.titleStyle.Reset();
            }

            if ( this.otherMonthDayStyle != null )
            {
                this.otherMonthDayStyle.Reset();
            }

            if ( this.dropDownStyle != null )
            {
                this.dropDownStyle.Reset();
            }

            if ( this.footerStyle != null )
            {
                this.footerStyle.Reset();
            }

            if ( this.nextPrevStyle != null )
            {
                this.nextPrevStyle.Reset();
            }
		}

		#region Private Class Methods

		internal static bool EqualDay( DateTime d1, DateTime d2 )
		{
			return d1.Day == d2.Day && CalendarLayout.EqualMonth( d1, d2 ); 
		}

		internal static bool EqualMonth( DateTime d1, DateTime d2 )
		{
			return d1.Month == d2.Month && d1.Year == d2.Year;
		}

		#endregion Private Class Methods
		
		internal bool IsDefault
		{
			get
			{
				return this.isTrackingViewState == false || this.calendar == null || this.calendar.IsDesign;
			}
		}

		internal bool IsWebdings
		{
			get
			{
				if ( this.NextPrevFormat != NextPrevFormat.CustomText 
					 || this.NextPrevStyle.Font.Name.Length > 0
					 || !this.NextMonthText.Equals( CalendarLayout.NextMonthTextDef ) 
					 || !this.PrevMonthText.Equals( CalendarLayout.PrevMonthTextDef ) )
				{
					return false;
				}

				if ( this.calendar.Client.IsMac )
				{
					return false;
				}

				if ( this.calendar.Client.IsIE 
					 || this.calendar.Client.IsNetscape 
					 || ( this.calendar.Client.IsFirefox && this.calendar.Client.MajorVersion < 2 ) )
				{
					return true;
				}

				return false;
			}
		}


		private Style CreateStyle()
		{
            Style style = new Style( this.isTrackingViewState );
            style.SetDesignerOwner( this.calendar, "Layout" );
            return style;
		}

        internal void UpdateDesigner()
        {
			Style.UpdateDesigner( this.calendar, "Layout" );
        }

        #endregion // Implementation Details (some of which appear in the property bowser)

        #region IStateManager interface methods

		/// <summary>
		/// Gets the StateBag of the Web Control.
		/// </summary>
		/// <value>Returns the StateBag that contains the view items.</value>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ), Browsable( false ) ]
		protected StateBag ViewState
		{
			get
			{
                if ( this.viewState == null )
                {
		    		this.viewState	= new StateBag( false );
                    if ( this.isTrackingViewState )
                    {
                        ( ( IStateManager ) this.viewState).TrackViewState();
                    }
                }

				return this.viewState;
			}
		}

		bool IStateManager.IsTrackingViewState
		{
			get
			{
				return this.isTrackingViewState;
			}
		}

        void IStateManager.LoadViewState( object savedState )
		{
			if ( !( savedState is object [] ) )
			{
				if ( savedState != null )
				{				
					( ( IStateManager )this.ViewState ).LoadViewState( savedState );
				}

				return;
			}

			object [] state = (object [])savedState;
			object item;

            // If there are more items in the stack then restore it.
            int i = 0;

            // View state.
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.ViewState ).LoadViewState( item );
            }
                        
            // Calendarstyle.

            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.CalendarStyle ).LoadViewState( item );
            }

            // Dayheaderstyle.
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
          		( ( IStateManager )this.DayHeaderStyle ).LoadViewState( item );
            }

            // Daystyle
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
          		( ( IStateManager )this.DayStyle ).LoadViewState( item );
            }
            // Nextprevstyle
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
          		( ( IStateManager )this.NextPrevStyle ).LoadViewState( item );
            }

            // Selecteddaystyle
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.SelectedDayStyle ).LoadViewState( item );
            }

            // Titlestyle
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.TitleStyle ).LoadViewState( item );
            }

            // Todaydaystyle
            i++;
           if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.TodayDayStyle ).LoadViewState( item );
            }
            // Weekenddaystyle
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.WeekendDayStyle ).LoadViewState( item );
            }

            // footerstyle
            i++;
          if ( state.Length > i && ( item = state[ i ] ) != null )
            {
                ( ( IStateManager )this.FooterStyle ).LoadViewState( item );
            }

            // Dropdownstyle
            i++;
           if ( state.Length > i && ( item = state[ i ] ) != null )
            {
            ( ( IStateManager )this.DropDownStyle ).LoadViewState( item );
            }

            // othermonthdaystyle
            i++;
            if ( state.Length > i && ( item = state[ i ] ) != null )
            {
            ( ( IStateManager )this.OtherMonthDayStyle ).LoadViewState( item );
            }
		}

		object IStateManager.SaveViewState()
		{
			object [] state = new object [] 
			{
				// View state.
				this.viewState == null ? null : ( ( IStateManager )this.viewState ).SaveViewState(),
				// CalendarStyle.
				(this.calendarStyle == null) ? null : ( ( IStateManager )this.calendarStyle ).SaveViewState(),
				// DayHeaderStyle.
				(this.dayHeaderStyle == null) ? null : ( ( IStateManager )this.dayHeaderStyle ).SaveViewState(),
				// DayStyle.
				(this.dayStyle == null) ? null : ( ( IStateManager )this.dayStyle ).SaveViewState(),
				// NextPrevStyle
				(this.nextPrevStyle == null) ? null : ( ( IStateManager )this.nextPrevStyle ).SaveViewState(),
				// SelectedDayStyle
				(this.selectedDayStyle == null) ? null : ( ( IStateManager )this.selectedDayStyle ).SaveViewState(),
				// TitleStyle
				(this.titleStyle == null) ? null : ( ( IStateManager )this.titleStyle ).SaveViewState(),
				// TodayDayStyle
				(this.todayDayStyle == null) ? null : ( ( IStateManager )this.todayDayStyle ).SaveViewState(),
				//	WeekendDayStyle
				(this.weekendDayStyle == null) ? null : ( ( IStateManager )this.weekendDayStyle ).SaveViewState(),
				// FooterStyle
				(this.footerStyle == null) ? null : ( ( IStateManager )this.footerStyle ).SaveViewState(),
				//	DropDownStyle
				(this.dropDownStyle == null) ? null : ( ( IStateManager )this.dropDownStyle ).SaveViewState(),
				//	OtherMonthDayStyle
				(this.otherMonthDayStyle == null) ? null : ( ( IStateManager )this.otherMonthDayStyle ).SaveViewState()
			};

			// Drop the trailing empty items.
			int count = state.Length;
			while ( count > 0 && state[ count - 1 ] == null )
			{
				count--;
			}

			// Only the view state itself (or nothing) is left.
			if ( count <= 1 )
			{
				return state[ 0 ];
			}

			object [] trimmed = new object[ count ];
			Array.Copy( state, trimmed, count );
			return trimmed;
		}

		void IStateManager.TrackViewState()
		{
			this.isTrackingViewState = true;

            if ( this.viewState != null )
            {
                ( ( IStateManager )this.viewState).TrackViewState();
            }

			// CalendarStyle.
			if ( this.calendarStyle != null ) ( ( IStateManager )this.calendarStyle).TrackViewState();
			// DayHeaderStyle.
			if ( this.dayHeaderStyle != null ) ( ( IStateManager )this.DayHeaderStyle).TrackViewState();
			// DayStyle.
			if ( this.dayStyle != null ) ( ( IStateManager )this.DayStyle).TrackViewState();
			// NextPrevStyle
			if ( this.nextPrevStyle != null ) ( ( IStateManager )this.NextPrevStyle).TrackViewState();
			// OtherMonthDayStyle
			if ( this.otherMonthDayStyle != null ) ( ( IStateManager )this.OtherMonthDayStyle).TrackViewState();
			// SelectedDayStyle
			if ( this.selectedDayStyle != null ) ( ( IStateManager )this.selectedDayStyle).TrackViewState();
			// TitleStyle
			if ( this.titleStyle != null ) ( ( IStateManager )this.TitleStyle).TrackViewState();
			// TodayDayStyle
			if ( this.todayDayStyle != null ) ( ( IStateManager )this.TodayDayStyle).TrackViewState();
			//	WeekendDayStyle
			if ( this.weekendDayStyle != null ) ( ( IStateManager )this.WeekendDayStyle).TrackViewState();
			// FooterStyle
			if ( this.footerStyle != null ) ( ( IStateManager )this.footerStyle).TrackViewState();
			//	DropDownStyle
			if ( this.dropDownStyle != null ) ( ( IStateManager )this.dropDownStyle).TrackViewState();
		}

		#endregion //IStateManager interface methods
	}
}

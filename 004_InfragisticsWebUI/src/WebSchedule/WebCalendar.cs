using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Infragistics.WebUI.WebControls;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// A month calendar; its <see cref="CalendarLayout"/> holds the dates and the appearance.
	/// </summary>
	[ ToolboxData( "<{0}:WebCalendar runat=server></{0}:WebCalendar>" ) ]
	public class WebCalendar : WebControl
	{
		internal WebDateChooser owner;
		private CalendarLayout layout;
		private readonly CalendarClientSideEvents clientSideEvents = new CalendarClientSideEvents();
		private readonly CalendarAutoPostBack autoPostBack = new CalendarAutoPostBack();

		/// <summary>
		/// Initializes a new instance of the WebCalendar class.
		/// </summary>
		public WebCalendar()
		{
		}

		internal WebCalendar( WebDateChooser owner )
		{
			this.owner = owner;
		}

		/// <summary>
		/// The layout, dates and styles of the calendar.
		/// </summary>
		[ PersistenceMode( PersistenceMode.InnerProperty ) ]
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Content ) ]
		public CalendarLayout Layout
		{
			get
			{
				if ( this.layout == null )
					this.layout = new CalendarLayout( this, this.IsTrackingViewState );
				return this.layout;
			}
		}

		/// <summary>
		/// The client side event handlers of the calendar.
		/// </summary>
		[ PersistenceMode( PersistenceMode.InnerProperty ) ]
		public CalendarClientSideEvents ClientSideEvents
		{
			get { return this.clientSideEvents; }
		}

		/// <summary>
		/// The events that post the page back.
		/// </summary>
		[ PersistenceMode( PersistenceMode.InnerProperty ) ]
		public CalendarAutoPostBack AutoPostBack
		{
			get { return this.autoPostBack; }
		}

		internal bool IsDesign
		{
			get { return this.owner != null ? this.owner.IsDesign : this.Site != null && this.Site.DesignMode; }
		}

		/// <summary>
		/// The browser of the current request.
		/// </summary>
		internal ClientMachine Client
		{
			get
			{
				HttpContext context = HttpContext.Current;
				return new ClientMachine( context == null ? null : context.Request.UserAgent );
			}
		}
	}
}

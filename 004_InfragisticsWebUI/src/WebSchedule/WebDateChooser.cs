using System;
using System.ComponentModel;
using System.Web.UI;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// A drop-down that edits a date with a <see cref="WebCalendar"/> in its panel.
	/// </summary>
	[ ToolboxData( "<{0}:WebDateChooser runat=server></{0}:WebDateChooser>" ) ]
	public class WebDateChooser : Infragistics.WebUI.WebDropDown.WebDropDown
	{
		internal WebCalendar calendar;

		/// <summary>
		/// Initializes a new instance of the WebDateChooser class.
		/// </summary>
		public WebDateChooser()
		{
			this.rp.owner = this;
		}

		/// <summary>
		/// The calendar shown in the drop-down panel.
		/// </summary>
		[ PersistenceMode( PersistenceMode.InnerProperty ) ]
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Content ) ]
		public WebCalendar Calendar
		{
			get
			{
				if ( this.calendar == null )
					this.calendar = new WebCalendar( this );
				return this.calendar;
			}
		}

		/// <summary>
		/// The earliest date that can be chosen; DateTime.MinValue when not set.
		/// </summary>
		[ DefaultValue( typeof( DateTime ), "" ) ]
		public DateTime MinDate
		{
			get
			{
				object o = this.ViewState[ "MinDate" ];
				return o is DateTime ? ( DateTime )o : DateTime.MinValue;
			}
			set { this.ViewState[ "MinDate" ] = value; }
		}

		/// <summary>
		/// The latest date that can be chosen; DateTime.MinValue when not set.
		/// </summary>
		[ DefaultValue( typeof( DateTime ), "" ) ]
		public DateTime MaxDate
		{
			get
			{
				object o = this.ViewState[ "MaxDate" ];
				return o is DateTime ? ( DateTime )o : DateTime.MinValue;
			}
			set { this.ViewState[ "MaxDate" ] = value; }
		}

		internal bool IsDesign
		{
			get { return this.Site != null && this.Site.DesignMode; }
		}
	}
}

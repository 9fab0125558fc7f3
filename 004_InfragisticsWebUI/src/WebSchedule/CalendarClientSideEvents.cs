using System;
using System.ComponentModel;
using Infragistics.WebUI.Shared;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// The names of the client-side script functions that handle the calendar's events,
	/// kept in the view state of the shared settings base.
	/// </summary>
	public class CalendarClientSideEvents : WebComponentBase
	{
		/// <summary>Occurs when a day is clicked.</summary>
		[ DefaultValue( "" ), NotifyParentProperty( true ) ]
		public string DateClicked
		{
			get { return this.Get( "DateClicked" ); }
			set { this.ViewState[ "DateClicked" ] = value; }
		}

		/// <summary>Occurs after the visible month changed.</summary>
		[ DefaultValue( "" ), NotifyParentProperty( true ) ]
		public string MonthChanged
		{
			get { return this.Get( "MonthChanged" ); }
			set { this.ViewState[ "MonthChanged" ] = value; }
		}

		/// <summary>Occurs before the visible month changes.</summary>
		[ DefaultValue( "" ), NotifyParentProperty( true ) ]
		public string MonthChanging
		{
			get { return this.Get( "MonthChanging" ); }
			set { this.ViewState[ "MonthChanging" ] = value; }
		}

		/// <summary>Occurs after the selected date changed.</summary>
		[ DefaultValue( "" ), NotifyParentProperty( true ) ]
		public string ValueChanged
		{
			get { return this.Get( "ValueChanged" ); }
			set { this.ViewState[ "ValueChanged" ] = value; }
		}

		/// <summary>Occurs before the selected date changes.</summary>
		[ DefaultValue( "" ), NotifyParentProperty( true ) ]
		public string ValueChanging
		{
			get { return this.Get( "ValueChanging" ); }
			set { this.ViewState[ "ValueChanging" ] = value; }
		}

		/// <summary>Occurs when a day is rendered.</summary>
		[ DefaultValue( "" ), NotifyParentProperty( true ) ]
		public string RenderDay
		{
			get { return this.Get( "RenderDay" ); }
			set { this.ViewState[ "RenderDay" ] = value; }
		}

		internal bool HasData()
		{
			return this.DateClicked.Length > 0 || this.MonthChanged.Length > 0 || this.MonthChanging.Length > 0
				|| this.ValueChanged.Length > 0 || this.ValueChanging.Length > 0 || this.RenderDay.Length > 0;
		}

		private string Get( string name )
		{
			object o = this.ViewState[ name ];
			return o is string ? ( string )o : "";
		}
	}
}

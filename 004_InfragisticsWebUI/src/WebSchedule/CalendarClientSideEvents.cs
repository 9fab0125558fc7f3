using System;
using System.ComponentModel;
using System.Web.UI;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// The names of the client-side script functions that handle the calendar's events.
	/// </summary>
	public class CalendarClientSideEvents : IStateManager
	{
		private bool isTrackingViewState;
		private StateBag viewState;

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
			object o = this.viewState == null ? null : this.viewState[ name ];
			return o is string ? ( string )o : "";
		}

		private StateBag ViewState
		{
			get
			{
				if ( this.viewState == null )
				{
					this.viewState = new StateBag( false );
					if ( this.isTrackingViewState )
						( ( IStateManager )this.viewState ).TrackViewState();
				}
				return this.viewState;
			}
		}

		bool IStateManager.IsTrackingViewState
		{
			get { return this.isTrackingViewState; }
		}

		void IStateManager.LoadViewState( object state )
		{
			if ( state != null )
				( ( IStateManager )this.ViewState ).LoadViewState( state );
		}

		object IStateManager.SaveViewState()
		{
			return this.viewState == null ? null : ( ( IStateManager )this.viewState ).SaveViewState();
		}

		void IStateManager.TrackViewState()
		{
			this.isTrackingViewState = true;
			if ( this.viewState != null )
				( ( IStateManager )this.viewState ).TrackViewState();
		}
	}
}

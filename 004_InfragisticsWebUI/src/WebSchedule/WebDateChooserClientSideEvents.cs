using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Security;
using System.Security.Permissions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Infragistics.WebUI.WebDropDown;

using Infragistics.WebUI.Design;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// Class which exposes properties related to JavaScript client side events
	/// </summary>
	public class WebDateChooserClientSideEvents : ClientSideEvents
	{
		private const string ClientSideEventEditor = "Infragistics.WebUI.Design.ClientSideEventEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";
		private WebDateChooser dateChooser;

		/// <summary>
		/// Initializes a new instance of the WebDateChooserClientSideEvents class
		/// </summary>
		/// <param name="dateChooser">The dateChooser</param>
		public WebDateChooserClientSideEvents( WebDateChooser dateChooser )
		{
			this.dateChooser = dateChooser;
		}

		private CalendarClientSideEvents CalendarEvents
		{
			get
			{
				return dateChooser.Calendar.ClientSideEvents;
			}
		}

		/// <summary>
		/// Specifies the name of the client-side script function that will be called right after the creation of the Control and before its initialization.
		/// All of the instance's properties are already initialized and available at this point
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oDateChooser" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]		
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_InitializeDateChooser")]
		public string InitializeDateChooser
		{
			get
			{
				object oValue = ViewState[ "InitializeDateChooser" ];
				return oValue != null ? ( string )oValue : "";
			}
			set
			{
				ViewState[ "InitializeDateChooser" ] = ( object )value;
			}
		}

		/// <summary>
		/// Specifies the name of the client-side script function which will be called when the associated Control looses the focus. 
		/// WebDateChooser's JavaScript API instance is passed as an argument to the script function.
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]
		[ClientSideEventArguments( "oDateChooser, dummy, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_OnBlur")]
		public string OnBlur
		{
			get
			{
				object oValue = ViewState[ "OnBlur" ];
				return oValue != null ? (string)oValue : "";
			}
			set
			{
				ViewState[ "OnBlur" ] = (object)value;
			}
		}
		
		/// <summary>
		/// Specifies the name of the client-side script function which will be called when a user has entered an invalid value (when Instance.Control.ErrorMessage is visible). 
		/// WebDateChooser's JavaScript API instance and error's information object are passed as arguments to the script function. The original event object is also passed as an 
		/// additional argument. If cancel flag of the error information object is set to true, then the user won't be able to submit the Form.
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oDateChooser,oInvalidEventArgs,oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]		
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_InvalidDateEntered")]
		public string InvalidDateEntered
		{
			get
			{
				object oValue = ViewState[ "InvalidDateEntered" ];
				return oValue != null ? (string)oValue : "";
			}
			set
			{
				ViewState[ "InvalidDateEntered" ] = (object)value;
			}
		}
		
		/// <summary>
		/// Calendar's DateClicked client scrip event
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oCalendar, oDate, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_CalendarDateClicked")]
		public string CalendarDateClicked
		{
			get
			{
				return CalendarEvents.DateClicked;
			}
			set
			{
				CalendarEvents.DateClicked = value;
			}
		}
		
		/// <summary>
		/// Calendar's MonthChanged client scrip event
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oCalendar, oDate, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_CalendarMonthChanged")]
		public string CalendarMonthChanged
		{
			get
			{
				return this.CalendarEvents.MonthChanged;
			}
			set
			{
				this.CalendarEvents.MonthChanged = value;
			}
		}
		
		/// <summary>
		/// Calendar's MonthChanging client scrip event
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oCalendar, oDate, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_CalendarMonthChanging")]
		public string CalendarMonthChanging
		{
			get
			{
				return this.CalendarEvents.MonthChanging;
			}
			set
			{
				this.CalendarEvents.MonthChanging = value;
			}
		}
		
		/// <summary>
		/// Calendar's ValueChanged client scrip event
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oCalendar, oDate, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_CalendarValueChanged")]
		public string CalendarValueChanged
		{
			get
			{
				return this.CalendarEvents.ValueChanged;
			}
			set
			{
				this.CalendarEvents.ValueChanged = value;
			}
		}
		
		/// <summary>
		/// Calendar's ValueChanging client scrip event
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oCalendar, oDate, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_CalendarValueChanging")]
		public string CalendarValueChanging
		{
			get
			{
				return this.CalendarEvents.ValueChanging;
			}
			set
			{
				this.CalendarEvents.ValueChanging = value;
			}
		}
		
		/// <summary>
		/// Calendar's RenderDay client scrip event
		/// </summary>
		[Editor( WebDateChooserClientSideEvents.ClientSideEventEditor, typeof( UITypeEditor ) )]		
		[ClientSideEventArguments( "oCalendar, oDay, oEvent" )]
		[NotifyParentProperty( true )]
		[DefaultValue("")]
		[LocalizedDescription("LD_WebDateChooserClientSideEvents_P_CalendarRenderDay")]
		public string CalendarRenderDay
		{
			get
			{
				return this.CalendarEvents.RenderDay;
			}
			set
			{
				this.CalendarEvents.RenderDay = value;
			}
		}
		
		#region Behavioral logic 
		/// <summary>
		/// Returns a string representation of the instance.
		/// </summary>
		public override string ToString()
		{
			string str = string.Empty;
			if ( this.HasData() )
			{
				try
				{
					str = Infragistics.WebUI.Design.SR.GetString( "ToString_HasData" );
				}
				catch( System.Resources.MissingManifestResourceException )
				{
				}
			}
			return str;

		}
		internal bool HasData()
		{
			if ( !ClientSideEvents.IsDataPossible( this ) )
				return false;
			
			return
				this.AfterCloseUp.Length > 0 ||
				this.AfterDropDown.Length > 0 ||
				this.BeforeDropDown.Length > 0 ||
				this.EditKeyDown.Length > 0 ||
				this.EditKeyUp.Length > 0 ||
				this.InitializeDateChooser.Length > 0 ||
				this.TextChanged.Length > 0 ||
				this.ValueChanged.Length > 0;
		}

		/// <summary>
		/// LoadViewState
		/// </summary>
		[EditorBrowsable( EditorBrowsableState.Never )]
		public override void LoadViewState( object savedState )
		{
			if ( savedState is object[] )
			{
				object[] stateArr = savedState as object[];
				if ( stateArr.Length > 0 )
				{
					base.LoadViewState( stateArr[ 0 ] );

					if ( stateArr.Length > 1 )
					{
						( ( IStateManager )CalendarEvents ).LoadViewState( stateArr[ 1 ] );
					}
				}
			}
		}

		/// <summary>
		/// SaveViewState
		/// </summary>
		[EditorBrowsable( EditorBrowsableState.Never )]
		public override object SaveViewState()
		{
			object[] stateArr = new object[ 2 ];
			stateArr[ 0 ] = base.SaveViewState();
			stateArr[ 1 ] = this.dateChooser != null && this.dateChooser.calendar != null && this.dateChooser.calendar.ClientSideEvents.HasData() ? ( ( IStateManager )CalendarEvents ).SaveViewState() : null;
			return stateArr;
		}

		/// <summary>
		/// TrackViewState
		/// </summary>
		[EditorBrowsable( EditorBrowsableState.Never )]
		public override void TrackViewState()
		{
			base.TrackViewState();
			if ( this.dateChooser != null && this.dateChooser.calendar != null && this.dateChooser.calendar.ClientSideEvents.HasData() )
			{
				( ( IStateManager )CalendarEvents ).TrackViewState();
			}
		}
		#endregion
	}

}

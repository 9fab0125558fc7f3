using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Permissions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Infragistics.WebUI.Design;

namespace Infragistics.WebUI.WebSchedule
{
	/// <summary>
	/// Specifies whether certain events cause automatic postback.
	/// </summary>
	public class  WebDateChooserAutoPostBack : System.Web.UI.IStateManager   
	{
		
		#region Private Members & Constructors
		
			#region AutoPostBack specific
			private bool isTrackingViewState = false;
			private StateBag _viewState = null;
			#endregion AutoPostBack specific

		private WebDateChooser dateChooser;
		/// <summary>
		/// Initializes a new instance of the 'WebDateChooserAutoPostBack' class.
		/// </summary>
		public WebDateChooserAutoPostBack()
		{}
		
		/// <summary>
		/// Initializes a new instance of the 'WebDateChooserAutoPostBack' class.
		/// </summary>
		/// <param name="dateChooser">A reference to a webDateChooser instance</param>
		public WebDateChooserAutoPostBack(WebDateChooser dateChooser)
		{
			this.dateChooser = dateChooser;
		}

		#endregion Private Members & Constructors

		#region Public Properties

		/// <summary>
		/// Get or sets a value indicating whether the user has changed the value.
		/// When the AutoPostBack.ValueChanged property is True and the user has
		/// changed the Value property of the DateChooser control, posting back to 
		/// the server will occur. When False (the default value), no automatic posting
		/// will take place. 
		/// </summary>
		[ NotifyParentProperty( true ), LocalizedDescription("LD_WebDateChooserAutoPostBack_P_ValueChanged"), DefaultValue( false )]
		public bool ValueChanged
		{
			get
			{
				if ( ViewState[ "ValueChanged" ] == null )
					return false;
				return (bool)ViewState[ "ValueChanged" ];
			}
			set
			{
				ViewState[ "ValueChanged" ] = value;
			}
		}
		
		/// <summary>
		/// Gets or sets a value indicating whether the user has changed the month that is being shown in the Drop-down Calendar region.
		/// When the AutoPostBack.CalendarMonthChanged property is True and the user has changed the month being shown in the Calendar portion 
		/// in the drop-down region, posting back to the server will occur. When False (the default value), no automatic postback will occur.
		/// </summary>
		[ NotifyParentProperty( true ), LocalizedDescription("LD_WebDateChooserAutoPostBack_P_CalendarMonthChanged"), DefaultValue( false )]
		public bool CalendarMonthChanged
		{
			get
			{
				return ViewState[ "CalendarMonthChanged" ] == null ? dateChooser.Calendar.AutoPostBack.VisibleMonthChanged : (bool)ViewState[ "CalendarMonthChanged" ];
			}
			set
			{
				ViewState[ "CalendarMonthChanged" ] = dateChooser.Calendar.AutoPostBack.VisibleMonthChanged = value;
			}
		}
		
		#endregion Public Properties

		#region StateBag managment
		/// <summary>
		/// Returns a space-delimited list of keywords that signify the properties that will be autosaved
		/// in the webUC.aspx file.
		/// </summary>
		/// <returns>string</returns>
		public override string ToString()
		{
			string autopostback = string.Empty;
			if( this.ValueChanged )
				autopostback = "ValueChanged";
			if( this.CalendarMonthChanged )
			{
				if( autopostback.Length > 0 ) autopostback += " ";
				autopostback += "CalendarMonthChanged";
			}
			return autopostback;
		}

		/// <summary>
		/// Gets or sets a value that specifies whether a server
		/// control is tracking its view state changes.
		/// </summary>
		protected bool IsTrackingViewState
		{
			get
			{
				return this.isTrackingViewState;
			}
			set
			{
				this.isTrackingViewState = value;
			}
		}

		/// <summary>
		/// Gets a dictionary of state information that allows you to save and restore the view state of a server control across multiple requests for the same page.
		/// </summary>
		[ Browsable( false ), DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden )]
		protected StateBag ViewState
		{
			get
			{
				if ( this._viewState == null )
				{
					this._viewState = new StateBag( false );
					if ( this.IsTrackingViewState )
					{
						((IStateManager)(this._viewState)).TrackViewState();
					}
				}
				return this._viewState;
			}
		}

		#endregion StateBag managment

		#region IStateManager members
		/// <summary>
		/// Gets a value indicating whether a server control is tracking its view state changes.
		/// </summary>
		bool IStateManager.IsTrackingViewState
		{
			get
			{
				return this.IsTrackingViewState;
			}
		}

		/// <summary>
		/// Restores view-state information from a previous request that was saved with the SaveState() method.
		/// </summary>
		/// <param name="state">An object that represents the control state to restore.</param>
		void IStateManager.LoadViewState(object state)
		{
			if (state != null)
			{
				((IStateManager)(this.ViewState)).LoadViewState(state);
			}
		}

        /// <summary>
        /// Saves the changes to a server control's view state to an System.Object.
        /// </summary>
        /// <returns>The System.Object that contains the view-state changes.</returns>
		object IStateManager.SaveViewState()
		{
			object element = null;

			if (this._viewState != null)
			{
				element = ((IStateManager)(this.ViewState)).SaveViewState();
			}

			return element;
		}

		/// <summary>
		/// Instructs the server control to track changes to its view state.
		/// </summary>
		void IStateManager.TrackViewState()
		{
			if (this.IsTrackingViewState)
			{
				return;
			}

			this.IsTrackingViewState = true;

			if (this._viewState != null)
			{
				((IStateManager)(this._viewState)).TrackViewState();
			}
		}
		#endregion IStateManager members
	}
}

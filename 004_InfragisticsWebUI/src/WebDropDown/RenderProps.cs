/*
 * Holds the dropdown's settings. Flags and values live in the inherited ViewState and return a
 * default when unset, while child objects (expand effects, client events, styles, drop button) get
 * their own view state. A child created after tracking has begun starts tracking at once.
 * SaveViewState packs the base bag and four children into a five-slot array, and LoadViewState
 * reads it back in the same order.
 */
namespace Infragistics.WebUI.WebDropDown
{
	using System;
	using System.ComponentModel;
	using System.Text;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;
	using System.Xml.Serialization;

	using Infragistics.WebUI.Shared;
	using Infragistics.WebUI.Design;

	internal class RenderProps : RenderPropsBase
	{
		internal bool _showDesignTimeDropDown;

		/// <summary>
		/// Back-reference to the owning control, assigned in the WebDropDown constructor.
		/// </summary>
		internal WebDropDown combo;

		private Infragistics.WebUI.Shared.Style		style;
		
		private ExpandEffects		expandEffects;

		private DropButton dropButton;

		/// <summary>
		/// When set, its EnableViewState and IsDesign decide whether Value goes to the date field
		/// or to ViewState.
		/// </summary>
		internal Infragistics.WebUI.WebSchedule.WebDateChooser owner;

		internal object date;

		private Infragistics.WebUI.Shared.Style		panelStyle;

		private Infragistics.WebUI.Shared.Style		editStyle;

		private PanelLayout panelLayout;

		private ClientSideEvents clientSideEvents = new ClientSideEvents( );

		/// <summary>
		/// Style, expand effects, drop button and panel style are built here; EditStyle is left to
		/// its lazy getter.
		/// </summary>
		internal RenderProps()
		{
			this.style			= new Infragistics.WebUI.Shared.Style();

			this.expandEffects		=	new ExpandEffects();

			this.dropButton			= new DropButton();

			this.panelStyle			= new Infragistics.WebUI.Shared.Style();
		}

		/// <summary>
		/// The getter does not rebuild the object, so after a null is assigned, the view state
		/// methods that read it get null.
		/// </summary>
		internal ExpandEffects ExpandEffects
		{
			set
			{
				expandEffects = value;
			}
			get { return expandEffects; }
		}

		/// <summary>
		/// Unset reads as true; ShowDropDown and ReadOnly read as false.
		/// </summary>
		internal bool Editable
		{
			set
			{
				this.ViewState["Editable"] = value;
			}
			get
			{
				object o = ViewState[ "Editable" ];

				if ( o == null )
					return true;

				return (bool)o;
			}
		}
		
		internal bool ShowDropDown
		{
			set
			{
				this.ViewState["ShowDropDown"] = value;
			}
			get
			{
				object o = ViewState[ "ShowDropDown" ];

				if ( o == null )
					return false;

				return (bool)o;
			}
		}

		internal bool ReadOnly
		{
			set
			{
				this.ViewState["ReadOnly"] = value;
			}
			get
			{
				object o = ViewState[ "ReadOnly" ];

				if ( o == null )
					return false;

				return (bool)o;
			}
		}

		internal ClientSideEvents ClientSideEvents
		{
			get { 
				if ( null == this.clientSideEvents )
				{
					this.clientSideEvents = new ClientSideEvents( );

					// Begins tracking straight away when the parent already tracks, so changes
					// made from this point are saved.
					if ( ((IStateManager)this).IsTrackingViewState )
						((IStateManager)this.clientSideEvents).TrackViewState( );
				}
				return this.clientSideEvents; 
			}
		}

		internal Infragistics.WebUI.Shared.Style Style
		{
			get
			{
				if ( null == this.style )
				{
					this.style = new Infragistics.WebUI.Shared.Style( );

					if ( ((IStateManager)this).IsTrackingViewState )
						((IStateManager)this.style).TrackViewState( );
				}

				return this.style;
			}
		}

		internal Infragistics.WebUI.Shared.Style EditStyle
		{
			get
			{
				if ( null == this.editStyle )
				{
					this.editStyle = new Infragistics.WebUI.Shared.Style( );

					if ( ((IStateManager)this).IsTrackingViewState )
						((IStateManager)this.editStyle).TrackViewState( );
				}

				return this.editStyle;
			}
		}
		
		internal Infragistics.WebUI.Shared.Style PanelStyle
		{
			get
			{
				if ( null == this.panelStyle )
				{
					this.panelStyle = new Infragistics.WebUI.Shared.Style( );

					if ( ((IStateManager)this).IsTrackingViewState )
						((IStateManager)this.panelStyle).TrackViewState( );
				}

				return this.panelStyle;
			}
		}

		internal PanelLayout PanelLayout
		{
			set
			{
				this.panelLayout = value;
			}
			get
			{
				return this.panelLayout;
			}

		}
		
		
		internal Infragistics.WebUI.WebDropDown.DropDownAlignment DropDownAlignment
		{
			set
			{
				this.ViewState["DropDownAlignment"] = value;
			}
			get
			{
				// Unset reads as Left; AutoCloseUp reads as true.
				if (this.ViewState["DropDownAlignment"] == null)
					return Infragistics.WebUI.WebDropDown.DropDownAlignment.Left;
				return (Infragistics.WebUI.WebDropDown.DropDownAlignment)this.ViewState["DropDownAlignment"];
			}
		}

		internal bool AutoCloseUp
		{
			set
			{
				this.ViewState["AutoCloseUp"] = value;
			}
			get
			{
				if (this.ViewState["AutoCloseUp"] == null)
					return true;
				return (bool)this.ViewState["AutoCloseUp"];
			}
		}

		internal DropButton DropButton 
		{
			get 
			{ 
				if (null == this.dropButton)
				{
					this.dropButton = new DropButton( );

					if (((IStateManager)this).IsTrackingViewState)
						((IStateManager)this.dropButton).TrackViewState( );
				}

				return this.dropButton; 
			}
		}

		internal object Value
		{
			set
			{
				// With view state off outside design mode the value goes only to the date field. A
				// date set this way is returned by the getter without touching ViewState["Value"];
				// assigning null there makes the getter fall back to ViewState["Value"].
				if ( owner != null && owner.EnableViewState == false && owner.IsDesign == false)
				{
					date = value;
					return;
				}

				this.ViewState["Value"] = value;
			}
			get
			{
				object o = null;

				o = date;
				
				if ( o != null )
					return o;
				else
					return ViewState["Value"];
			}
		}

		internal string Text
		{
			set
			{
				this.ViewState["Text"] = value;
			}
			get
			{
				object o = ViewState[ "Text" ];
				
				if ( o != null )
					return (String)o;
				// Unset reads as an empty string, never null.
				return "";
			}
		}

		internal bool HideDropDowns
		{
			set
			{
				this.ViewState[ "HideDropDowns" ] = value;
			}
			get
			{
				object o = ViewState[ "HideDropDowns" ];
				// Unset reads as true.
				if ( null == o )
					return true;

				return (bool) o;
			}
		}
		#region VIEWSTATE
		[EditorBrowsable( EditorBrowsableState.Never )]
		public override void LoadViewState( object savedState )
		{
			// A null state leaves every setting as it is.
			if ( savedState != null )
			{
				object[] stateArray = (object[])savedState;

				// The array must have exactly the five slots that SaveViewState writes, or an
				// ArgumentException is thrown.
				if (stateArray.Length != 5)
					throw new ArgumentException(SR.GetString("LE_InvalidViewstate"));

				((IStateManager)base.ViewState).LoadViewState( stateArray[ 0 ] );

				((IStateManager)this.ExpandEffects).LoadViewState( stateArray[ 1 ] );

				((IStateManager)this.ClientSideEvents).LoadViewState( stateArray[ 2 ] );
				((IStateManager)this.PanelStyle).LoadViewState( stateArray[ 3 ] );
				((IStateManager)this.EditStyle).LoadViewState( stateArray[ 4 ] );
				
			}
		}
		[EditorBrowsable( EditorBrowsableState.Never )]
		public override object SaveViewState()
		{ 
			// Style and DropButton are not among the saved children.
			object baseState =  ((IStateManager)base.ViewState).SaveViewState();
			
			object expendeffectsState = ((IStateManager)this.ExpandEffects).SaveViewState();
			
			object clientsideState = ((IStateManager)this.ClientSideEvents).SaveViewState( );
			object panelstyleState = ((IStateManager)PanelStyle).SaveViewState();
			object editstyleState = ((IStateManager)EditStyle).SaveViewState();
			
			// Null is returned only when all five parts are null, so an untouched control adds
			// nothing to the page's view state.
			if ( baseState != null || expendeffectsState    != null || clientsideState     != null || editstyleState != null || panelstyleState != null)
			{
				object[] stateArray = new object[5];

				stateArray[ 0 ] = baseState;

				stateArray[ 1 ] = expendeffectsState;
			
				stateArray[ 2 ] = clientsideState;
				stateArray[ 3 ] = panelstyleState;
				stateArray[ 4 ] = editstyleState;

				return stateArray;
			}
			
			return null;
		}
		[EditorBrowsable( EditorBrowsableState.Never )]
		public override void TrackViewState()
		{
			// Only children already built start tracking here; the lazy getters cover ones built
			// later.
			base.TrackViewState();

			if (null != this.expandEffects)
				((IStateManager)this.expandEffects).TrackViewState();

			if (null != this.clientSideEvents)
				((IStateManager)this.clientSideEvents).TrackViewState();
		

			if (null != this.panelStyle)
				((IStateManager)this.panelStyle).TrackViewState();


			if (null != this.editStyle)
				((IStateManager)this.editStyle).TrackViewState();

		}
		#endregion

	}
}

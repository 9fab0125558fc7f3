using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Web;
using System.Xml.XPath;
using System.Xml.Schema;
using System.Xml.Xsl;
using System.Xml.Serialization;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Infragistics.WebUI.Shared;
using Infragistics.WebUI.Design;

namespace Infragistics.WebUI.WebDropDown
{
    /// <summary>
    /// Exposes the client side events supported by the <see cref="Infragistics.WebUI.WebSchedule.WebDateChooser"/> control. 
    /// </summary>
	public class ClientSideEvents : IStateManager
	{
        private const string ClientSideEventEditor = "Infragistics.WebUI.Design.ClientSideEventEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";

		public ClientSideEvents()
		{
		}

        /// <summary>
        /// Clears the event handler values of all the client side events exposed by this object.
        /// </summary>
		public void Reset()
		{
            if (_viewState != null)
                _viewState.Clear(); 
		}

		// Returns true if there is any data stored to persist.
		internal static bool IsDataPossible(ClientSideEvents evts)
		{
            return evts != null && evts._viewState != null  && evts._viewState.Count > 0;
		}

        /// <summary>
        /// Occurs when the date selection has changed.
        /// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_ValueChanged")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
        [ClientSideEventArguments("oDateChooser, newValue, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string ValueChanged
		{
			get
			{
				object _ValueChanged = ViewState["ValueChanged"];
				if ( null == _ValueChanged )
					return "";
				return (string) _ValueChanged;
			}
			set
			{
				ViewState["ValueChanged"] = value;
			}
		}

        /// <summary>
        /// Occurs whenever the active text value of the control has changed.
        /// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_TextChanged")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
        [ClientSideEventArguments("oDateChooser, newText, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string TextChanged
		{
			get
			{
				object _TextChanged = ViewState["TextChanged"];
				if ( null == _TextChanged )
					return "";
				return (string) _TextChanged;
			}
			set
			{
				ViewState["TextChanged"] = value;
			}
		}

        /// <summary>
        /// Occurs before the drop-down panel is displayed.
        /// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_BeforeDropDown")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
		[ClientSideEventArguments("oDateChooser, dropDownPanel, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string BeforeDropDown
		{
			get
			{
				object _BeforeDropDown = ViewState["BeforeDropDown"];
				if ( null == _BeforeDropDown )
					return "";
				return (string) _BeforeDropDown;
			}
			set { ViewState["BeforeDropDown"] = value; }
		}

		/// <summary>
		/// Occurs after the drop-down panel has been displayed
		/// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_AfterDropDown")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
		[ClientSideEventArguments("oDateChooser, dropDownPanel, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string AfterDropDown
		{
			get
			{
				object _AfterDropDown = ViewState["AfterDropDown"];
				if ( null == _AfterDropDown )
					return "";
				return (string) _AfterDropDown;
			}
			set	{ ViewState["AfterDropDown"] = value; }
		}

		/// <summary>
		/// Occurs whenever the edit area of the control has focus and when a key is pressed. 
		/// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_EditKeyDown")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
		[ClientSideEventArguments("oDateChooser, keyCode, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string EditKeyDown
		{
			get
			{
				object _EditKeyDown = ViewState["EditKeyDown"];
				if ( null == _EditKeyDown )
					return "";
				return (string) _EditKeyDown;
			}
			set { ViewState["EditKeyDown"] = value; }
		}

		/// <summary>
		/// Occurs whenever the edit area of the control has focus and when a key is released.
		/// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_EditKeyUp")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
		[ClientSideEventArguments("oDateChooser, keyCode, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string EditKeyUp
		{
			get
			{
				object _EditKeyUp = ViewState["EditKeyUp"];
				if ( null == _EditKeyUp )
					return "";
				return (string) _EditKeyUp;
			}
			set { ViewState["EditKeyUp"] = value; }
		}

		/// <summary>
		/// Occurs before the drop-down panel is hidden. 
		/// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_BeforeCloseUp")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
		[ClientSideEventArguments("oDateChooser, dropDownPanel, oEvent")]
		[DefaultValue("")]
		[NotifyParentProperty(true)]
		public string BeforeCloseUp
		{
			get
			{
				object _BeforeCloseUp = ViewState["BeforeCloseUp"];
				if ( null == _BeforeCloseUp )
					return "";
				return (string) _BeforeCloseUp;
			}
			set { ViewState["BeforeCloseUp"] = value; }
		}

		/// <summary>
		/// Occurs after the drop-down panel is hidden.
		/// </summary>
		[LocalizedDescription("LD_ClientSideEvents_P_AfterCloseUp")]
		[Editor(ClientSideEventEditor, typeof(System.Drawing.Design.UITypeEditor))]
		[NotifyParentProperty(true)]
		[ClientSideEventArguments("oDateChooser, dropDownPanel, oEvent")]
		[DefaultValue("")]
		public string AfterCloseUp
		{
			get
			{
				object _AfterCloseUp = ViewState["AfterCloseUp"];
				if ( null == _AfterCloseUp )
					return "";
				return (string) _AfterCloseUp;
			}
			set { ViewState["AfterCloseUp"] = value; }
		}

		// The current state of the ClientSideEvents.
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		protected StateBag ViewState
		{
			get
			{
				if (_viewState == null)
				{
					_viewState = new StateBag(false);
					if (_isTrackingViewState)
						((IStateManager)_viewState).TrackViewState();
				}

				return _viewState;
			}
		}

		// Whether ViewState is being tracked.
		bool IStateManager.IsTrackingViewState
		{
			get{return _isTrackingViewState;}
		}

		// Loads this StateBag's previously saved state.
		[EditorBrowsable(EditorBrowsableState.Never)]
		public virtual void LoadViewState(object savedState)
		{
			if (null != savedState)
				((IStateManager)ViewState).LoadViewState(savedState);
		}

		// Saves the StateBag's state.
		[EditorBrowsable(EditorBrowsableState.Never)]
		public virtual object SaveViewState()
		{
			if (null != _viewState)
				return ((IStateManager)_viewState).SaveViewState();
			else
				return null;			
		}

		// Tracks viewstate changes.
		[EditorBrowsable(EditorBrowsableState.Never)]
		public virtual void TrackViewState()
		{
			_isTrackingViewState = true;

			if (null != _viewState)			
				((IStateManager)_viewState).TrackViewState();
		}

		private bool _isTrackingViewState = false;
		private StateBag _viewState;
	}
}

namespace Infragistics.WebUI.WebDropDown
{
	using System;
	using System.ComponentModel;
    using System.Drawing;               // Bitmap
    using System.Globalization;
	using System.Web;					// HttpBrowserCapabilities
	using System.Web.UI;				// Control
	using System.Web.UI.WebControls;	// WebControl
	using System.Web.UI.Design;			// For ControlDesigner stuff
	using System.Collections.Specialized; // For HybridDictionary class.
	

	using Infragistics.WebUI.Shared;
	using Infragistics.WebUI.Design;
	using Infragistics.WebUI.WebSchedule;


	#region WebDropDown
	/// <summary>
	/// Provides a rich ASP.NET user interface control that displays a combobox with a templated panel attached.
	/// </summary>
	[ DefaultProperty("Panel") ]
	[ ToolboxData("<{0}:WebDropDown runat=server></{0}:WebDropDown>") ]
	[ ToolboxBitmap(typeof(WebDropDown)) ]	
	[ToolboxItem(false)]
	[ValidationProperty("Text")]
	public class WebDropDown : WebControl,		
		IGetClientSideEvents
	{
		internal const string DefDropDownJavaScript = "";
		
		/// <summary>
		/// This class contains all properties related to how
		/// the control is displayed as well as the data it
		/// contains.
		/// </summary>
        internal RenderProps rp;

		internal System.Web.UI.ITemplate _panelTemplate;
		
		internal DropDownPanel _panel;

		internal ControlDesigner designer;

		#region Constructors

		/// <summary>
		/// Default Constructor
		/// </summary>
		internal WebDropDown()
		{
            
			this.rp			= new RenderProps();
			this.rp.combo		= this;
			this.rp.Style.Width	= new System.Web.UI.WebControls.Unit("200px");
			this.rp.Style.Height	= new System.Web.UI.WebControls.Unit("22px");
			this.rp.Style.BorderStyle = BorderStyle.Inset;
			this.rp.Style.BorderWidth = 2;
			this.rp.Style.BackColor = Color.White;
			this.rp.Style.ForeColor= Color.Black;

			this.Width		= this.rp.Style.Width;
			this.Height		= this.rp.Style.Height;
		}
		#endregion

		#region CreateChildControls() Override
		protected override void CreateChildControls()
		{
			this._panel = new DropDownPanel();
			if ( this._panelTemplate != null )
				this._panelTemplate.InstantiateIn( this._panel );
			this.Controls.Add( this._panel );
		}
		#endregion

		#region ViewState
		protected override void TrackViewState()
		{
			base.TrackViewState();
			this.rp.TrackViewState();
		}

		protected override object SaveViewState()
		{
			object baseState = base.SaveViewState();
			object rpState = this.rp.SaveViewState();
			return baseState == null && rpState == null ? null : new Pair( baseState, rpState );
		}

		protected override void LoadViewState( object savedState )
		{
			Pair pair = savedState as Pair;
			if ( pair == null )
				return;
			base.LoadViewState( pair.First );
			this.rp.LoadViewState( pair.Second );
		}
		#endregion

		#region CreateControlStyle() Override
		protected override System.Web.UI.WebControls.Style CreateControlStyle()
		{
			return this.rp.Style;
		}
		#endregion

		#region Browsable

		/// <summary>
		/// Determines if somone can type into the edit section
		/// when the combobox is being used.
		/// </summary>
		[Description("Determines if the combo is editable")] 
		[DefaultValue(true)]	//BR22791
		[Category("Behavior")]
		public bool Editable
		{
			set
			{
				this.rp.Editable = value;
			}
			get
			{
				return this.rp.Editable;
			}
		}


		/// <summary>
		/// Determines if the dropdown is Open or Closed.
		/// </summary>
		[DefaultValue(false)]
		[Description("Determines if the combo is dropped down by default.")] 
		[Category("Appearance")]
		public bool ShowDropDown
		{
			set
			{
				this.rp.ShowDropDown = value;
			}
			get
			{
				return this.rp.ShowDropDown;
			}
		}
		

		/// <summary>
		/// Determines if they can reformat anything within
		/// the combo.
		/// </summary>
		[Description("Determines if the combo is ReadOnly")] 
		[Category("Behavior")]
		[DefaultValue(false)]	//BR22791
		public bool ReadOnly
		{
			set
			{
				this.rp.ReadOnly = value;
			}
			get
			{
				return this.rp.ReadOnly;
			}
		}



		/// <summary>
		/// The template used to get data and render the WebDropDown panel
		/// </summary>
		[PersistenceModeAttribute( PersistenceMode.InnerProperty )]
		[DefaultValue( (String)null )]
		[TemplateContainer( typeof( Infragistics.WebUI.WebDropDown.DropDownPanel ) )]
		[Browsable( false )]
		public ITemplate PanelTemplate 
		{
			get 
			{
				return this._panelTemplate;
			}

			set 
			{
				this._panelTemplate = value;
			}
		}

		/// <summary>
		/// Provides you access so you can set the edit style section
		/// attributes
		/// </summary>
		[NotifyParentProperty(true)]							//UWG3540
		public Infragistics.WebUI.Shared.Style EditStyle 
		{
			get 
			{
				return this.rp.EditStyle;
			}
		}

		/// <summary>
		/// Provides you will access to set the panel section
		/// attributes.
		/// </summary>
		[NotifyParentProperty(true)]							//UWG3540
		public Infragistics.WebUI.Shared.Style PanelStyle
		{
			get 
			{
				return this.rp.PanelStyle;
			}
		}


		/// <summary>
		/// Determines whether the control is rendered in compact form.
		/// </summary>
		[Category("Behavior")]
		[DefaultValue(true)]	//BR22791
		public bool CompactRendering
		{
			get
			{
				return this.rp.CompactRendering;
			}
			set
			{
				this.rp.CompactRendering = value;
			}
		}


		

		/// <summary>
		/// Displayed button used to hide and show the drop container.
		/// </summary>
		[NotifyParentProperty(true)]					// UWG3540
		public DropButton DropButton
		{
			get
			{
				return this.rp.DropButton;
			}
		}

		/// <summary>
		/// Determines the layout of the dropdown panel.
		/// </summary>
		[Category("Style")]
		[DefaultValue(PanelLayout.Auto)]
		[Description("PanelLayout")]		
		public PanelLayout PanelLayout
		{
			get { return this.rp.PanelLayout;}
			set { this.rp.PanelLayout = value;}
		}

		/// <summary>
		/// Determines how the dropdown panel is aligned to the control.
		/// </summary>
		[DefaultValue(DropDownAlignment.Left)]
		[Category("Style")]
		[Description("DropDownAlignment")]
		public Infragistics.WebUI.WebDropDown.DropDownAlignment DropDownAlignment
		{
			get { return this.rp.DropDownAlignment;}
			set { this.rp.DropDownAlignment = value;}
		}

		/// <summary>
		/// The path and name of the JavaScript file.
		/// </summary>
		[ Editor(typeof(System.Web.UI.Design.UrlEditor), typeof(System.Drawing.Design.UITypeEditor)) ]
		[Description("The path and name for the JavaScript file")]
		[DefaultValue("")]
		[Category("Behavior")]
		public string JavaScriptFileName
		{
			get
			{
				return this.rp.JavaScriptFileName;
			}
			set 
			{
				this.rp.JavaScriptFileName = value;
			}
		}


		/// <summary>
		/// The path and name of the common JavaScript file.
		/// </summary>
		[DefaultValue("")]
		[Editor(typeof(System.Web.UI.Design.UrlEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Category("Behavior")]
		[Description("The path and name for the common JavaScript file")]
		public string JavaScriptFileNameCommon
		{
			get
			{
				return this.rp.JavaScriptFileNameCommon;
			}
			set 
			{
				this.rp.JavaScriptFileNameCommon = value;
			}
		}

		/// <summary>
		/// This property contains all the attributes related
		/// to client side special effects linked to the expand 
		/// animation of the dropdown container.
		/// </summary>
		[Category("Behavior")]
		[NotifyParentProperty(true)]
		[TypeConverter(typeof(ExpandableObjectConverter))]
		[PersistenceMode( PersistenceMode.InnerProperty )]
		[DesignerSerializationVisibility( DesignerSerializationVisibility.Content )]
		public ExpandEffects ExpandEffects
		{
			get { return this.rp.ExpandEffects;}
		}

		/// <summary>
		/// The client side event handlers of the control.
		/// </summary>
		[Description("ClientSideEvents")]
		[NotifyParentProperty(true)]
        [PersistenceMode( PersistenceMode.InnerProperty )]
		[Category( "Behavior" )] 
		[TypeConverter(typeof(ExpandableObjectConverter))]
        public ClientSideEvents ClientSideEvents 
        { 
            get{ return this.rp.ClientSideEvents; } 
        }

		/// <summary>
		/// Determines whether the calendar part of the dropdown should automatically close after a date is selected.
		/// </summary>
		[DefaultValue(true)]
		[Category("Behavior")]
		[Description("Close the Calendar after a date has been selected")]
		public bool AutoCloseUp
		{
			get { return this.rp.AutoCloseUp; }
			set { this.rp.AutoCloseUp = value; }
		}

		/// <summary>
		/// The text (string) value of the control.
		/// </summary>
		[Description("The text displayed in the edit portion of this control")]
		[DefaultValue("")]	//BR22791
		public string Text
		{
			get
			{
				return this.rp.Text;
			}
			set
			{
				this.rp.Text = value;
			}
		}
		
		/// <summary>
		/// The object value of the control.
		/// </summary>
		[Description("The object value associated with this control")]
		[DefaultValue( (string) null )]
		[ EditorBrowsable( EditorBrowsableState.Advanced ) ]
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
		public object Value
		{
			get
			{
				return this.rp.Value;
			}
			set
			{
				this.rp.Value = value;
			}
		}
		#endregion

		#region Layout
		/// <summary>
		/// The drop down container of the combo.
		/// </summary>
		[Category("Layout")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Description("Dropdown panel")]
		[Browsable(false)]
        [NotifyParentProperty( true )]
		[TypeConverter(typeof(ExpandableObjectConverter) )]	//UWG3254
		public System.Web.UI.WebControls.Panel DropDownPanel
		{
			get
			{
				EnsureChildControls();
				return _panel;
			}
		}



		#endregion
		#region Implementation of IGetClientSideEvents
		object IGetClientSideEvents.GetClientSideEvents( )
		{
			return this.ClientSideEvents;
		}

		string IGetClientSideEvents.GetClientSideControlName( )
		{
			return this.rp.Name;
		}
		#endregion 

		#region Deprecated
		/// <summary>
		/// Determines whether drop downs are hidden.
		/// </summary>
		[DefaultValue(false)]
		[Category("LC_Behavior")]
		public bool HideDropDowns
		{
			get
			{
				return this.rp.HideDropDowns;
			}
			set
			{
				this.rp.HideDropDowns = value;
			}
		}
		#endregion
	}
	#endregion
}

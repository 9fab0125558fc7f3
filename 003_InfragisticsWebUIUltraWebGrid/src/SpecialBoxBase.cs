using System;
using System.ComponentModel;
using System.Drawing;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>
	/// Base class for special boxes like the Add New box, the filter box, the group by box etc...
	/// </summary>
    public class SpecialBoxBase : Infragistics.WebUI.Shared.WebComponentBase
	{
		#region Private Members

		private GridItemStyle style = null;
		private GridItemStyle styleMerged = null;

		internal UltraGridLayout lo = null;

		#endregion

		#region Constructor

		/// <summary>
		/// Constructor
		/// </summary>
		public SpecialBoxBase()
		{
		}

		#endregion

		#region Style Properties

		/// <summary>
		/// Style property. Note: This property does not initialize Style if it has not.
		/// </summary>
		/// <value></value>
		[DefaultValue(null)]
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public GridItemStyle Style
		{
			get
			{
				// Pass whether the view state is being tracked or not.
				if (null == this.style)
					this.style = new GridItemStyle(this.IsTrackingViewState);

				return this.style;
			}
		}

		/// <summary>
		/// Allows you to set the attributes of the box
		/// </summary>
		/// <value></value>
		[LocalizedDescription("LD_SpecialBoxBase_P_Style")]
		[PersistenceMode(PersistenceMode.InnerProperty)]
		[NotifyParentProperty(true)]
		[Editor("Infragistics.WebUI.Design.StyleEditor, " + Infragistics.WebUI.Shared.AssemblyVersion.AssemblyRef, typeof(System.Drawing.Design.UITypeEditor))]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)] 
		public virtual GridItemStyle BoxStyle
		{
			get
			{
				return this.Style;
			}
		}

		/// <summary>
		/// Returns the Style property. The get accessor creates a new object if
		/// none exists before returning.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		internal GridItemStyle StyleMerged
		{
			get
			{
                if (this.styleMerged == null)
				{
					this.styleMerged = new GridItemStyle();

					if (this.HasStyle)					
						this.styleMerged.CopyFrom(this.Style);

					if (this.lo.MergeStyles)
						this.styleMerged.MergeWith(this.lo.FrameStyle, "background;font;color;cursor;text-align;vertical-align;white-space;text-overflow");
				}

				return this.styleMerged;
			}
			set
			{
				this.styleMerged = value;
			}
		}


        /// <summary>
        /// The color to use to draw the button connector lines.
        /// </summary>
        [ LocalizedDescription("LD_SpecialBoxBase_P_ButtonConnectorColor") ]
        [ NotifyParentProperty( true ) ]
        [ DefaultValue( typeof( System.Drawing.Color ), "" ) ]
        public System.Drawing.Color ButtonConnectorColor 
        {
            get
            {
                object val = this.ViewState[ "ButtonConnectorColor" ];
                return (System.Drawing.Color)( val == null ? System.Drawing.Color.Empty : val );
            }
            set
            {
                this.ViewState[ "ButtonConnectorColor" ] = value;
            }
        }

        /// <summary>
        /// The style to use to draw the button connector lines.
        /// </summary>
		[ LocalizedDescription( "LD_SpecialBoxBase_P_ButtonConnectorStyle" ) ]
        [ NotifyParentProperty( true ) ]
        [ DefaultValue( System.Web.UI.WebControls.BorderStyle.NotSet ) ]
        public System.Web.UI.WebControls.BorderStyle ButtonConnectorStyle 
        {
            get
            {
				object val = this.ViewState[ "ButtonConnectorStyle" ];
                return ( val == null ? System.Web.UI.WebControls.BorderStyle.NotSet : (System.Web.UI.WebControls.BorderStyle) val );
            }
            set
            {
                this.ViewState[ "ButtonConnectorStyle" ] = value;
            }
        }

		/// <summary>
		/// Indicates whether the Style component has any information to serialize.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool HasStyle 
		{ 
			get { return null != this.style; }
		}

		#endregion

		#region Public Functions

		/// <summary>
		/// Resets the object.
		/// </summary>
		public override void Reset()
		{
			// Clear the style.
			//
			this.style = null;

			base.Reset();
		}

		/// <summary>
		/// Copies all the properties from the passed in SpecialBoxBase.
		/// </summary>
        /// <param name="passin">The object to copy from</param>
        public virtual SpecialBoxBase CopyFrom( SpecialBoxBase passin )
		{
			if (passin == this) return this;

			if (this.HasStyle) ((System.Web.UI.WebControls.Style)this.Style).Reset();
			if (passin.HasStyle) this.Style.CopyFrom(passin.Style);

			this.ButtonConnectorColor = passin.ButtonConnectorColor;
			this.ButtonConnectorStyle = passin.ButtonConnectorStyle;

			return this;
		}

		#endregion

		#region Miscellaneous

		/// <summary>
		/// Implementation of this method loads the object's state from ViewState.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable( false )]
		public override void LoadViewState(object savedState)
		{
			object[] myState = null;
			object suppliedState = null;

			if (savedState == null) return;

			myState = (object[])savedState;

			if (myState.Length != 2)			
				throw new ArgumentException(SR.GetString("LE_InvalidViewstate"));
			
			suppliedState = myState[0];

			if ( suppliedState != null ) base.LoadViewState( suppliedState );

			if ( myState[1] != null ) ( (System.Web.UI.IStateManager)this.Style ).LoadViewState( myState[1] );
		}

		/// <summary>
		/// Implementation of this method saves the state to ViewState.
		/// </summary>
		[Browsable( false )]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public override object SaveViewState()
		{		
			object baseState = null;			
			object styleState = null;
 
			baseState = base.SaveViewState();

			if ( this.HasStyle ) styleState = ( (System.Web.UI.IStateManager)this.Style ).SaveViewState();

			if ( baseState != null || styleState != null )
			{
				object[] myState = new object[2];
				myState[0] = baseState;
				myState[1] = styleState;
				return myState;
			}
			
			return null;
		}

		#endregion
	}
}

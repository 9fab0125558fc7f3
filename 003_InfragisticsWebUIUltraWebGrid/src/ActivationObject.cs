using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.UltraWebGrid
{
    /// <summary>
    /// Class for describing activation behavior.
    /// </summary>
    public class ActivationObject : Infragistics.WebUI.Shared.WebComponentBase
	{
        // The BorderDetails class is used to have the styles for each of the four
        // borders individually.
        //
        private Infragistics.WebUI.Shared.BorderDetails borderDetails = null;

        #region Private Variables

		private GridItemStyle styleTB = null;
		private GridItemStyle styleL = null;
		private GridItemStyle styleR = null;

        private UltraGridLayout lo = null;

        #endregion //Private Variables

        #region Constuctor
        
		/// <summary>
		/// Constructor
		/// </summary>
		public ActivationObject()
		{
		}

		#endregion // Constructor

        /// <summary>
        /// Specifies whether cells can be activated or not.
        /// </summary>
        [ DefaultValue( true ), LocalizedDescription("LD_ActivationObject_P_AllowActivation")]
        [ NotifyParentProperty( true ) ]
        public bool AllowActivation {
			get {
				object val = this.ViewState["AllowActivation"];
				return ( val != null ) ? (bool) val : true;
			}

			set {
				this.ViewState["AllowActivation"] = value;
			}
		}

		/// <summary>
		/// Allows you to set a BorderStyle to all activation borders.
		/// </summary>
		[DefaultValue(System.Web.UI.WebControls.BorderStyle.NotSet), LocalizedDescription("LD_ActivationObject_P_BorderStyle")]
        [ NotifyParentProperty( true ) ]
        public System.Web.UI.WebControls.BorderStyle BorderStyle
		{
			get
			{
				object val = this.ViewState[ "BorderStyle" ];
				return (System.Web.UI.WebControls.BorderStyle)( val == null ? System.Web.UI.WebControls.BorderStyle.NotSet : val );
			}
			set
			{
				this.ViewState[ "BorderStyle" ] = value;
			}
		}

		/// <summary>
		/// Specifies the border color of the activation.
		/// </summary>
		[ LocalizedDescription("LD_ActivationObject_P_BorderColor") ]
        [ NotifyParentProperty( true ) ]
        [ DefaultValue( typeof( System.Drawing.Color ), "Empty" )]
        public System.Drawing.Color BorderColor 
		{
			get
			{
				object val = this.ViewState[ "BorderColor" ];
				return (System.Drawing.Color)( val == null ? System.Drawing.Color.Empty : val );
			}
			set
			{
				this.ViewState[ "BorderColor" ] = value;
			}

		}

		/// <summary>
		/// Specifies the width of the activation border (all sides) in pixels. 
		/// </summary>
		[ LocalizedDescription("LD_ActivationObject_P_BorderWidth") ]
        [ DefaultValue( typeof( System.Web.UI.WebControls.Unit ), "Empty" ) ]
        [ NotifyParentProperty( true ) ]
        public System.Web.UI.WebControls.Unit BorderWidth
		{
			get
			{
				object val = this.ViewState[ "BorderWidth" ];
				return (System.Web.UI.WebControls.Unit)( val == null ? System.Web.UI.WebControls.Unit.Empty : val );
			}
			set
			{
				this.ViewState[ "BorderWidth" ] = value;
			}

		}

        // Activation borders can be set on individual sides
        // (left, right, top, bottom) separately.
        // The BorderDetails class is used to have the styles for each of the four
        // borders individually.
        //
        /// <summary>
        /// Specifies the border details (sides) individually that comprise the activation border.
        /// </summary>
        [ NotifyParentProperty( true ) ]
        [ PersistenceMode(PersistenceMode.InnerProperty) ]
        [ LocalizedDescription("LD_ActivationObject_P_BorderDetails") ]
        public Infragistics.WebUI.Shared.BorderDetails BorderDetails
        {
            get
            {
                if ( null == this.borderDetails )
                {
                    this.borderDetails = new Infragistics.WebUI.Shared.BorderDetails( );
                    
                    if ( ( (System.Web.UI.IStateManager)this ).IsTrackingViewState ) 
						( (System.Web.UI.IStateManager)this.borderDetails ).TrackViewState( ); 
                }

                return this.borderDetails;
            }
            set
            {
                this.borderDetails = value;
            }
        }

        /// <summary>
        /// Indicates whether the BorderDetails component has any information to serialize.
        /// </summary>
        [ Browsable( false ) ]
        [ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
        public bool HasBorderDetails 
        { 
            get { return null != this.borderDetails; }
        }

		/// <summary>
		/// ToString Function.
		/// </summary>
		/// <returns>
		/// string.Empty
		/// </returns>
		public override string ToString()
		{
			return string.Empty;
		}

		/// <summary>
		/// Resets the component and all of its properties to default values
		/// </summary>
		public override void Reset()
		{
			base.Reset( );
			this.AllowActivation = true;
			this.BorderStyle     = BorderStyle.Dotted;
			this.BorderColor = Color.Black;
			this.BorderWidth = new Unit( "1px" );
		}

		/// <summary>
		/// Copies properties from passin to this instance.
		/// </summary>
		/// <param name="passin">ActivationObject to copy from.</param>
		/// <returns></returns>
		public ActivationObject CopyFrom( ActivationObject passin )
		{
			if (passin == this) return this;

			this.AllowActivation = passin.AllowActivation;
			this.BorderStyle = passin.BorderStyle;
			this.BorderColor = passin.BorderColor;
			this.BorderWidth = passin.BorderWidth;

			return this;
		}

        /// <summary>
        /// Clones a new object of this and returns it.
        /// </summary>
        /// <returns>A new clone of this object</returns>
        public ActivationObject Clone()
        {
			ActivationObject ao = new ActivationObject();

			ao.CopyFrom( this );

			return ao;
        }

		#region InternalProperties

		/// <summary>
		/// Gets a GridItemStyle object with activation borders for 
		/// top/bottom elements of the activation border.
		/// </summary>
		internal GridItemStyle RenderStyleTB
		{
			get
			{
                if ( this.styleTB == null )
				{
					this.styleTB = new GridItemStyle( );

                    // Activation borders can be set on individual sides
                    // (left, right, top, bottom) separately.
                    // The BorderDetails class is used to have the styles for each of the four
                    // borders individually.
                    //
                    if ( this.HasBorderDetails && this.BorderDetails.StyleTop != System.Web.UI.WebControls.BorderStyle.NotSet )
                        this.styleTB.BorderDetails.StyleTop = this.BorderDetails.StyleTop;
                    else if ( System.Web.UI.WebControls.BorderStyle.NotSet != this.BorderStyle )
                        this.styleTB.BorderDetails.StyleTop = this.BorderStyle; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleTB.BorderDetails.StyleTop = BorderStyle.Solid;

                    if ( this.HasBorderDetails && this.BorderDetails.StyleBottom != System.Web.UI.WebControls.BorderStyle.NotSet )
                        this.styleTB.BorderDetails.StyleBottom = this.BorderDetails.StyleBottom;
                    else if ( System.Web.UI.WebControls.BorderStyle.NotSet != this.BorderStyle )
                        this.styleTB.BorderDetails.StyleBottom = this.BorderStyle; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
                        this.styleTB.BorderDetails.StyleBottom = BorderStyle.Solid;

                    if ( this.HasBorderDetails && System.Web.UI.WebControls.Unit.Empty != this.BorderDetails.WidthTop )
                        this.styleTB.BorderDetails.WidthTop = this.BorderDetails.WidthTop;
                    else if ( System.Web.UI.WebControls.Unit.Empty != this.BorderWidth )
                        this.styleTB.BorderDetails.WidthTop = this.BorderWidth; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
                        this.styleTB.BorderDetails.WidthTop = System.Web.UI.WebControls.Unit.Pixel( 1 );
                    
                    if ( this.HasBorderDetails && System.Web.UI.WebControls.Unit.Empty != this.BorderDetails.WidthBottom )
                        this.styleTB.BorderDetails.WidthBottom = this.BorderDetails.WidthBottom;
                    else if ( System.Web.UI.WebControls.Unit.Empty != this.BorderWidth )
                        this.styleTB.BorderDetails.WidthBottom = this.BorderWidth; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
                        this.styleTB.BorderDetails.WidthBottom = System.Web.UI.WebControls.Unit.Pixel( 1 );

                    if ( this.HasBorderDetails && ! this.BorderDetails.ColorTop.IsEmpty )
                        this.styleTB.BorderDetails.ColorTop = this.BorderDetails.ColorTop;
                    else if ( ! this.BorderColor.IsEmpty )
                        this.styleTB.BorderDetails.ColorTop = this.BorderColor; 
                    else if  ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleTB.BorderDetails.ColorTop = Color.Black;

                    if ( this.HasBorderDetails && ! this.BorderDetails.ColorBottom.IsEmpty )
                        this.styleTB.BorderDetails.ColorBottom = this.BorderDetails.ColorBottom;
                    else if ( !this.BorderColor.IsEmpty )
                        this.styleTB.BorderDetails.ColorBottom = this.BorderColor; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleTB.BorderDetails.ColorBottom = Color.Black;

                    this.styleTB.Role = GridStyleRole.ActiveBorderTopBottom;
				}

				return this.styleTB;
			}
		}

		/// <summary>
		/// Gets a GridItemStyle object with activation borders for 
		/// the left element of the activation border.
		/// </summary>
		internal GridItemStyle RenderStyleL
		{
			get
			{
                if ( this.styleL == null )
				{
					this.styleL = new GridItemStyle( );

                    // Activation borders can be set on individual sides
                    // (left, right, top, bottom) separately.
                    // The BorderDetails class is used to have the styles for each of the four
                    // borders individually.
                    //
                    if ( this.HasBorderDetails && System.Web.UI.WebControls.BorderStyle.NotSet != this.BorderDetails.StyleLeft )
                        this.styleL.BorderDetails.StyleLeft = this.BorderDetails.StyleLeft;
                    else if ( System.Web.UI.WebControls.BorderStyle.NotSet != this.BorderStyle )
                        this.styleL.BorderDetails.StyleLeft = this.BorderStyle; 
                    else if  ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleL.BorderDetails.StyleLeft = BorderStyle.Solid;

                    if ( this.HasBorderDetails && System.Web.UI.WebControls.Unit.Empty != this.BorderDetails.WidthLeft )
                        this.styleL.BorderDetails.WidthLeft = this.BorderDetails.WidthLeft;
                    else if ( System.Web.UI.WebControls.Unit.Empty != this.BorderWidth )
                        this.styleL.BorderDetails.WidthLeft = this.BorderWidth; 
                    else if  ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
                        this.styleL.BorderDetails.WidthLeft = System.Web.UI.WebControls.Unit.Pixel( 1 );

                    if ( this.HasBorderDetails && ! this.BorderDetails.ColorLeft.IsEmpty )
                        this.styleL.BorderDetails.ColorLeft     = this.BorderDetails.ColorLeft;
                    else if ( ! this.BorderColor.IsEmpty )
                        this.styleL.BorderDetails.ColorLeft     = this.BorderColor;
                    else if  ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleL.BorderDetails.ColorLeft     = Color.Black;

                    this.styleL.Role = GridStyleRole.ActiveBorderLeft;
				}

				return this.styleL;
			}
		}

		/// <summary>
		/// Gets a GridItemStyle object with activation borders for 
		/// the right element of the activation border.
		/// </summary>
		internal GridItemStyle RenderStyleR
		{
			get
			{
                if ( this.styleR == null )
				{
					this.styleR = new GridItemStyle( );

                    // Activation borders can be set on individual sides
                    // (left, right, top, bottom) separately.
                    // The BorderDetails class is used to have the styles for each of the four
                    // borders individually.
                    //
                    if ( this.HasBorderDetails && System.Web.UI.WebControls.BorderStyle.NotSet != this.BorderDetails.StyleRight )
                        this.styleR.BorderDetails.StyleRight = this.BorderDetails.StyleRight;
                    else if ( System.Web.UI.WebControls.BorderStyle.NotSet != this.BorderStyle )
                        this.styleR.BorderDetails.StyleRight = this.BorderStyle; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleR.BorderDetails.StyleRight   = BorderStyle.Solid;

                    if ( this.HasBorderDetails && System.Web.UI.WebControls.Unit.Empty != this.BorderDetails.WidthRight )
                        this.styleR.BorderDetails.WidthRight = this.BorderDetails.WidthRight;
                    else if ( System.Web.UI.WebControls.Unit.Empty != this.BorderWidth )
                        this.styleR.BorderDetails.WidthRight = this.BorderWidth; 
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
                        this.styleR.BorderDetails.WidthRight = System.Web.UI.WebControls.Unit.Pixel( 1 );

                    if ( this.HasBorderDetails && ! this.BorderDetails.ColorRight.IsEmpty )
                        this.styleR.BorderDetails.ColorRight     = this.BorderDetails.ColorRight;
                    else if ( ! this.BorderColor.IsEmpty )
                        this.styleR.BorderDetails.ColorRight     = this.BorderColor;
                    else if ( ! this.lo.Grid.WebAgent.EnableAppStylingResolved )
						this.styleR.BorderDetails.ColorRight     = Color.Black;

                    this.styleR.Role = GridStyleRole.ActiveBorderRight;
				}

				return this.styleR;						
			}
        }

        internal void setLayout(UltraGridLayout lo)
        {
            this.lo = lo;
        }

		#endregion //InternalProperties
		#region StateHandling

		/// <summary>
		/// Override of the TrackViewState method
		/// </summary>
        [ EditorBrowsable( EditorBrowsableState.Never ) ]
        [ Browsable( false ) ]
        public override void TrackViewState()
		{
			base.TrackViewState();

			if ( this.HasBorderDetails ) ( (System.Web.UI.IStateManager)this.BorderDetails ).TrackViewState( ); 
		}

		/// <summary>
		/// Implementation of this method loads the object's state from ViewState.
		/// </summary>
		/// <param name="savedState"></param>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
        [ Browsable( false ) ]
		public override void LoadViewState( object savedState )
		{
			object[] myState = null;
			object baseState = null;

			if ( savedState != null )
			{
				myState = (object[])savedState;

				if ( myState.Length != 2 )
				{
					throw new ArgumentException(SR.GetString("LE_InvalidViewstate"));
				}

				baseState = myState[ 0 ];
			}

			base.LoadViewState( baseState );

			if ( myState != null && null != myState[ 1 ] ) ( (System.Web.UI.IStateManager)this.BorderDetails ).LoadViewState( myState[ 1 ] );
		}

		/// <summary>
		/// Implementation of this method saves the state to ViewState.
		/// </summary>
		/// <returns></returns>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
        [ Browsable( false ) ]
		public override object SaveViewState()
		{
			object[] myState = null;
			
			object  baseState = null;
			object  borderDetailsState = null;

			baseState = base.SaveViewState();

			if ( this.HasBorderDetails ) borderDetailsState = ((System.Web.UI.IStateManager)this.BorderDetails).SaveViewState();

			if ( baseState != null || borderDetailsState != null )
			{
				myState = new object[2];  //0 & 1
				myState[0] = baseState;
				myState[1] = borderDetailsState;
			}

			return myState;
		}

		#endregion //StateHandling
	}
}

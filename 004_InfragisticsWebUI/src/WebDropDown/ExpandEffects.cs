namespace Infragistics.WebUI.WebDropDown
{
    using System;
	using System.ComponentModel;
	using System.Drawing;
    using System.Web;
	using System.Web.UI;
	using Infragistics.WebUI.Design;

	/// <summary>
	/// Holds the settings of the visual effects used when the dropdown container is expanded.
	/// </summary>
	public class ExpandEffects : IStateManager
	{
        private StateBag _viewState;
		private bool _isTrackingViewState;

		private const int DefaultDuration = 300;
		private const int DefaultOpacity = -1;

        public ExpandEffects()
        {
        }

		/// <summary>
        /// Gets or sets the type of effect used to expand content (used for dropdowns and snap menus).
        /// </summary>
        [LocalizedDescription( "LD_ExpandEffects_Type" )]
		[DefaultValue( ExpandEffectType.NotSet )]
		[NotifyParentProperty( true )]
        public ExpandEffectType Type
        {
            get
            {
                object tmp = ViewState["Type"];
                return ( tmp != null ? (ExpandEffectType)tmp : ExpandEffectType.NotSet );
            }

            set
            {
                ViewState["Type"] = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the time in milliseconds for which to show the effect.
        /// </summary>
        [LocalizedDescription( "LD_ExpandEffects_Duration" )]
		[DefaultValue( DefaultDuration )]
        [NotifyParentProperty(true)]
		public int Duration
        {
            get
            {
                object o = ViewState[ "Duration" ];
                return ( o is int ) ? (int)o : ExpandEffects.DefaultDuration;
            }
            set
            {
                ViewState[ "Duration" ] = value;
            }
        }

        /// <summary>
        /// Indicates how translucent to make the dropdown container (0 to 100).
        /// </summary>
        [LocalizedDescription( "LD_ExpandEffects_Opacity" )]
        [NotifyParentProperty(true)]
		[DefaultValue( ExpandEffects.DefaultOpacity )]
		public int Opacity
        {
            get
            {
                object o = ViewState[ "Opacity" ];
                return ( o is int ) ? (int)o : ExpandEffects.DefaultOpacity;
            }
            set
            {
                ViewState[ "Opacity" ] = value;
            }
        }

        /// <summary>
        /// The color of the dropdown container's shadow.
        /// </summary>
        [LocalizedDescription( "LD_ExpandEffects_ShadowColor" )]
		[DefaultValue( typeof(Color), "LightGray" )]
        [NotifyParentProperty(true)]
		public Color ShadowColor
        {
            get
            {
                object tmp = ViewState[ "ShadowColor" ];
                return tmp != null ? (Color)tmp : Color.LightGray;
            }
            set
            {
                ViewState[ "ShadowColor" ] = value;
            }
        }

        /// <summary>
        /// The width in pixels of the dropdown container's shadow.
        /// </summary>
        [LocalizedDescription( "LD_ExpandEffects_ShadowWidth" )]
		[DefaultValue( 0 )]
		[NotifyParentProperty(true)]
		public int ShadowWidth
        {
            get
            {
                object o = ViewState[ "ShadowWidth" ];
                return ( o is int ) ? (int)o : 0;
            }
            set
            {
                ViewState[ "ShadowWidth" ] = value;
            }
        }

		/// <summary>
		/// Converts a ExpandEffects attribute to a string representation including, for each nonempty
		/// property, its name and value.
		/// </summary>
		/// <returns>A string representation of the object's properties.</returns>
		public override string ToString()
		{
			string effectString = string.Empty;

			// Shadow Effects
            //
			int shadowWidth = this.ShadowWidth;
			if (shadowWidth > 0)
			{
				effectString = "Shadow: " + shadowWidth + "px";
			}

			// Filter (Expand Effects)
            //
			ExpandEffectType filterType = this.Type;
			if (filterType != ExpandEffectType.NotSet)
			{
				if (effectString.Length > 0)
				{
					effectString += ", ";
				}
				effectString += "Effect: " + filterType.ToString();
			}

			if (effectString.Length == 0 && this.HasData())
			{
                try
                {
                    effectString = SR.GetString("ToString_HasData");
                }
                catch(System.Resources.MissingManifestResourceException){}
			}

			return effectString; 
	
		}

		internal bool HasData()
		{
			return (Duration != ExpandEffects.DefaultDuration ||
                Opacity != ExpandEffects.DefaultOpacity ||
                !ShadowColor.Equals(Color.LightGray) ||
                ShadowWidth > 0 ||
                Type != ExpandEffectType.NotSet);
		}



		/// <summary>
		/// Resets the ExpandEffects to its default values.
		/// </summary>
		public void Reset()
		{
			if (_viewState != null)
				_viewState.Clear();
		}

		#region ViewState related members and methods

		/// <summary>
		/// Gets the state bag that holds the values of the properties.
		/// </summary>
		[Browsable( false ), DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden )]
		protected StateBag ViewState
		{
			get
			{
				if (_viewState == null)
				{
                    _viewState = new StateBag(false);
					if (_isTrackingViewState)
					{
						((IStateManager)_viewState).TrackViewState();
					}
				}
				return _viewState;
			}
		}

		bool IStateManager.IsTrackingViewState
		{
			get
			{
				return _isTrackingViewState;
			}
		}

		void IStateManager.LoadViewState( object state )
		{
			if (state != null)
				((IStateManager)ViewState).LoadViewState( state );
		}

		object IStateManager.SaveViewState()
		{
			if (_viewState != null)
				return ((IStateManager)_viewState).SaveViewState();
			return null;
		}

		void IStateManager.TrackViewState()
		{
			this._isTrackingViewState = true;
			if (_viewState != null)
				((IStateManager)_viewState).TrackViewState();
		}

		#endregion
	}
}

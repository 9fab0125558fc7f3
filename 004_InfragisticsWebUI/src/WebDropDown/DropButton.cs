/*
 * Holds the settings of a drop-down button: alternate text and four image URLs kept in a lazily
 * created StateBag, plus two lazily created Style objects for the normal and hover looks. Its
 * IStateManager members save these three parts as a three-slot array (bag, style, hover style) and
 * restore them from the same slots. Once tracking starts, it is passed to every part that already
 * exists, and the getters pass it to parts created later. HasData drives both ToString and the
 * decision to report content, and the style reset methods notify the owner's designer through
 * UpdateDesigner.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing.Design;
using System.Text;
using System.Resources;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Security.Permissions;
using Infragistics.WebUI.Shared;
using Infragistics.WebUI.Design;
using Style = Infragistics.WebUI.Shared.Style;

namespace Infragistics.WebUI.WebDropDown
{
    /// <summary>
    /// The DropButton class contains information specific to the drop-down button of the <see cref="WebDropDown"/> object. 
    /// </summary>
    public class DropButton : IStateManager
    {
        internal const string Image1Name = "igsch_xpblueup.gif";
        internal const string Image2Name = "igsch_xpbluedn.gif";

        internal const string DefImageUp = "";
        internal const string DefImageDown = "";
        internal const string DefImageHover = "";
        internal const string DefImageDisabled = "";

        private Style style;
        private Style hoverStyle;
        /// <summary>
        /// Passed to Style.UpdateDesigner together with the name "DropButton"; nothing in this
        /// class assigns it.
        /// </summary>
        internal object owner;
        private bool isTrackingViewState;
        private StateBag viewState;

        /// <summary>
        /// Initializes a new instance of the DropButton class.
        /// </summary>
        public DropButton() { }

        /// <summary>
        ///	Specifies the alternate text that will appear if images for the drop-down button are displaying but not loading. 
        /// </summary>
        [NotifyParentProperty(true)]
        [LocalizedDescription("LD_DropButton_P_AlternateText")]
        [DefaultValue("")]
        public string AlternateText
        {
            get
            {
                // Reading any of these properties goes through the ViewState getter, which creates
                // the bag if it does not exist yet.
                object oB = ViewState["alt"];

                // Any missing key or non-string stored value reads back as an empty string, so
                // callers never get null.
                return oB is string? (string)oB: string.Empty;
            }

            // Once tracking has started, the StateBag marks the written entry dirty, so it is
            // included in the next SaveViewState.
            set { ViewState["alt"] = value; }
        }


        /// <summary>
		///	Specifies the URL of the custom image for the down button.
		/// </summary>
        [NotifyParentProperty(true)]
        [UrlProperty()]
        [Editor(typeof(FilePathUIEditor), typeof(UITypeEditor))]
        [LocalizedCategory("LC_Images")]
        [LocalizedDescription("LD_DropButton_P_ImageUrl1")]
        [DefaultValue("")]

		public string ImageUrl1
		{
			get	
			{
                object oB = ViewState["ImageUrl1"];

                return oB is string? (string)oB: "";
			}

			set	{ ViewState["ImageUrl1"] = value; }
		}


		/// <summary>
		///	Specifies the URL of the custom image for the up button.
		/// </summary>
        [NotifyParentProperty(true)]
        [Editor(typeof(FilePathUIEditor), typeof(UITypeEditor))]
        [LocalizedCategory("LC_Images")]
        [LocalizedDescription("LD_DropButton_P_ImageUrl2")]
        [DefaultValue("")]
        [UrlProperty()]
		public string ImageUrl2
		{
			get	
			{
                object oB = ViewState["ImageUrl2"];

                return oB is string? (string)oB: "";
			}

			set	{ ViewState["ImageUrl2"] = value; }
		}

		/// <summary>
		///	Specifies the URL of the custom image for the hover state of the drop button. 
		/// </summary>
        [NotifyParentProperty(true)]
        [Editor(typeof(FilePathUIEditor), typeof(UITypeEditor))]
        [LocalizedCategory("LC_Images")]
        [LocalizedDescription("LD_DropButton_P_ImageUrlHover")]
        [DefaultValue("")]
        [UrlProperty()]
        public string ImageUrlHover
        {
            get
            {
                object oB = ViewState["ImageUrlHover"];

                return oB is string ? (string)oB : "";
            }

            set { ViewState["ImageUrlHover"] = value; }
        }

        /// <summary>
		///	Specifies the URL of the custom image for the down button when it is disabled.
		/// </summary>
        [NotifyParentProperty(true)]
        [Editor(typeof(FilePathUIEditor), typeof(UITypeEditor))]
        [LocalizedCategory("LC_Images")]
        [LocalizedDescription("LD_DropButton_P_ImageUrlDisabled")]
        [DefaultValue("")]
        [UrlProperty()]
		public string ImageUrlDisabled
		{
			get	
			{
                object oB = ViewState["ImageUrlDisabled"];

                return oB is string? (string)oB: "";
			}

			set	{ ViewState["ImageUrlDisabled"] = value; }
		}


        /// <summary>
        /// The style used for the drop-down button when it is not hovered over.
        /// </summary>
        [NotifyParentProperty(true)]
        [LocalizedDescription("LD_DropButton_P_Style")]
        [TypeConverter(typeof(ExpandableObjectConverter))]
        [Editor("Infragistics.WebUI.Design.StyleEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb", typeof(UITypeEditor))]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [PersistenceMode(PersistenceMode.InnerProperty)]
        public Style Style
        {
            get
            {
                // Created on first read. If tracking has already begun, the new style is told to
                // track at once so that edits made after creation are saved with the view state.
                if (style == null)
                {
					style = new Infragistics.WebUI.Shared.Style();

                    if (IsTrackingViewState)
                        ((IStateManager)style).TrackViewState();
                }

                return style;
            }

            set
            {
                // Null is accepted here; the next read of Style then creates a fresh instance.
                style = value;
                if (IsTrackingViewState && style != null)
                    ((IStateManager)style).TrackViewState();
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        protected bool ShouldSerializeStyle()
        {
            // Reads the field rather than the property, so checking for serialization never
            // creates a Style just to find it empty.
            return Infragistics.WebUI.Shared.Style.HasData(style);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetStyle()
        {
            // Does nothing when the style was never created; otherwise it clears the style and
            // asks the owner's designer to refresh.
            if (style != null)
            {
                style.Reset();
                UpdateDesigner();
            }
        }


        /// <summary>
        /// The style used for the drop-down button when it is hovered over.
        /// </summary>
        [TypeConverter(typeof(ExpandableObjectConverter))]
        [Editor("Infragistics.WebUI.Design.StyleEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb", typeof(UITypeEditor))]
        [PersistenceMode(PersistenceMode.InnerProperty)]
        [NotifyParentProperty(true)]
        [DefaultValue(null)]
        [LocalizedDescription("LD_DropButton_P_HoverStyle")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public Style HoverStyle
        {
            get
            {
                if (hoverStyle == null)
                {
					hoverStyle = new Infragistics.WebUI.Shared.Style();

                    if (this.IsTrackingViewState)
                        ((IStateManager)hoverStyle).TrackViewState();
                }

                return hoverStyle;
            }

            set
            {
                hoverStyle = value;
                if (IsTrackingViewState && hoverStyle != null)
                    ((IStateManager)hoverStyle).TrackViewState();
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        protected bool ShouldSerializeHoverStyle()
        {
            return Infragistics.WebUI.Shared.Style.HasData(hoverStyle);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetHoverStyle()
        {
            if (hoverStyle != null)
            {
                hoverStyle.Reset();
                UpdateDesigner();
            }
        }

        public override string ToString()
        {
            string result = string.Empty;

            // The result is an empty string when HasData is false, and also when the resource
            // string cannot be found.
            if (this.HasData())
            {
                try
                {
                    result = SR.GetString("ToString_HasData");
                }
                catch (MissingManifestResourceException)
                {
                }
            }

            return result;
        }

        internal bool HasData()
        {
            // Both sides are lower-cased with the invariant culture, so a URL that differs from
            // the default only in letter case does not count as data. Only ImageUrl1, ImageUrl2
            // and the two styles are checked here; AlternateText, ImageUrlHover and
            // ImageUrlDisabled are not.
            return !this.ImageUrl1.ToLower(CultureInfo.InvariantCulture).Equals(DefImageUp.ToLower(CultureInfo.InvariantCulture)) ||
                !this.ImageUrl2.ToLower(CultureInfo.InvariantCulture).Equals(DefImageDown.ToLower(CultureInfo.InvariantCulture)) ||
                Infragistics.WebUI.Shared.Style.HasData(style) ||
                Infragistics.WebUI.Shared.Style.HasData(hoverStyle);
        }

        /// <summary>
        /// Clears the style properties and the image urls for the DropButton.
        /// </summary>
        public void Reset()
        {
            // The style instances are kept and only cleared, and unlike ResetStyle this method
            // does not call UpdateDesigner.
            if (viewState != null)
                viewState.Clear();

            if (style != null)
                style.Reset();

            if (hoverStyle != null)
                hoverStyle.Reset();
        }

        internal void UpdateDesigner()
        {
            Infragistics.WebUI.Shared.Style.UpdateDesigner(owner, "DropButton");
        }


        #region IStateManager Members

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

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        protected StateBag ViewState
        {
            get
            {
                if (viewState == null)
                {
                    // The false argument makes key lookup case-sensitive, so "alt" and "Alt" would
                    // be separate entries.
                    viewState = new StateBag(false);
                    if (IsTrackingViewState)
                        ((IStateManager)viewState).TrackViewState();
                }

                return viewState;
            }
        }

        /// <summary>
        /// Sets the dirty bit of all the properties that are persisted in viewstate to true.
        /// </summary>
        internal void SetDirty()
        {
            // Marking every key dirty makes the next SaveViewState write the whole bag, including
            // values set before tracking began. It reads the field, so a bag that was never
            // created stays uncreated.
            if (this.viewState != null)
            {
                ICollection keyset = this.viewState.Keys;
                foreach (string key in keyset)
                    this.viewState.SetItemDirty(key, true);
            }
        }

        bool IStateManager.IsTrackingViewState
        {
            get { return this.isTrackingViewState; }
        }

        void IStateManager.LoadViewState(object savedState)
        {
            object[] arrObjects = null;

            if (savedState != null)
            {
                // savedState must be the three-slot array produced by SaveViewState; any other
                // shape throws a cast or index exception. Slot 0 holds the bag, slot 1 Style and
                // slot 2 HoverStyle.
                arrObjects = (object[])savedState;

                // This uses the properties rather than the fields, so a part that has saved state
                // but no instance yet is created before its state is loaded.
                if (arrObjects[0] != null)
                    ((IStateManager)ViewState).LoadViewState(arrObjects[0]);
                if (arrObjects[1] != null)
                    ((IStateManager)Style).LoadViewState(arrObjects[1]);

                if (arrObjects[2] != null)
                    ((IStateManager)this.HoverStyle).LoadViewState(arrObjects[2]);
            }
        }

        object IStateManager.SaveViewState()
        {
            // This always returns three slots, even when nothing has been set, and slots for parts
            // never created stay null, which LoadViewState skips. For example, when only the hover
            // style exists, the result is {null, null, hoverState}.
            object[] arrObjects = new object[3];

            if (this.viewState != null)
                arrObjects[0] = ((IStateManager)viewState).SaveViewState();
            if (this.style != null)
                arrObjects[1] = ((IStateManager)Style).SaveViewState();
            if (this.hoverStyle != null)
                arrObjects[2] = ((IStateManager)HoverStyle).SaveViewState();

            return arrObjects;
        }

        void IStateManager.TrackViewState()
        {
            // The flag is set first so that the lazy getters start tracking on parts created after
            // this call; parts that already exist are told to track right here.
            this.isTrackingViewState = true;

            if (this.viewState != null)
                ((IStateManager)this.viewState).TrackViewState();

            if (this.style != null)
                ((IStateManager)this.Style).TrackViewState();
            if (this.hoverStyle != null)
                ((IStateManager)this.HoverStyle).TrackViewState();
        }
        #endregion
    }
}

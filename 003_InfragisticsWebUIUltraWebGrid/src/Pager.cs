/*
 * Holds a web grid's paging settings and turns them into pager HTML. Scalar settings live in the
 * ViewState bag, and each getter falls back to a default when its key is missing. The pager style,
 * combo style, merged style cache, custom labels and layout are plain fields; SaveViewState,
 * LoadViewState and TrackViewState carry the style and labels alongside the base state.
 * RenderPager writes the table row and cell, then delegates to RenderPagerLabels, which builds the
 * body for the chosen mode and fills the bracketed tokens in Pattern. RenderPagerDnLvl does the
 * same for the down-level renderer using postback links. RenderPrev, RenderNext and RenderLink
 * read the layout field, so a layout must be assigned before they run.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Security.Permissions;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Infragistics.WebUI.Shared;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>
	/// The web grid pager class.
	/// </summary>
	public class Pager : Infragistics.WebUI.Shared.WebComponentBase 
	{
		/// <summary>
		/// Initializes a new instance of the Pager class.
		/// </summary>
		public  Pager( )
		{
			// The resource text is stored only when it differs from the built-in constant. When
			// the two are equal nothing is written, so view state stays empty and the getter's
			// fallback to the constant still returns the same text.
			String sNextText = SR.GetString("IV_Pager_P_Next");
			if (sNextText != nextText)
			{
				this.NextText = sNextText;
			}
			String sPrevText = SR.GetString("IV_Pager_P_Prev");
			if (sPrevText != prevText)
			{
				this.PrevText = sPrevText;
			}
		}
		
		#region Style

		/// <summary>
		/// Returns the Styles to format the Pager.
		/// </summary>
		[LocalizedDescriptionAttribute("LD_Pager_P_Style"), 
		Browsable( false ), 
		EditorBrowsable(EditorBrowsableState.Never)]
		public virtual GridItemStyle Style
		{
			get
			{
				// The style is created on first read, so HasStyle stays false until someone
				// touches Style. If the layout is already known, the new style is pre-registered
				// for app styling in the PagerArea role with 75. While lo is null no registration
				// happens here; the Lo setter registers the style later if it has content by then.
				if ( this.pagerStyle == null )
				{
					this.pagerStyle = new GridItemStyle( this.IsTrackingViewState );
					
					// prepare the application styling
					if ( lo != null )
						lo.AppStylingParticipant.PreRegisterStyle( this.pagerStyle,
							null,
							GridStyleRole.PagerArea,
							75 );

				}
				// Every later read returns the same instance, which PagerStyle, HasStyle, the
				// renderers and the state methods all share.
				return this.pagerStyle;
			}
		}

		/// <summary>
		/// Returns the Styles to format the Pager.
		/// </summary>
		[
		LocalizedDescriptionAttribute("LD_Pager_P_Style"), 
		NotifyParentProperty( true ), 
		DesignerSerializationVisibility( DesignerSerializationVisibility.Content ), 
		PersistenceMode( PersistenceMode.InnerProperty ),
		Editor("Infragistics.WebUI.Design.StyleEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb",typeof(UITypeEditor))
		]
		public virtual GridItemStyle PagerStyle
		{
			get
			{
				// PagerStyle is the designer-persisted alias of Style. Both return the same lazily
				// created instance, so reading either one creates it.
				return this.Style;
			}
		}
		
		#endregion //Style
		
		#region ComboStyle
		/// <summary>
		/// Returns the Style that should be applied to the combo in the Pager (if StyleMode is ComboBox).
		/// </summary>
		[
		LocalizedDescriptionAttribute("LD_Pager_P_ComboStyle"), 
		NotifyParentProperty(true), 
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		PersistenceMode(PersistenceMode.InnerProperty),
		Editor("Infragistics.WebUI.Design.StyleEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb" , typeof(UITypeEditor))
		]
		public virtual GridItemStyle ComboStyle
		{
			get
			{
				// Built lazily in the same way as Style, but pre-registered in the DropDown role
				// with 350. RenderPagerLabels uses it for the select element only when it has
				// content.
				if (this.pagerComboStyle == null)
				{
					this.pagerComboStyle = new GridItemStyle(this.IsTrackingViewState);
									
					// prepare the application styling
					if ( lo != null )
						lo.AppStylingParticipant.PreRegisterStyle( this.pagerComboStyle,
							null,
							GridStyleRole.DropDown,
							350 );
				}
				return this.pagerComboStyle;
			}
		}
		
		/// <summary>
		/// Returns True if a the property 'ComboStyle' has been set.  Read-only.
		/// </summary>
		[Browsable(false),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden )]
		public virtual bool HasComboStyle
		{
			// Reading ComboStyle creates an empty style, so a null check alone is not enough. A
			// style that was only read, never filled, still reports false here.
			get { return this.pagerComboStyle != null && !this.pagerComboStyle.IsEmpty(); }
		}
		
		#endregion //HasComboStyle

		#region PagerStyleMerged

		/// <summary>
		/// Returns Merged PagerStyle
		/// </summary>
		[ Browsable( false ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
		internal GridItemStyle PagerStyleMerged
		{
			get
			{
				// Built once and then cached. It starts empty, copies Style only when that has
				// content, and, when the layout asks for merging, takes the listed inheritable
				// properties from the layout's frame style. The getter never rebuilds the cache,
				// so later edits to Style or FrameStyle show up only after the setter assigns
				// null. It reads lo.MergeStyles, so lo must be set before the first read.
				if ( this.pagerStyleMerged == null )
				{
					this.pagerStyleMerged = new GridItemStyle();

					// Testing HasStyle rather than reading Style keeps this getter from creating
					// an empty pager style as a side effect.
					if ( this.HasStyle )
						this.pagerStyleMerged.CopyFrom( this.Style );

					if ( lo.MergeStyles )
						this.pagerStyleMerged.MergeWith( lo.FrameStyle, "background;font;color;cursor;text-align;vertical-align;white-space;text-overflow" );
				}
				return this.pagerStyleMerged; 
			}
			set { this.pagerStyleMerged = value; }
		}
		#endregion //PagerStyleMerged

		#region PageSize

		/// <summary>
		/// Returns or sets a value that specifies the number of rows displayed per page.
		/// </summary>
		[LocalizedDescriptionAttribute("LD_Pager_P_PageSize"), 
		NotifyParentProperty( true ),
		DefaultValue(8)]
		public virtual int PageSize
		{
			get
			{
				// Falls back to 8 when unset, which matches DefaultValue, so the designer leaves
				// the default out. The setter accepts any value. PageOfRow divides by it as an
				// integer, and HasEnoughRowsToShowPager divides by it as a double.
				object o = this.ViewState[ "PageSize" ];
				if (null != o)
					return (int) o;
				else
					return 8;
			}
			set
			{
				this.ViewState[ "PageSize" ] = value;
			}
		}
		
		#endregion //PageSize

		#region HasStyle

		/// <summary>
		/// Returns True if the Styles has been set.  ReadOnly.
		/// </summary>
		[ Browsable( false ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
		public virtual bool HasStyle
		{
			get 
			{
				return ( ( null != this.pagerStyle ) && ( !this.pagerStyle.IsEmpty() ) );
			}
		}

		#endregion //HasStyle
		
		#region CurrentPageIndex

		/// <summary>
		/// Specify the current displayed page.
		/// </summary>
		[
		LocalizedDescriptionAttribute("LD_Pager_P_CurrentPageIndex"), 
		NotifyParentProperty( true ),
		DefaultValue(1), 
		Browsable(false),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) 
		]
		public virtual int CurrentPageIndex
		{
			get
			{
				// Page numbers are 1-based throughout: the default is 1, and the render loops,
				// RenderPrev and RenderLink all treat 1 as the first page.
				Object o = this.ViewState[ "CurrentPageIndex" ];
				if ( o != null )
					return (int)o;
				else
					return 1;
			}
			set
			{
				this.ViewState[ "CurrentPageIndex" ] = value;
			}
		}
		#endregion //CurrentPageIndex

		#region PageCount

		/// <summary>
		/// Returns the total number of pages.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_PageCount" ),
		NotifyParentProperty( true ), 
		DefaultValue( 1 ),
		Browsable( false ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
		public virtual int PageCount
		{
			get
			{
				// Stored, not computed from rows. The numeric, combo and quick-page renderers use
				// it as the upper bound, and RenderNext and RenderLink treat it as the last page.
				object o = this.ViewState[ "PageCount" ];
				if ( o != null )
					return (int) o;
				else
					return 1;
			}
			set
			{
				this.ViewState[ "PageCount" ] = value;
			}
		}
		#endregion //PageCount

		#region AllowCustomPaging
		/// <summary>
		/// Returns true if the user wants custom paging, else false.
		/// </summary>
		[LocalizedDescriptionAttribute("LD_Pager_P_AllowCustomPaging"), 
		NotifyParentProperty( true ),
		DefaultValue(false)]
		public virtual bool AllowCustomPaging
		{
			get
			{
				object o = this.ViewState[ "AllowCustomPaging" ];
				// A missing entry reads as false. PageOfRow checks this flag to decide whether a
				// row index is absolute or offset from the current page.
				return ( o != null && (bool)o) ? true : false;
			}
			set
			{
				this.ViewState[ "AllowCustomPaging" ] = value ;
			}
		}
		#endregion //AllowCustomPaging
		
		#region AllowPaging

		/// <summary>
		/// Returns True if the paging behavior is set WebGrid.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_AllowPaging" ),
		NotifyParentProperty( true ),
		DefaultValue( false ) ]
		public virtual bool AllowPaging
		{
			get
			{
				object o = this.ViewState[ "AllowPaging" ];
				// HasEnoughRowsToShowPager returns false whenever this is false, whatever the row
				// count.
				return (o != null && (bool)o) ? true : false;
			}
			set
			{
				this.ViewState[ "AllowPaging" ] = value;
			}
		}
		#endregion //AllowPaging

		#region StyleMode
		/// <summary>
		/// Returns or sets how pagination is rendered.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_StyleMode" ),
		DefaultValue( PagerStyleMode.Numeric ), 
		NotifyParentProperty( true ) ]
		public virtual PagerStyleMode StyleMode
		{
			get
			{
				// Chooses which branch of RenderPagerLabels and RenderPagerDnLvl builds the text
				// that replaces the [default] token. A value matching no branch leaves that text
				// empty.
				object o = this.ViewState[ "StyleMode" ];
				if ( o != null )
					return (PagerStyleMode) o;
				else
					return PagerStyleMode.Numeric;
			}
			set
			{
				this.ViewState[ "StyleMode" ] = value;
			}
		}
		#endregion //StyleMode

		#region PagerAppearance

		/// <summary>
		/// Indicates which appearances of pagers should be displayed.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_PagerAppearance" ),
		DefaultValue( PagerAppearance.Bottom ),
		NotifyParentProperty( true ) ]
		public virtual PagerAppearance PagerAppearance
		{
			get
			{
				// RenderPager checks for Top or Both when it picks the cell height. Bottom is the
				// fallback when nothing is stored.
				object o = this.ViewState[ "PagerAppearance" ];
				if ( o != null )
					return (PagerAppearance) o;
				else
					return PagerAppearance.Bottom;
			}
			set
			{
				this.ViewState[ "PagerAppearance" ] = value;
			}
		}
		#endregion //PagerAppearance

		#region Alignment
		/// <summary>
		/// Returns or sets the alignment of the paging.
		/// </summary>
		[ 
		LocalizedDescriptionAttribute( "LD_Pager_P_Alignment" ),
		DefaultValue( PagerAlignment.Right ), 
		NotifyParentProperty( true ) ]
		public virtual PagerAlignment Alignment
		{
			get
			{
				object o = this.ViewState[ "Alignment" ];
				// The enum's name is written directly into the cell's align attribute by both
				// renderers, so the member names double as HTML alignment values.
				return (o != null) ? (PagerAlignment) o : PagerAlignment.Right;
			}
			set
			{
				this.ViewState[ "Alignment" ] = value;
			}
		}
		#endregion //Alignment

		#region PrevText
		/// <summary>
		/// Returns or sets the Text used as the previous block of text in the pagers. 
		/// </summary>
		[LocalizedDescriptionAttribute("LD_Pager_P_PrevText"), 
		NotifyParentProperty( true ),
		DefaultValue( prevText ),
		Localizable( true )]
		public virtual String PrevText
		{
			get
			{
				// Falls back to the English constant. The constructor may already have stored a
				// localized text, and CopyFromSerializable compares against the constant to decide
				// whether to copy.
				object o = this.ViewState[ "PrevText" ];
				if ( o != null )
					return (String) o;
				else
					return prevText;
			}
			set
			{
				this.ViewState[ "PrevText" ] = value;
			}
		}
		#endregion //PrevText

		#region NextText
		/// <summary>
		/// Returns or sets the Text used as the next block of text in the pagers. 
		/// </summary>
		[ DefaultValue( nextText ),
		NotifyParentProperty( true ), 
		LocalizedDescriptionAttribute("LD_Pager_P_NextText"),
		Localizable( true )]
		public virtual String NextText
		{
			get
			{
				object o = this.ViewState[ "NextText" ];
				if ( o != null )
					return (String) o;
				else
					return nextText;
			}
			set
			{
				this.ViewState[ "NextText" ] = value;
			}
		}
		#endregion //NextText

		#region CustomLabels
		/// <summary>
		/// Returns or sets a list of custom labels used for paging
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_CustomLabels" ),
		NotifyParentProperty( true ), 
		Browsable( false ),
		DefaultValue( null ),
		DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
		public virtual System.Collections.IEnumerable CustomLabels
		{
			get
			{
				// Held in a field, not in ViewState. SaveViewState persists it only when every
				// item is a string. When StyleMode is CustomLabels, each item's ToString supplies
				// one page's text.
				return this.customLabels;
			}
			set
			{
				this.customLabels = value;
			}
		}
		#endregion //CustomLabels

		#region Lo
		/// <summary>
		/// Returns or sets the layout object with which this pager is associated with.
		/// </summary>
		protected internal UltraGridLayout Lo
		{
			get
			{
				return this.lo;
			}
			set
			{
				// Registration runs only on the first assignment of a non-null layout while a
				// style already has content. That covers styles created before a layout existed,
				// which the lazy getters could not register. Here the style is passed as both
				// arguments, whereas the getters pass null as the second. Later assignments, and
				// null, just replace the field.
				if ( value != null && this.lo == null && (this.HasStyle || this.HasComboStyle) )
				{
					this.lo = value;
					// prepare the application styling
					if ( this.HasStyle )
						lo.AppStylingParticipant.PreRegisterStyle( this.pagerStyle,
							this.pagerStyle,
							GridStyleRole.PagerArea,
							75 );
				
					if ( this.HasComboStyle )
						lo.AppStylingParticipant.PreRegisterStyle( this.pagerComboStyle,
							this.pagerComboStyle,
							GridStyleRole.DropDown,
							350 );
				}
				else
				{
					// A layout that replaces an earlier one does not trigger registration again.
					this.lo = value;
				}
			}
		}
		#endregion //Lo

		#region ChangeLinksColor
		/// <summary>
		/// Returns or sets whether the links should be colored with the foreground color of the grid.
		/// </summary>
		[  LocalizedDescriptionAttribute( "LD_Pager_P_ChangeLinksColor" ),
		NotifyParentProperty( true ), 
		DefaultValue( false ) ]
		public virtual bool ChangeLinksColor
		{
			get
			{
				object o = this.ViewState[ "ChangeLinksColor" ];
				return (o != null && (bool)o) ? true : false;
			}
			set
			{
				this.ViewState[ "ChangeLinksColor" ] = value;
			}
		}
		#endregion //ChangeLinksColor

		#region QuickPages
		/// <summary>
		/// Returns or sets the amount of pages to show in 'QuickPages' mode.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_QuickPages" ), 
		NotifyParentProperty( true ),
		DefaultValue( 2 ) ]
		public virtual int QuickPages
		{
			get
			{
				object o = this.ViewState[ "QuickPages" ];
				// Sets how many page links appear on each side of the current page in QuickPages
				// mode. The default is 2.
				return (o != null) ? (int) o : 2;
			}
			set
			{
				// Zero and negative values are ignored without error, and the previous value stays
				// in place.
				if ( value > 0 )
					this.ViewState[ "QuickPages" ] = value;
			}
		}
		#endregion //QuickPages

		#region Pattern1
		/// <summary>
		/// Returns or sets the pattern used for rendering the Pager.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_Pattern1" ),
		DefaultValue( defaultPattern ), 
		NotifyParentProperty( true ) ]
		public virtual String Pattern
		{
			get
			{
				object o = this.ViewState[ "Pattern" ];
				// The default pattern is just the [default] token, so output is only the
				// mode-specific body. A null or empty pattern makes RenderPagerLabels return a
				// non-breaking space and RenderPagerDnLvl write an empty string.
				return ( o != null ) ? (String) o : defaultPattern;
			}
			set
			{
				this.ViewState[ "Pattern" ] = value;
			}
		}
		#endregion //Pattern

		#region MinimumPagesForDisplay

		/// <summary>
		/// Returns or sets the minimum number of pages provided by the data source allowed before the user interface to allow paging is displayed.
		/// </summary>
		[ LocalizedDescriptionAttribute( "LD_Pager_P_MinimumPagesForDisplay" ),
		DefaultValue( _minimumPagesForDisplay ),
		NotifyParentProperty( true ) ]
		public virtual int MinimumPagesForDisplay
		{
			get
			{
				// The default of 0 means any computed page count passes the comparison in
				// HasEnoughRowsToShowPager, so only AllowPaging decides visibility.
				object o = this.ViewState[ "MinimumPagesForDisplay" ];
				if (null == o)
					return _minimumPagesForDisplay;

				return (int)o;
			}
			set
			{
				this.ViewState[ "MinimumPagesForDisplay" ] = value;
			}
		}

		#endregion //MinimumPagesForDisplay

		/// <summary>
		/// Returns the default string for this object.  ( an empty string )
		/// </summary>
		/// <returns></returns>
		public override String ToString( )
		{
			// Returns an empty string rather than the type name.
			return "";
		}

		internal int PageOfRow(UltraGridRow row, bool internalManagement)
		{
			// Climbs to the top-level ancestor and takes that row's Index, so every child row
			// lands on the same page as its root row.
			int n = row.Index;
			while ( row.ParentRow != null )
			{
				row = row.ParentRow;
				n = row.Index;
			}

			// With internal management and no custom paging, the index is absolute: index 17 with
			// PageSize 8 gives 17/8+1 = 3. Otherwise the index is offset from the current page:
			// with CurrentPageIndex 4, index 17 gives 4+2 = 6.
			if (internalManagement && !this.AllowCustomPaging )
				return (n / this.PageSize) + 1;
			else
				return this.CurrentPageIndex + (n / this.PageSize);

		}

		#region Methods
		/// <summary>
		/// Overridden. Resets the entire Pager object.
		/// </summary>
		public override void Reset()
		{
			// resetting the ViewState of the WebComponentBase's impl.
			base.Reset();

			// Clearing pagerStyle makes HasStyle false, and Style builds a fresh instance on its
			// next read. pagerComboStyle, the merged cache and lo keep their values.
			this.pagerStyle = null;
			
			// clear the customLabels collection
			this.customLabels = null;
			
		}

		/// <summary>
		/// Copies state from another Pager object into this Pager object.
		/// </summary>
		/// <param name="passin"></param>
		/// <returns></returns>
		public virtual Pager CopyFrom( Pager passin )
		{
			// Copying onto itself would reset Style before reading it back, losing the data, so
			// the method returns at once.
			if ( passin == this )
				return this;

			this.AllowPaging = passin.AllowPaging;

			this.AllowCustomPaging = passin.AllowCustomPaging;

			this.CurrentPageIndex = passin.CurrentPageIndex;

			this.NextText = passin.NextText;

			this.PageCount = passin.PageCount;

			this.Alignment = passin.Alignment;

			this.PagerAppearance = passin.PagerAppearance;

			// The target style is reset first, so the result matches passin even when passin has
			// no style. Checking HasStyle on both sides avoids creating empty styles just to reset
			// or copy them.
			if ( this.HasStyle )
				this.Style.Reset();
			if ( passin.HasStyle )
				this.Style.CopyFrom( passin.Style );

			if ( this.HasComboStyle )
				this.ComboStyle.Reset();
			if ( passin.HasComboStyle )
				this.ComboStyle.CopyFrom( passin.ComboStyle );

			this.StyleMode = passin.StyleMode;

			this.PageSize = passin.PageSize;

			this.PrevText = passin.PrevText;

			// Only the reference is assigned, so both pagers share one label collection
			// afterwards.
			this.CustomLabels = passin.CustomLabels;

			this.ChangeLinksColor = passin.ChangeLinksColor;

			this.QuickPages = passin.QuickPages;

			this.Pattern = passin.Pattern;

			return this;
		}

		///<summary>
		/// Duplicates this object.
		///</summary>
		///<returns></returns>
		public virtual Pager Clone()
		{
			// The new pager runs the constructor, including its localized prev/next texts, before
			// CopyFrom overwrites them. lo is not copied, so the clone has no layout until one is
			// assigned.
			Pager pager = new Pager();
			pager.CopyFrom(this);
			return pager;
		}

		/// <summary>
		/// Copies the non-default state from another Pager object into this Pager object.
		/// </summary>
		/// <param name="passin"></param>
		/// <returns></returns>
		public Pager CopyFromSerializable( Pager passin )
		{
			// Copies only values of passin that differ from their defaults, so settings already on
			// this pager survive wherever passin holds a default. Example: this.PageSize 20 and
			// passin.PageSize 8 leaves 20. Unlike CopyFrom, Style is not reset first but overlaid,
			// and ComboStyle, CustomLabels and MinimumPagesForDisplay are not touched.
			if ( passin == this ) 
				return this;

			if ( passin.AllowPaging != false )
				this.AllowPaging = passin.AllowPaging;
			if ( passin.AllowCustomPaging != false )
				this.AllowCustomPaging = passin.AllowCustomPaging;
			if ( passin.CurrentPageIndex != 1 )
				this.CurrentPageIndex = passin.CurrentPageIndex;
			// The comparison is against the English constant, so a localized text stored by
			// passin's constructor counts as non-default and is copied.
			if ( passin.NextText != nextText )
				this.NextText = passin.NextText;
			if ( passin.PageCount != 1 )
				this.PageCount = passin.PageCount;

			if ( passin.Alignment != PagerAlignment.Right )
				this.Alignment = passin.Alignment;
			if ( passin.PagerAppearance !=  PagerAppearance.Bottom )
				this.PagerAppearance = passin.PagerAppearance;
			// Without a prior Reset, properties set on this style and absent from passin's style
			// remain after the copy.
			if ( passin.HasStyle )
			{
				this.Style.CopyFrom( passin.Style );
			}
			if ( passin.StyleMode != PagerStyleMode.Numeric )
				this.StyleMode = passin.StyleMode;

			if ( passin.PageSize != 8 )
				this.PageSize = passin.PageSize;
			if ( passin.PrevText != prevText )
				this.PrevText = passin.PrevText;
			if ( passin.ChangeLinksColor != false )
				this.ChangeLinksColor = passin.ChangeLinksColor;
			if ( passin.QuickPages != 2 )
				this.QuickPages = passin.QuickPages;
			if ( passin.Pattern != defaultPattern )
				this.Pattern = passin.Pattern;

			return this;
		}

		/// <summary>
		/// Renders the Html content for the pager.
		/// </summary>
		/// <param name="render">The renderer object which holds necessary rendering info.</param>
		/// <returns></returns>
		internal String RenderPagerLabels( RenderDHTMLGrid render )
		{
			// Uses this pager's layout, or the renderer's when none is set. The renderer's layout
			// is stored through the Lo setter so any pending style registration runs. RenderPrev,
			// RenderNext and RenderLink read this.lo, so this assignment has to come before they
			// are called.
			UltraGridLayout localLo = this.lo;
			if ( null == localLo )
			{
				// if the lo is null, then
				// we will use the one from render
				//
				localLo = render.lo;
				this.Lo = localLo;
			}

			// An empty pattern yields a non-breaking space so the pager cell still has content.
			if ( this.Pattern != null && this.Pattern.Length > 0 )
			{
				StringBuilder sb = new StringBuilder();
				if ( this.StyleMode == PagerStyleMode.Numeric )
				{
					
					// Lists every page from 1 to PageCount. The current page becomes plain text,
					// or a PageCurrent span under app styling; every other page becomes a link.
					for ( int i = 1; i <= this.PageCount; i ++ )
					{
						if ( this.CurrentPageIndex != i )
						{
							sb.Append( "<a href=\"&nbsp\" onclick=\"" );

							// With a totally read-only layout, the link calls the client function
							// igtbl_pageGrid with the page number. Otherwise it triggers a server
							// postback whose argument is 'Page:' plus the number, for example
							// 'Page:3'.
							if ( localLo.ReadOnly == ReadOnly.Total )
							{
								sb.Append( "javascript:igtbl_pageGrid(event,'" + localLo.Name + "'," + i +")" );
							}
							else
							{
								sb.Append( localLo.Grid.Page.GetPostBackClientHyperlink( localLo.Grid, "Page:" + i ) );
							}

							sb.Append( "\"" );
							// The app-styling class takes precedence. The inline color from the
							// merged pager style's ForeColor is used only when app styling is off
							// and ChangeLinksColor is set.
							if ( localLo.Grid.WebAgent.EnableAppStylingResolved )
							{
								sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ),"\"" ) );
							}
							else 
								if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style=\"color:#" , render.tohex(this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "\"" ) );
							}
							sb.Append( ">" );
							sb.Append( i.ToString() );
							sb.Append( "</a> " );
						}
						else
						{
							if (localLo.Grid.WebAgent.EnableAppStylingResolved)
							{
								sb.Append( "<span" );
								sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.PageCurrent) , "\"" ) );
								sb.Append( ">" );
								sb.Append( i.ToString() );
								sb.Append( "</span>" );
							}
							else
							{
								sb.Append( i.ToString() );
							}
							sb.Append( " " );
						}
					}
				}
				else if ( this.StyleMode == PagerStyleMode.CustomLabels && this.CustomLabels != null )
				{
					IEnumerator iEnumerator = this.CustomLabels.GetEnumerator();
					// Stops at whichever runs out first, PageCount or the labels. With 5 pages and
					// 3 labels only pages 1 to 3 appear. These links always use igtbl_pageGrid,
					// whatever the read-only setting.
					for ( int i = 1; i <= this.PageCount && iEnumerator.MoveNext(); i ++ )
					{
						if ( this.CurrentPageIndex != i )
						{
							sb.Append( "<a href=\"&nbsp\" onclick=\"" );
							sb.Append( "javascript:igtbl_pageGrid(event,'" + localLo.Name + "'," + i +")" );
							sb.Append( "\"" );
							
							if ( localLo.Grid.WebAgent.EnableAppStylingResolved )
							{
								sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ),"\"" ) );
							}
							else if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}
							sb.Append( ">" );
							sb.Append( iEnumerator.Current.ToString() );
							sb.Append( "</a> " );
						}
						else
						{
							if (localLo.Grid.WebAgent.EnableAppStylingResolved)
							{
								sb.Append( "<span" );
								sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.PageCurrent) , "\"" ) );
								sb.Append( ">" );
								sb.Append( iEnumerator.Current.ToString() );
								sb.Append( "</span>" );
							}
							else
							{
								sb.Append( iEnumerator.Current.ToString() );
							}
							sb.Append( " " );
						}
					}
				}				
				else if ( this.StyleMode == PagerStyleMode.PrevNext )
				{
					// Produces text such as '3 of 10', where the middle word comes from the
					// PagerOf resource, followed by a run of spaces and the prev and next links.
					sb.Append( CurrentPageIndex );
					sb.Append( render.concat( " " , SR.GetString("PagerOf"), " " ) );
					sb.Append( PageCount );
					sb.Append(" &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ");
					sb.Append( RenderPrev() );
					sb.Append( " " );
					sb.Append( RenderNext() );
					sb.Append( " " );
				}
				else if ( this.StyleMode == PagerStyleMode.QuickPages )
				{
					// Links the QuickPages pages before the current one, skipping numbers below 1.
					// With CurrentPageIndex 2 and QuickPages 2 the loop covers 0 and 1 and renders
					// only 1.
					for ( int i = CurrentPageIndex - QuickPages; i < CurrentPageIndex; i ++ )
					{
						if ( i > 0 )
						{
							sb.Append( "<a href=\"&nbsp\" onclick=\"" );
							sb.Append( "javascript:igtbl_pageGrid(event,'" + localLo.Name + "'," + i +")" );
							sb.Append( "\"" );
							
							if ( localLo.Grid.WebAgent.EnableAppStylingResolved )
							{
								sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ),"\"" ) );
							}
							else if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}
							sb.Append( ">" );
							sb.Append( i.ToString() );
							sb.Append( "</a> " );
						}
					}
					// The current page is always shown between the two windows, as a PageCurrent
					// span or as plain text.
					if (localLo.Grid.WebAgent.EnableAppStylingResolved)
					{
						sb.Append( "<span" );
						sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.PageCurrent), "\"" ) );
						sb.Append( ">" );
						sb.Append( CurrentPageIndex.ToString() );
						sb.Append( "</span>") ;
					}
					else
					{
						sb.Append( CurrentPageIndex.ToString() );
					}

					sb.Append( " " );

					// Mirror of the lower window, capped at PageCount. With CurrentPageIndex 9,
					// QuickPages 2 and PageCount 10, only 10 is linked.
					for ( int i = CurrentPageIndex + 1; i <= CurrentPageIndex + QuickPages; i ++ )
					{
						if ( i <= this.PageCount )
						{
							sb.Append( "<a href=\"&nbsp\" onclick=\"" );
							sb.Append( "javascript:igtbl_pageGrid(event,'" + localLo.Name + "'," + i +")" );
							sb.Append( "\"" );
							
							if ( localLo.Grid.WebAgent.EnableAppStylingResolved )
							{
								sb.Append( render.concat( " class=\"" , localLo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ),"\"" ) );
							}
							else if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}
							sb.Append( ">" );
							sb.Append( i.ToString() );
							sb.Append( "</a> " );
						}
					}
				}
				else if ( this.StyleMode == PagerStyleMode.ComboBox )
				{
					// Option indexes start at 0 while pages start at 1, so the client script
					// passes selectedIndex+1. Choosing the third option requests page 3.
					String h = "javascript:igtbl_pageGrid(event,'" + localLo.Name + "',(this.selectedIndex+1).toString()" + ")";

					sb.Append( render.concat( "<select onchange=\"" , h , "\"" ) );

					String cssClassName = string.Empty;

					// A filled ComboStyle wins over the app-styling DropDown class. When neither
					// applies, no class attribute is written.
					if ( this.HasComboStyle )
						cssClassName = localLo.Grid.WebAgent.GetClassName( this.ComboStyle );
					else if ( localLo.Grid.WebAgent.EnableAppStylingResolved )
					{
						cssClassName = localLo.Grid.WebAgent.GetStyleClassString( GridStyleRole.DropDown.ToString( ),
							GridStyleRole.DropDown.ToString( ) );
					}
					
					if ( cssClassName.Length > 0 )
					{
						sb.Append( render.concat( " " , "class=\"" , cssClassName , "\"" ) );
					}

					sb.Append( ">" );
		
					// Writes one option per page, and the option whose number equals
					// CurrentPageIndex is marked selected.
					for ( int i = 0; i < this.PageCount; i ++ )
					{
						sb.Append( "<option" );
						if ( i + 1 == this.CurrentPageIndex )
						{
							sb.Append( " selected" );
						}
						sb.Append( ">" );
						sb.Append( (i + 1).ToString() );
					}

					sb.Append( "</select>" );
				}

				// Substitutes the tokens into a copy of Pattern, with [default] first. Each
				// token's presence is tested on the original pattern p, but Replace acts on the
				// whole buffer. Text inserted earlier, such as a label containing [prev], is
				// therefore also replaced whenever the pattern itself has that token.
				StringBuilder eBuffer = new StringBuilder( this.Pattern );
				String p = this.Pattern;
				if ( p.IndexOf( defaultPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( defaultPattern, sb.ToString() );
				}
				// CurrentPageIndex is 1 based.
				//
				if ( p.IndexOf( currentIndexPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( currentIndexPattern, ( this.CurrentPageIndex ).ToString() );
				}

				if ( p.IndexOf( pageCountPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( pageCountPattern, this.PageCount.ToString() );
				}

				if ( p.IndexOf( pageSizePattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( pageSizePattern, this.PageSize.ToString() );
				}

				if ( p.IndexOf( prevPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( prevPattern, this.RenderPrev() );
				}

				if ( p.IndexOf( nextPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( nextPattern, this.RenderNext() );
				}
				
				// j only walks occurrences of '[page:' in the original pattern, so the loop runs
				// once per tag written there. Each pass handles the first tag still left in the
				// buffer. '[page:next:Forward]' splits into three words and calls
				// RenderLink('next','Forward'). '[page:4]' gives two words and uses '4' as both
				// target and text.
				int  j = p.IndexOf( pagePattern ); 
				while ( j >= 0 )
				{
					String f = eBuffer.ToString();
					int  k = f.IndexOf( pagePattern ); 
					int  l = f.IndexOf( "]" , k );
					
					// If no closing bracket follows the tag, nothing is replaced on this pass.
					if ( l > k )
					{
						String o = eBuffer.ToString( k + 1, l - k - 1 );
						string[] words = o.Split(new Char[] {':'});
						if ( words.Length > 1 )
						{	
							// Replace swaps every identical copy of the tag at once, not only the
							// one just found.
							eBuffer.Replace( eBuffer.ToString( k , l- k + 1 ), this.RenderLink( words[1], words.Length == 2 ? words[1] : words[2] ) );
						}
					}
					j = p.IndexOf( pagePattern, j + 1 );
				}

				// When the pattern is non-empty, this is the result that RenderPager writes into
				// the pager cell.
				return eBuffer.ToString();
			}
			else
				return "&nbsp;";
		}
		/// <summary>
		/// Renders the Html content for the pager.
		/// </summary>
		/// <param name="render">The renderer object which holds necessary rendering info.</param>
		/// <param name="lo">The associated layout object.</param>
		/// <param name="renderTop">Whether this is the header pager or not.</param>
		internal void RenderPager(RenderDHTMLGrid render, UltraGridLayout lo, bool renderTop )
		{
			// Sets the field directly rather than through Lo, so this path does no deferred style
			// registration before RenderPagerLabels runs.
			this.lo = lo;
			
			render.wl("");

			render.siw( "<tr" );
				
			// With no frame height, a style attribute is written only when the pager style sets a
			// height. With a frame height, the row gets the pager's height or falls back to
			// 'height:1%'.
			if (lo.FrameStyle.Height == Unit.Empty)
			{
				if (lo.Pager.Style.Height != Unit.Empty)
				{
					render.w(" style='");
					render.writeStyle(lo.Pager.PagerStyleMerged, "height");
					render.w("'");
				}
			}
			else
			{
				render.w(" style='");
				if (lo.Pager.Style.Height != Unit.Empty)
					render.writeStyle(lo.Pager.PagerStyleMerged, "height");
				else
					render.w("height:1%");

				render.w("'");
			}

			// The cell id is the grid's UniqueID plus '_pager', and the align attribute is the
			// Alignment name.
			render.w("><td id=\"{0}\" align=\"{1}\"", lo.Grid.UniqueID + "_pager", this.Alignment.ToString());

			string appStyleClassName = lo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PagerArea );

			if ( appStyleClassName.Length > 0 )
				render.w( render.concat(" class=\"",  appStyleClassName, "\"") );
			
			render.w(" style=\"");

			// The top pager suppresses its bottom border, and the bottom pager its top border,
			// unless the pager style sets that border width explicitly.
			if ( renderTop )
			{
				if ( !this.HasStyle || this.Style.BorderDetails.WidthBottom.IsEmpty )
					render.w("border-bottom-width:0px;");
			}

			if ( !renderTop )
			{
				if ( !this.HasStyle || this.Style.BorderDetails.WidthTop.IsEmpty )
					render.w("border-top-width:0px;");
			}

			// When the pager style has no height, the cell uses 1% for XHTML transitional output,
			// at design time, or when a top pager is shown; otherwise it uses 100%.
			if (lo.Pager.Style.Height.IsEmpty)
			{
				if ( this.lo.Grid.DocumentType == RenderDtdType.Xhtml10Transitional ||
					this.lo.Grid.IsDesign ||
					this.PagerAppearance == PagerAppearance.Top  ||
					this.PagerAppearance == PagerAppearance.Both )
					render.w("height:1%;");
				else
					render.w("height:100%;");
			}
			render.w("\"");

			// Only a totally read-only layout gets the cell-level client click handler
			// igtbl_onPagerClick.
			if ( lo.ReadOnly == ReadOnly.Total )
			{
				render.w( render.concat(" onclick=\"igtbl_onPagerClick('", lo.Name , "',event)\"") );
			}

			render.w(">");
			render.w( this.RenderPagerLabels( render ) );
			render.siw("");
			render.swl("");
		}

		/// <summary>
		/// Renders the Html content for the pager.
		/// </summary>
		/// <param name="render">The renderer object which holds necessary rendering info.</param>
		/// <param name="lo">The associated layout object.</param>
		internal void RenderPagerDnLvl(RenderDnLvlHTML render, UltraGridLayout lo )
		{
			render.wl("");
			// The down-level renderer wraps the pager in its own full-width table and writes the
			// pager style inline. An empty summary is added for Section 508 output.
			render.iw("<table width='100%' border='0' cellpadding='0' cellspacing='0'" + ( lo.Section508Compliant ? " summary=''" : "" ) + "><tr><td align=" );
			render.w( this.Alignment.ToString() );
			render.w( render.concat(" style=\"", render.writeStyles(this.Style,""),"\">" ));

			// Reading Style here creates it when missing. A font tag carries the font and fore
			// color when either is set.
			if ( !this.Style.IsFontEmpty() || ( this.Style.ForeColor != Color.Empty && this.Style.ForeColor != Color.Transparent ) )
			{
				render.w("<font style='");
				if ( !this.Style.IsFontEmpty() )
				{
					render.w( render.WriteFont( this.Style.Font, "" ) );
				}
				if ( this.Style.ForeColor != Color.Empty )
				{
					render.w( render.concat("color:", render.writeColor(this.Style.ForeColor), ";") );
				}
				render.w("'>");
			}

			if ( this.Pattern != null && this.Pattern.Length > 0 )
			{
				StringBuilder sb = new StringBuilder();

				if ( this.StyleMode == PagerStyleMode.Numeric )
				{
					
					// Every link in this renderer is a server postback carrying 'Page:' plus the
					// number. There are no client-script calls and no app-styling classes.
					for ( int i = 1; i <= this.PageCount; i ++ )
					{
						if ( this.CurrentPageIndex != i )
						{
							sb.Append( "<a href=\"" );
							sb.Append( lo.Grid.Page.GetPostBackClientHyperlink( lo.Grid, "Page:" + i ) );
							sb.Append( "\"" );
							
							if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}

							sb.Append( ">" );
							sb.Append( i.ToString() );
							sb.Append( "</a> " );
						}
						else
						{
							sb.Append( i.ToString() );
							sb.Append( " " );
						}
					}
				}
				else if ( this.StyleMode == PagerStyleMode.CustomLabels && this.CustomLabels != null )
				{
					// Pairs labels with pages until either runs out, exactly as the main renderer
					// does, but each link posts back.
					IEnumerator iEnumerator = this.CustomLabels.GetEnumerator();
					for ( int i = 1; i <= this.PageCount && iEnumerator.MoveNext(); i ++ )
					{
						if ( this.CurrentPageIndex != i )
						{
							sb.Append( "<a href=\"" );
							sb.Append( lo.Grid.Page.GetPostBackClientHyperlink( lo.Grid, "Page:" + i ) );
							sb.Append( "\"" );
							
							if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}
							sb.Append( ">" );
							sb.Append( iEnumerator.Current.ToString() );
							sb.Append( "</a> " );
						}
						else
						{
							sb.Append( iEnumerator.Current.ToString() );
							sb.Append( " " );
						}
					}
				}				
				else if ( this.StyleMode == PagerStyleMode.PrevNext )
				{
					sb.Append( CurrentPageIndex );
					sb.Append( render.concat( " ", SR.GetString("PagerOf"), " " ) );
					sb.Append( PageCount );
					sb.Append(" &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; ");
					sb.Append( RenderPrev() );
					sb.Append( " " );
					sb.Append( RenderNext() );
					sb.Append( " " );
				}
				else if ( this.StyleMode == PagerStyleMode.QuickPages )
				{
					// Same window logic as the main QuickPages branch: up to QuickPages links on
					// each side, skipping numbers below 1 and above PageCount.
					for ( int i = CurrentPageIndex - QuickPages; i < CurrentPageIndex; i ++ )
					{
						if ( i > 0 )
						{
							sb.Append( "<a href=\"" );
							sb.Append( lo.Grid.Page.GetPostBackClientHyperlink( lo.Grid, "Page:" + i ) );
							sb.Append( "\"" );
							
							if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}
							sb.Append( ">" );
							sb.Append( i.ToString() );
							sb.Append( "</a> " );
						}
					}
					sb.Append( CurrentPageIndex.ToString() );
					sb.Append( " " );

					for ( int i = CurrentPageIndex + 1; i <= CurrentPageIndex + QuickPages; i ++ )
					{
						if ( i <= this.PageCount )
						{
							sb.Append( "<a href=\"" );
							sb.Append( lo.Grid.Page.GetPostBackClientHyperlink( lo.Grid, "Page:" + i ) );
							sb.Append( "\"" );
							
							if ( this.ChangeLinksColor )
							{
								sb.Append( render.concat( " style='color:#" , render.tohex(lo.Pager.PagerStyleMerged.ForeColor.ToArgb()) , "'" ) );
							}
							sb.Append( ">" );
							sb.Append( i.ToString() );
							sb.Append( "</a> " );
						}
					}
				}
				else if ( this.StyleMode == PagerStyleMode.ComboBox )
				{
					// Builds a postback call with an empty argument, then replaces the empty
					// quoted argument '' with a script expression. Selecting the third option
					// posts 'Page:3'. This relies on the empty argument appearing as '' in the
					// generated call.
					String h = lo.Grid.Page.GetPostBackClientHyperlink( lo.Grid, "" );

					h = h.Replace( "''", "'Page:'+(this.selectedIndex+1).toString()" );
					sb.Append( render.concat( "<select onchange=\"" , h , "\"" ) );
					sb.Append( render.concat( " style=\"",  render.writeStyles( this.pagerComboStyle, "" ),"\"") );
					sb.Append( ">" );
		
					for ( int i = 0; i < this.PageCount; i ++ )
					{
						sb.Append( "<option" );
						if ( i + 1 == this.CurrentPageIndex )
						{
							sb.Append( " selected" );
						}
						sb.Append( ">" );
						sb.Append( (i + 1).ToString() );
					}

					sb.Append( "</select>" );
				}

				// Token substitution here is identical to RenderPagerLabels, including the prev
				// and next links, which come from RenderPrev and RenderNext and so read this.lo.
				StringBuilder eBuffer = new StringBuilder( this.Pattern );
				String p = this.Pattern;
				if ( p.IndexOf( defaultPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( defaultPattern, sb.ToString() );
				}

				if ( p.IndexOf( currentIndexPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( currentIndexPattern, ( this.CurrentPageIndex ).ToString() );
				}

				if ( p.IndexOf( pageCountPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( pageCountPattern, this.PageCount.ToString() );
				}

				if ( p.IndexOf( pageSizePattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( pageSizePattern, this.PageSize.ToString() );
				}

				if ( p.IndexOf( prevPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( prevPattern, this.RenderPrev() );
				}

				if ( p.IndexOf( nextPattern ) >= 0 )
				{
					eBuffer = eBuffer.Replace( nextPattern, this.RenderNext() );
				}
				
				// Handles '[page:target:text]' tags exactly as RenderPagerLabels does, one tag per
				// occurrence in the original pattern.
				int  j = p.IndexOf( pagePattern ); 
				while ( j >= 0 )
				{
					String f = eBuffer.ToString();
					int  k = f.IndexOf( pagePattern ); 
					int  l = f.IndexOf( "]" , k );
					
					if ( l > k )
					{
						String o = eBuffer.ToString( k + 1, l - k - 1 );
						string[] words = o.Split(new Char[] {':'});
						if ( words.Length > 1 )
						{	
							eBuffer.Replace( eBuffer.ToString( k , l- k + 1 ), this.RenderLink( words[1], words.Length == 2 ? words[1] : words[2] ) );
						}
					}
					j = p.IndexOf( pagePattern, j + 1 );
				}

				render.w( eBuffer.ToString() );
			}
			else
				render.w( "" );
			
			// Closes the font tag opened above when the style has font or color settings.
			if ( !this.Style.IsFontEmpty() || ( this.Style.ForeColor != Color.Empty ) )
			{
				render.w("</font>");
			}
			render.iw("</td></tr></table>");
			render.wl("");
		}


		/// <summary>
		/// Renders the Next link.
		/// </summary>
		/// <returns></returns>
		internal String RenderNext()
		{
			int i;
			StringBuilder sb = new StringBuilder();
			StringBuilder nlBuilder = new StringBuilder();
			// The target is the next page, unless the current page is already the last or
			// PageCount is 0. Then the target equals the current page, and the text is rendered
			// without a link. Example: page 10 of 10 gives plain 'Next', or a PageCurrent span
			// under app styling.
			if ( CurrentPageIndex == PageCount || PageCount == 0)
			{
				i = CurrentPageIndex;
			}
			else
			{
				i = CurrentPageIndex + 1;
			}
			if ( CurrentPageIndex != i )
			{
				sb.Append( "<a href=\"&nbsp\" onclick=\"" );
				sb.Append( "javascript:igtbl_pageGrid(event,'" + lo.Name + "'," + i +")" );
				sb.Append( "\"" );
				
				// As in RenderPagerLabels, the app-styling class takes precedence over the
				// ChangeLinksColor inline color.
				if ( lo.Grid.WebAgent.EnableAppStylingResolved )
				{
					sb.Append( GridRendererBase.concat( nlBuilder, " class=\"" , lo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ) , "\"" ) );
				}
				else if ( ChangeLinksColor )
				{
					sb.Append( GridRendererBase.concat( nlBuilder, " style='color:#", GridRendererBase.tohex( this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb(), null ), "'" ) );
				}
				sb.Append( ">" );
				sb.Append( NextText );
				sb.Append( "</a>" );
			}
			else if ( lo.Grid.WebAgent.EnableAppStylingResolved )
			{
				sb.Append( "<span" );
				sb.Append( GridRendererBase.concat( nlBuilder, " class=\"" , lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.PageCurrent), "\"" ) );
				sb.Append( ">");
				sb.Append( NextText );
				sb.Append( "</span>" );
			}
			else
			{
				sb.Append( NextText );
			}
			return sb.ToString();
		}

		/// <summary>
		/// Renders the Previous link.
		/// </summary>
		/// <returns></returns>
		internal String RenderPrev()
		{
			int i;
			StringBuilder sb = new StringBuilder();
			StringBuilder nlBuilder = new StringBuilder();
			// On page 1 the target stays 1, so Prev renders as plain text or a PageCurrent span
			// instead of a link. Otherwise it links to the previous page.
			if ( CurrentPageIndex == 1)
			{
				i = CurrentPageIndex;
			}
			else
			{
				i = CurrentPageIndex - 1;
			}
			if ( CurrentPageIndex != i )
			{
				sb.Append( "<a href=\"&nbsp\" onclick=\"" );
				sb.Append( "javascript:igtbl_pageGrid(event,'" + lo.Name + "'," + i +")" );
				sb.Append( "\"" );
				
				if ( lo.Grid.WebAgent.EnableAppStylingResolved )
				{
					sb.Append( GridRendererBase.concat( nlBuilder, " class=\"" , lo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ) , "\"" ) );
				}
				else if ( ChangeLinksColor )
				{
					sb.Append( GridRendererBase.concat( nlBuilder, " style='color:#", GridRendererBase.tohex( this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb(), null ), "'" ) );
				}

				sb.Append( ">" );
				sb.Append( PrevText );
				sb.Append( "</a>" );
			}
			else if ( lo.Grid.WebAgent.EnableAppStylingResolved )
			{
				sb.Append( "<span" );
				sb.Append( GridRendererBase.concat( nlBuilder, " class=\"" , lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.PageCurrent), "\"" ) );
				sb.Append( ">");
				sb.Append( PrevText );
				sb.Append( "</span>" );
			}
			else
			{
				sb.Append( PrevText );
			}
			return sb.ToString();
		}

		/// <summary>
		/// Returns whether paging is enabled and there are enough pages to display the pager.
		/// </summary>
		/// <returns></returns>
		internal bool HasEnoughRowsToShowPager()
		{
			// Requires AllowPaging. With no layout or grid, it returns true. On any page after the
			// first it also returns true, so the pager stays visible there. Otherwise it compares
			// the page count from the larger of the server row count and the layout row count.
			// Example: 17 rows at PageSize 8 gives ceil(2.125) = 3 pages, which fails a
			// MinimumPagesForDisplay of 4.
			return this.AllowPaging &&
				(
				null == this.Lo ||
				null == this.Lo.Grid ||
				( this.CurrentPageIndex > 1 ||
				Math.Ceiling((double)( Math.Max(this.Lo.Grid.serverRowsLength, this.Lo.Rows.Count) ) / (double)this.PageSize ) >=
				this.MinimumPagesForDisplay ) );
		}

		/// <summary>
		/// Returns the link to a given page.
		/// </summary>
		/// <param name="page">The page to link to: first, prev, next, last or a page number.</param>
		/// <param name="linkName">The text displayed for the link.</param>
		/// <returns></returns>
		internal String RenderLink( String page, String linkName )
		{
			// i starts at -1, so an unknown target produces an empty string. The keywords first,
			// prev, next and last resolve against the current state. Anything else is parsed as a
			// page number.
			int i = -1;
			StringBuilder sb = new StringBuilder();
			StringBuilder nlBuilder = new StringBuilder();
			switch ( page )
			{
				case "first" :
					i = 1;
					break;
				case "prev" :
					// Uses <= here, so a current index of 0 or below also stays put instead of
					// stepping back.
					if ( CurrentPageIndex <= 1 )
					{
						i = CurrentPageIndex;
					}
					else
					{
						i = CurrentPageIndex - 1;
					}
					break;
				case "next" :
					if ( CurrentPageIndex == PageCount || PageCount == 0)
					{
						i = CurrentPageIndex;
					}
					else
					{
						i = CurrentPageIndex + 1;
					}
					break;
				// PageCount is already 1-based, so it is the number of the last page.
				case "last" :
					// We are counting from 1 not zero, so its the actual page count.
					//
					i = PageCount;
					break;
				default :
					// Parse failures are swallowed, and i stays -1. '[page:abc]' therefore renders
					// nothing. Note that only the exception types listed here are caught.
					try
					{
						i = Int32.Parse( page );
					}
					catch( System.ArgumentNullException o )
					{
						o.ToString();
					}
					catch( System.FormatException o )
					{
						o.ToString();
					}
					catch( System.OverflowException o )
					{
						o.ToString();
					}
					break;
			}

			// Zero or negative targets, including a 'last' with PageCount 0, also render nothing.
			if ( i > 0 )
			{
				// We start counting from 1, so we are on the current page if they are equal.
				//
				if ( CurrentPageIndex != i )
				{
					sb.Append( "<a href=\"&nbsp\" onclick=\"" );
					sb.Append( "javascript:igtbl_pageGrid(event,'" + lo.Name + "'," + i +")" );
					sb.Append( "\"" );
					
					if ( lo.Grid.WebAgent.EnableAppStylingResolved )
					{
						sb.Append( " class=\"" + lo.AppStylingParticipant.GetObjectRoleClassName( GridStyleRole.PageLink ) + "\"" );
					}
					else if ( ChangeLinksColor )
					{
						sb.Append( GridRendererBase.concat( nlBuilder, " style='color:#", GridRendererBase.tohex( this.lo.Pager.PagerStyleMerged.ForeColor.ToArgb(), null ), "'" ) );
					}

					sb.Append( ">" );
					sb.Append( linkName );
					sb.Append( "</a>" );
				}
				else
				{
					if ( lo.Grid.WebAgent.EnableAppStylingResolved )
					{
						sb.Append( "<span" );
						sb.Append( GridRendererBase.concat( nlBuilder, " class=\"" , lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.PageCurrent), "\"" ) );
						sb.Append( ">");
						sb.Append( linkName );
						sb.Append( "</span>" );
					}
					else
					{
						sb.Append( linkName );
					}
				}
			}
			return sb.ToString();
		}
		
		#endregion //Methods		

		#region Overridden methods

		#region SaveViewState
		/// <summary>
		/// Renders Ui-Element state in form suitable for storing in ViewState.
		/// </summary>
		/// <returns></returns>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
		Browsable( false ) ]
		public override Object SaveViewState()
		{
			// Returns null when the base state, the style state and the labels are all empty.
			// Otherwise it returns a three-slot array of base state, style state and labels, which
			// LoadViewState expects in that order.
			Object savedState = null;
			Object pagerStyleState = null;
			Object customLabelsState = null;


			Object vs = base.SaveViewState();
			if ( this.HasStyle )
			{
				pagerStyleState = ((IStateManager)this.Style).SaveViewState();
			}
			
			// Labels are saved only when every item is a string. The first non-string clears the
			// list and stops. Example: {"A","B",3} saves nothing, and an empty collection is saved
			// as null too.
			if ( this.CustomLabels != null )
			{
				customLabelsState = new ArrayList();
				
				System.Collections.IEnumerator iEnumerator = this.CustomLabels.GetEnumerator();
				iEnumerator.Reset();
				while ( iEnumerator.MoveNext() )
				{
					if ( iEnumerator.Current is System.String )
					{
						((ArrayList)customLabelsState).Add( iEnumerator.Current );
						continue;
					}
					((ArrayList)customLabelsState).Clear();
					break;
				}
				if ( ( (ArrayList)customLabelsState ).Count == 0 )
				{
					customLabelsState = null;
				}
			}

			// Returning null when all three slots are empty lets LoadViewState return at once.
			if ( vs != null || pagerStyleState != null ||  customLabelsState != null )
			{
				Object[] stateArray = new Object[3];
				stateArray[0] = vs;
				stateArray[1] = pagerStyleState;
				stateArray[2] = customLabelsState;

				savedState = stateArray;
		
			}
			return savedState;
		}
		#endregion //SaveViewState 

		#region LoadViewState
		/// <summary>
		/// Loads UI-element state from the form provided by a previous call to SaveViewState( ).
		/// </summary>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
		Browsable( false ) ]
		public override void LoadViewState( object savedState )
		{
			Object[] stateArray = null;
			if ( savedState == null )
			{
				return;
			}
			
			stateArray = (Object[])savedState;

			// Any array that is not exactly three slots is rejected with an ArgumentException
			// carrying the localized invalid-viewstate message.
			if ( stateArray.Length != 3 )
				throw new ArgumentException (SR.GetString("LE_InvalidViewstate"));


			if( stateArray[0] != null )
			{
				base.LoadViewState( stateArray[0] );
			}

			// Reading Style here creates the pager style if needed, so the saved style state
			// always has a target.
			if( stateArray[1] != null )
			{
				((IStateManager)this.Style).LoadViewState( stateArray[1] );
			}

			// The restored labels are always an ArrayList of strings, whatever collection type was
			// assigned before saving.
			if  ( stateArray[2] != null )
			{
				this.customLabels = (ArrayList)stateArray[2];
			}
		}
		#endregion //LoadViewState

		#region TrackViewState
		/// <summary>
		/// Tracks UI-Element state changes in preparation for generation of a delta ViewState via a call to SaveViewState( ).
		/// </summary>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
		Browsable( false ) ]
		public override void TrackViewState()
		{
			// Starts tracking only on a style that already has content. Labels are tracked only
			// when the collection itself implements IStateManager, which the ArrayList restored
			// from view state does not.
			base.TrackViewState();
			if ( this.HasStyle )
			{
				((IStateManager)this.Style).TrackViewState();
			}

			if  ( this.CustomLabels != null 
				&& this.CustomLabels is IStateManager )
			{
				((IStateManager)this.CustomLabels).TrackViewState();
			}
		}
		#endregion //TrackViewState

		#region CreateBackup
		/// <summary>
		/// Creates a snapshot of this object's state.
		/// </summary>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
		Browsable( false ) ]
		public override void CreateBackup()
		{
			// The snapshot covers the base state and, when it has content, the pager style. The
			// combo style and labels take no part.
			base.CreateBackup();
			if ( this.HasStyle )
			{
				this.Style.CreateBackup();
			}
		}
		#endregion //CreateBackup

		#region Commit
		/// <summary>
		/// Commits state changes since last generation of snapshot via a call to CreateBackup( ).
		/// </summary>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
		Browsable( false ) ]
		public override void Commit()
		{
			// Mirrors CreateBackup: the style is committed only when HasStyle is true.
			base.Commit();
			if ( this.HasStyle )
			{
				this.Style.Commit();
			}
		}
		#endregion //Commit

		#region Rollback
		/// <summary>
		/// Restores object to state captured in a previous snapshot via a call to CreateBackup( ).
		/// </summary>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ),
		Browsable( false ) ]
		public override void Rollback()
		{
			// Mirrors CreateBackup: only a style with content is rolled back. A style emptied
			// since the snapshot reports HasStyle false and is therefore skipped.
			base.Rollback();
			if ( this.HasStyle )
			{
				this.Style.Rollback();
			}
		}
		#endregion //Rollback

		#endregion //Overridden methods

		#region Private Vars

		/// <summary>
		/// IV_Pager_P_Default to be displayed when rendering output.  [default]
		/// </summary>
		private const String defaultPattern = "[default]";
		/// <summary>
		/// IV_Pager_P_CurrentPageIndex to be displayed when rendering output.  [currentpageindex]
		/// </summary>
		private const String currentIndexPattern = "[currentpageindex]";
		/// <summary>
		/// IV_Pager_P_PageCount to be displayed when rendering output.  [pagecount]
		/// </summary>
		private const String pageCountPattern = "[pagecount]";
		/// <summary>
		/// IV_Pager_P_PageSize to be displayed when rendering output.  [pagesize]
		/// </summary>
		private const String pageSizePattern = "[pagesize]";
		/// <summary>
		/// IV_Pager_P_Prev to be displayed when rendering output.  [prev]
		/// </summary>
		private const String prevPattern = "[prev]";
		/// <summary>
		/// IV_Pager_P_Next to be displayed when rendering output.  [next]
		/// </summary>
		private const String nextPattern = "[next]";
		/// <summary>
		/// IV_Pager_P_Page to be displayed when rendering output.  [page
		/// </summary>
		private const String pagePattern = "[page:";

		/// <summary>
		/// IV_Pager_P_Prev to be displayed when rendering output (Localized).
		/// </summary>
		internal const String prevText = "Prev";
		/// <summary>
		/// IV_Pager_P_Next to be displayed when rendering output (Localized).
		/// </summary>
		internal const String nextText = "Next";

		/// <summary>
		/// The minimum amount of pages provided by the data source or AllowCustomPaging property before the user interface to allow paging is displayed.
		/// </summary>
		private const int _minimumPagesForDisplay = 0;

		#endregion //Private Vars

		#region Member vars

		/// <summary>
		/// The GridItemStyle for the pager.
		/// </summary>
		internal GridItemStyle pagerStyle;

		/// <summary>
		/// The GridItemStyle for the pager's associated combo box.
		/// </summary>
		internal GridItemStyle pagerComboStyle;

		/// <summary>
		/// The GridItemStyle for the pager.
		/// </summary>
		private GridItemStyle pagerStyleMerged;

		/// <summary>
		/// A collection of (Strings)objects provided by user for custom rendering of custom paging.
		/// </summary>
		private System.Collections.IEnumerable customLabels = null;

		/// <summary>
		/// Associated UltraGridLayout object
		/// </summary>
		private UltraGridLayout lo = null;

		#endregion //Member vars 
	}
}

/*
 * Holds the grid's layout settings and creates each owned object the first time its property is
 * read, so a settings object exists only once something asks for it. Most of these objects get a
 * reference back to this layout, which they later use to reach the grid. Image URLs are resolved
 * in two steps: a URL that has been set and is not empty is used as is; otherwise DefaultUrl
 * builds a file path from the grid's image directory and the image's key name. FilterOptions holds
 * the filter condition texts and gets its CSS class names from the layout's app styling
 * participant, so those names are empty unless app styling is on. HeaderStyleMerged copies some
 * frame style settings once, on its first read.
 */
using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>
	/// The grid's display layout: its bands and rows, the boxes, pager, activation and client-side events
	/// it owns, its styles, images and filter options, and the defaults its bands and columns take.
	/// </summary>
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public class UltraGridLayout
	{
		/// <summary>
		/// Each of these fields stays null until its property getter creates it; HasAddNewBox reads
		/// addNewBox directly to tell whether that object was ever created.
		/// </summary>
		private BandsCollection bands;
		private RowsCollection rows;
		private Pager pager;
		private AddNewBox addNewBox;
		private GroupByBox groupByBox;
		private ActivationObject activationObject;
		private ClientSideEvents clientSideEvents;
		private GridItemStyle frameStyle;
		private GridItemStyle headerStyleMerged;
		private GridImageUrls imageUrls;
		private GridImages images;
		private FilterOptions filterOptions;
		private GridAppStylingParticipant appStylingParticipant;

		/// <summary>
		/// These assignments must match the DefaultValue attributes on the same properties below.
		/// The attribute only tells designers and serializers what the default is; it does not set
		/// the value, so change both together.
		/// </summary>
		public UltraGridLayout()
		{
			MergeStyles = true;
			IndentationDefault = 20;
			NullTextDefault = "";
			DefaultCentury = 1900;
			EnableProgressIndicator = true;
		}

		/// <summary>
		/// May be null, for a layout with no grid; DefaultUrl and the styling participant check for
		/// this before reading the grid's image directory or web agent.
		/// </summary>
		[Browsable(false)]
		public UltraWebGrid Grid { get; set; }

		/// <summary>The grid's client-side name.</summary>
		[Browsable(false)]
		public string Name { get; set; }

		[Browsable(false)]
		public BandsCollection Bands
		{
			// The collection is created with Lo set to this layout, so bands reached through it
			// can find their layout.
			get
			{
				if (bands == null)
					bands = new BandsCollection { Lo = this };
				return bands;
			}
		}

		/// <summary>
		/// Replaces the collection as given and does not set its Lo. Passing null makes the next
		/// Bands read create a fresh, empty, linked collection.
		/// </summary>
		internal void setBands(BandsCollection value)
		{
			bands = value;
		}

		[Browsable(false)]
		public RowsCollection Rows
		{
			// Unlike Bands, the created collection gets no reference to this layout. Setting null
			// here also means the next read creates a new empty collection.
			get
			{
				if (rows == null)
					rows = new RowsCollection();
				return rows;
			}
			set { rows = value; }
		}

		public Pager Pager
		{
			get
			{
				if (pager == null)
					pager = new Pager { Lo = this };
				return pager;
			}
		}

		public AddNewBox AddNewBox
		{
			get
			{
				// Reading AddNewBox always creates the box, so callers that only need to know
				// whether one exists should use HasAddNewBox.
				if (addNewBox == null)
					addNewBox = new AddNewBox { lo = this };
				return addNewBox;
			}
		}

		[Browsable(false)]
		public bool HasAddNewBox { get { return addNewBox != null; } }

		public GroupByBox GroupByBox
		{
			get
			{
				if (groupByBox == null)
					groupByBox = new GroupByBox { lo = this };
				return groupByBox;
			}
		}

		public ActivationObject ActivationObject
		{
			get
			{
				// The layout is attached through setLayout after construction instead of through
				// an initializer.
				if (activationObject == null)
				{
					activationObject = new ActivationObject();
					activationObject.setLayout(this);
				}
				return activationObject;
			}
		}

		public ClientSideEvents ClientSideEvents
		{
			get
			{
				if (clientSideEvents == null)
					clientSideEvents = new ClientSideEvents();
				return clientSideEvents;
			}
		}

		/// <summary>The style of the grid's frame.</summary>
		public GridItemStyle FrameStyle
		{
			get
			{
				if (frameStyle == null)
					frameStyle = new GridItemStyle();
				return frameStyle;
			}
		}

		/// <summary>The headers' style: the frame style's settings that headers take.</summary>
		internal GridItemStyle HeaderStyleMerged
		{
			// Built once and then cached. MergeStyles is checked only on this first read, and the
			// copy is made from FrameStyle as it is at that moment. Later changes to either one do
			// not reach the cached style.
			get
			{
				if (headerStyleMerged == null)
				{
					headerStyleMerged = new GridItemStyle();
					// Reading FrameStyle here creates the frame style if it does not exist yet.
					// The second argument is a semicolon-separated list of the settings that
					// headers take from the frame.
					if (MergeStyles)
						headerStyleMerged.MergeWith(FrameStyle, "background;font;color;cursor;text-align;vertical-align;white-space;text-overflow");
				}
				return headerStyleMerged;
			}
		}

		[Browsable(false)]
		public GridImageUrls ImageUrls
		{
			get
			{
				// The layout is kept, not the directory, so DefaultUrl reads the grid's image
				// directory each time an image is resolved.
				if (imageUrls == null)
					imageUrls = new GridImageUrls(this);
				return imageUrls;
			}
		}

		[Browsable(false)]
		public GridImages Images
		{
			get
			{
				if (images == null)
					images = new GridImages(this);
				return images;
			}
		}

		[Browsable(false)]
		public FilterOptions FilterOptionsDefault
		{
			get
			{
				if (filterOptions == null)
					filterOptions = new FilterOptions(this);
				return filterOptions;
			}
		}

		internal GridAppStylingParticipant AppStylingParticipant
		{
			get
			{
				if (appStylingParticipant == null)
					appStylingParticipant = new GridAppStylingParticipant(this);
				return appStylingParticipant;
			}
		}

		/// <summary>Whether the boxes and headers take the frame style's unset settings.</summary>
		[DefaultValue(true)] public bool MergeStyles { get; set; }
		/// <summary>
		/// NotSet leaves a setting unresolved. In this file only CellTitleModeResolved shows how
		/// such a value becomes a concrete one.
		/// </summary>
		[DefaultValue(ReadOnly.NotSet)] public ReadOnly ReadOnly { get; set; }
		[DefaultValue(LoadOnDemand.NotSet)] public LoadOnDemand LoadOnDemand { get; set; }
		[DefaultValue(XmlLoadOnDemandType.NotSet)] public XmlLoadOnDemandType XmlLoadOnDemandType { get; set; }
		[DefaultValue(ViewType.NotSet)] public ViewType ViewType { get; set; }
		[DefaultValue(BrowserTarget.Auto)] public BrowserTarget Browser { get; set; }
		[DefaultValue(false)] public bool Section508Compliant { get; set; }
		[DefaultValue(0)] public int CellPaddingDefault { get; set; }
		[DefaultValue(0)] public int CellSpacingDefault { get; set; }
		[Browsable(false)] public int ScrollTop { get; set; }
		[Browsable(false)] public int ScrollLeft { get; set; }
		[DefaultValue(AllowColumnMoving.NotSet)] public AllowColumnMoving AllowColumnMovingDefault { get; set; }
		[DefaultValue(AllowAddNew.NotSet)] public AllowAddNew AllowAddNewDefault { get; set; }
		[DefaultValue(AllowSizing.NotSet)] public AllowSizing AllowColSizingDefault { get; set; }
		[DefaultValue(AllowDelete.NotSet)] public AllowDelete AllowDeleteDefault { get; set; }
		[DefaultValue(AllowSorting.NotSet)] public AllowSorting AllowSortingDefault { get; set; }
		[DefaultValue(AllowUpdate.NotSet)] public AllowUpdate AllowUpdateDefault { get; set; }
		[DefaultValue(CellClickAction.NotSet)] public CellClickAction CellClickActionDefault { get; set; }
		[DefaultValue(Expandable.NotSet)] public Expandable ExpandableDefault { get; set; }
		[DefaultValue(HeaderClickAction.NotSet)] public HeaderClickAction HeaderClickActionDefault { get; set; }
		[DefaultValue(20)] public int IndentationDefault { get; set; }
		[DefaultValue("")] public string NullTextDefault { get; set; }
		[DefaultValue(AllowSizing.NotSet)] public AllowSizing RowSizingDefault { get; set; }
		[DefaultValue(SelectType.NotSet)] public SelectType SelectTypeCellDefault { get; set; }
		[DefaultValue(SelectType.NotSet)] public SelectType SelectTypeColDefault { get; set; }
		[DefaultValue(SelectType.NotSet)] public SelectType SelectTypeRowDefault { get; set; }
		[DefaultValue(RowSelectors.NotSet)] public RowSelectors RowSelectorsDefault { get; set; }
		[DefaultValue(StationaryMargins.No)] public StationaryMargins StationaryMargins { get; set; }
		[DefaultValue(false)] public bool EnableInternalRowsManagement { get; set; }
		[DefaultValue(TabDirection.NotSet)] public TabDirection TabDirection { get; set; }
		[DefaultValue(1900)] public int DefaultCentury { get; set; }
		[DefaultValue(FixedHeaderIndicator.NotSet)] public FixedHeaderIndicator FixedHeaderIndicatorDefault { get; set; }
		[DefaultValue(FixedColumnScrollType.NotSet)] public FixedColumnScrollType FixedColumnScrollType { get; set; }
		[DefaultValue(TableLayout.Auto)] public TableLayout TableLayout { get; set; }
		[DefaultValue(RowNumbering.NotSet)] public RowNumbering AllowRowNumberingDefault { get; set; }
		[DefaultValue(false)] public bool EnableClientSideRenumbering { get; set; }
		[DefaultValue(true)] public bool EnableProgressIndicator { get; set; }
		[DefaultValue(CellTitleMode.NotSet)] public CellTitleMode CellTitleModeDefault { get; set; }
		[DefaultValue(CellTitleMode.NotSet)] public CellTitleMode HeaderTitleModeDefault { get; set; }
		[DefaultValue(SortingAlgorithm.NotSet)] public SortingAlgorithm SortingAlgorithmDefault { get; set; }

		/// <summary>The cell title mode in force: the default's, else never.</summary>
		[Browsable(false)]
		public CellTitleMode CellTitleModeResolved
		{
			// Example: CellTitleModeDefault left at NotSet gives Never; any other value, such as
			// Always, is returned unchanged.
			get { return CellTitleModeDefault == CellTitleMode.NotSet ? CellTitleMode.Never : CellTitleModeDefault; }
		}

		/// <summary>True when the target browser is an up-level Netscape one.</summary>
		public bool IsNetscapeUpLevelBrowser()
		{
			// Only the Netscape target counts; Auto and every other value return false.
			return Browser == BrowserTarget.Netscape;
		}
	}

	/// <summary>The box in which columns are dragged to group the rows by them.</summary>
	public class GroupByBox : SpecialBoxBase
	{
		/// <summary>Which band labels the box shows.</summary>
		[DefaultValue(ShowBandLabels.IntermediateBandsOnly)]
		public ShowBandLabels ShowBandLabels
		{
			// An unset key returns null from ViewState, which maps to IntermediateBandsOnly. The
			// setter stores any value, including the default, so after a set the value always
			// comes from ViewState.
			get { object v = ViewState["ShowBandLabels"]; return v == null ? ShowBandLabels.IntermediateBandsOnly : (ShowBandLabels)v; }
			set { ViewState["ShowBandLabels"] = value; }
		}
	}

	/// <summary>The URLs of the grid's images; an unset one resolves to its default file in the grid's image folder.</summary>
	public class GridImageUrls
	{
		/// <summary>
		/// Used when the layout has no grid, or when the grid's image directory is null or empty.
		/// </summary>
		internal const string DefaultImageDirectory = "/ig_common/images/";
		private readonly UltraGridLayout lo;
		/// <summary>
		/// A StateBag created with false treats key names as case-sensitive, so the getters and
		/// setters must use exactly the same spelling. A key that was never set reads back as null.
		/// </summary>
		private readonly StateBag urls = new StateBag(false);

		internal GridImageUrls(UltraGridLayout lo) { this.lo = lo; }

		/// <summary>
		/// Turns an unset entry into "". The public getter therefore returns "" rather than the
		/// default URL.
		/// </summary>
		private string Get(string name) { return (string)urls[name] ?? ""; }

		private string Resolve(string name)
		{
			string url = Get(name);
			// An empty string counts the same as unset and falls back to the default file.
			return url.Length > 0 ? url : DefaultUrl(lo, name);
		}

		/// <summary>The default file of an image in the grid's image folder.</summary>
		internal static string DefaultUrl(UltraGridLayout lo, string name)
		{
			// Trailing slashes are trimmed so that exactly one slash joins the directory and the
			// file name. The key's first character is lowercased, so the name must not be empty.
			string directory = lo.Grid == null || string.IsNullOrEmpty(lo.Grid.imageDirectory) ? DefaultImageDirectory : lo.Grid.imageDirectory;
			// Example: directory "/images/" with key "CollapseImage" gives
			// "/images/ig_collapseImage.gif".
			return directory.TrimEnd('/') + "/ig_" + char.ToLowerInvariant(name[0]) + name.Substring(1) + ".gif";
		}

		/// <summary>
		/// Stores the value under the same key that RowLabelBlankImageResolved reads, so a URL set
		/// here wins over the default file.
		/// </summary>
		public string RowLabelBlankImage { get { return Get("RowLabelBlankImage"); } set { urls["RowLabelBlankImage"] = value; } }

		/// <summary>
		/// The key is also the basis of the default file name. For example, "SortAscending" with no
		/// stored URL resolves to "/ig_common/images/ig_sortAscending.gif" when the grid sets no
		/// image directory.
		/// </summary>
		internal string CollapseImageResolved { get { return Resolve("CollapseImage"); } }
		internal string ExpandImageResolved { get { return Resolve("ExpandImage"); } }
		internal string CurrentRowImageResolved { get { return Resolve("CurrentRowImage"); } }
		internal string CurrentEditRowImageResolved { get { return Resolve("CurrentEditRowImage"); } }
		internal string NewRowImageResolved { get { return Resolve("NewRowImage"); } }
		internal string BlankImageResolved { get { return Resolve("BlankImage"); } }
		internal string SortAscendingResolved { get { return Resolve("SortAscending"); } }
		internal string SortDescendingResolved { get { return Resolve("SortDescending"); } }
		internal string RowLabelBlankImageResolved { get { return Resolve("RowLabelBlankImage"); } }
		internal string FixedHeaderOnImageResolved { get { return Resolve("FixedHeaderOnImage"); } }
		internal string FixedHeaderOffImageResolved { get { return Resolve("FixedHeaderOffImage"); } }
		internal string FilterImageResolved { get { return Resolve("FilterImage"); } }
		internal string FilterAppliedImageResolved { get { return Resolve("FilterAppliedImage"); } }
		internal string GridCornerImageResolved { get { return Resolve("GridCornerImage"); } }
	}

	/// <summary>An image of the grid: its URL and the text that stands for it.</summary>
	public class GridImage
	{
		internal GridImage(string alternateText) { AlternateText = alternateText; Url = ""; }

		public string Url { get; set; }

		public string AlternateText { get; set; }
	}

	/// <summary>The grid's images with their alternate texts, and the images of the filter conditions.</summary>
	public class GridImages
	{
		private readonly UltraGridLayout lo;
		/// <summary>
		/// Keyed by image name; an entry is added the first time its public property is read.
		/// </summary>
		private readonly System.Collections.Hashtable images = new System.Collections.Hashtable();

		internal GridImages(UltraGridLayout lo) { this.lo = lo; }

		private GridImage Get(string name, string alternateText)
		{
			// The first read creates the image with its default alternate text and an empty Url
			// and stores it. The same object is returned on every later read, so changes made to
			// its Url or AlternateText are kept.
			GridImage image = (GridImage)images[name];
			if (image == null)
				images[name] = image = new GridImage(alternateText);
			return image;
		}

		private string Resolve(string name)
		{
			// Looks up the table without adding to it. An image that was never read, or whose Url
			// is empty, resolves to the default file; for example "FilterEqualsImage" gives
			// "ig_filterEqualsImage.gif" in the image directory.
			GridImage image = (GridImage)images[name];
			return image != null && image.Url.Length > 0 ? image.Url : GridImageUrls.DefaultUrl(lo, name);
		}

		/// <summary>
		/// These use the same keys as the Resolved properties below. That shared key is the only
		/// link between a URL set through one of these images and the resolved value.
		/// </summary>
		public GridImage SortAscendingImage { get { return Get("SortAscendingImage", "Sorted ascending"); } }
		public GridImage SortDescendingImage { get { return Get("SortDescendingImage", "Sorted descending"); } }
		public GridImage ExpandImage { get { return Get("ExpandImage", "Expand row"); } }
		public GridImage CollapseImage { get { return Get("CollapseImage", "Collapse row"); } }
		public GridImage CurrentRowImage { get { return Get("CurrentRowImage", "Current row"); } }
		public GridImage CurrentEditRowImage { get { return Get("CurrentEditRowImage", "Row being edited"); } }
		public GridImage FixedHeaderOnImage { get { return Get("FixedHeaderOnImage", "Unpin column"); } }
		public GridImage FixedHeaderOffImage { get { return Get("FixedHeaderOffImage", "Pin column"); } }
		public GridImage NewRowImage { get { return Get("NewRowImage", "New row"); } }
		public GridImage FilterEqualsImage { get { return Get("FilterEqualsImage", "Equals"); } }
		public GridImage FilterNotEqualsImage { get { return Get("FilterNotEqualsImage", "Does not equal"); } }
		public GridImage FilterLikeImage { get { return Get("FilterLikeImage", "Like"); } }
		public GridImage FilterNotLikeImage { get { return Get("FilterNotLikeImage", "Not like"); } }
		public GridImage FilterLessThanImage { get { return Get("FilterLessThanImage", "Less than"); } }
		public GridImage FilterLessThanEqualsImage { get { return Get("FilterLessThanEqualsImage", "Less than or equal to"); } }
		public GridImage FilterGreaterThanImage { get { return Get("FilterGreaterThanImage", "Greater than"); } }
		public GridImage FilterGreaterThanEqualsImage { get { return Get("FilterGreaterThanEqualsImage", "Greater than or equal to"); } }
		public GridImage FilterStartsWithImage { get { return Get("FilterStartsWithImage", "Starts with"); } }
		public GridImage FilterDoesNotStartWithImage { get { return Get("FilterDoesNotStartWithImage", "Does not start with"); } }
		public GridImage FilterEndsWithImage { get { return Get("FilterEndsWithImage", "Ends with"); } }
		public GridImage FilterDoesNotEndWithImage { get { return Get("FilterDoesNotEndWithImage", "Does not end with"); } }
		public GridImage FilterContainsImage { get { return Get("FilterContainsImage", "Contains"); } }
		public GridImage FilterDoesNotContainImage { get { return Get("FilterDoesNotContainImage", "Does not contain"); } }

		internal string FilterEqualsImageResolved { get { return Resolve("FilterEqualsImage"); } }
		internal string FilterNotEqualsImageResolved { get { return Resolve("FilterNotEqualsImage"); } }
		internal string FilterLikeImageResolved { get { return Resolve("FilterLikeImage"); } }
		internal string FilterNotLikeImageResolved { get { return Resolve("FilterNotLikeImage"); } }
		internal string FilterLessThanImageResolved { get { return Resolve("FilterLessThanImage"); } }
		internal string FilterLessThanEqualsImageResolved { get { return Resolve("FilterLessThanEqualsImage"); } }
		internal string FilterGreaterThanImageResolved { get { return Resolve("FilterGreaterThanImage"); } }
		internal string FilterGreaterThanEqualsImageResolved { get { return Resolve("FilterGreaterThanEqualsImage"); } }
		internal string FilterStartsWithImageResolved { get { return Resolve("FilterStartsWithImage"); } }
		internal string FilterDoesNotStartWithImageResolved { get { return Resolve("FilterDoesNotStartWithImage"); } }
		internal string FilterEndsWithImageResolved { get { return Resolve("FilterEndsWithImage"); } }
		internal string FilterDoesNotEndWithImageResolved { get { return Resolve("FilterDoesNotEndWithImage"); } }
		internal string FilterContainsImageResolved { get { return Resolve("FilterContainsImage"); } }
		internal string FilterDoesNotContainImageResolved { get { return Resolve("FilterDoesNotContainImage"); } }
	}

	/// <summary>The texts of the filter conditions and the CSS classes of the filter elements.</summary>
	public class FilterOptions
	{
		private readonly UltraGridLayout lo;

		/// <summary>
		/// The layout is kept only for the CSS class name lookups below; the condition texts start
		/// as these English strings and can be replaced freely.
		/// </summary>
		internal FilterOptions(UltraGridLayout lo)
		{
			this.lo = lo;
			EqualsString = "Equals";
			NotEqualsString = "Does not equal";
			LikeString = "Like";
			NotLikeString = "Not like";
			LessThanString = "Less than";
			LessThanOrEqualsString = "Less than or equal to";
			GreaterThanString = "Greater than";
			GreaterThanOrEqualsString = "Greater than or equal to";
			StartsWithString = "Starts with";
			DoesNotStartWithString = "Does not start with";
			EndsWithString = "Ends with";
			DoesNotEndWithString = "Does not end with";
			ContainsString = "Contains";
			DoesNotContainString = "Does not contain";
		}

		public string EqualsString { get; set; }
		public string NotEqualsString { get; set; }
		public string LikeString { get; set; }
		public string NotLikeString { get; set; }
		public string LessThanString { get; set; }
		public string LessThanOrEqualsString { get; set; }
		public string GreaterThanString { get; set; }
		public string GreaterThanOrEqualsString { get; set; }
		public string StartsWithString { get; set; }
		public string DoesNotStartWithString { get; set; }
		public string EndsWithString { get; set; }
		public string DoesNotEndWithString { get; set; }
		public string ContainsString { get; set; }
		public string DoesNotContainString { get; set; }

		/// <summary>
		/// Each of these returns "igg_" followed by the role name, for example "igg_FilterRow",
		/// when the layout has a grid and its web agent has app styling on. Otherwise it returns
		/// "".
		/// </summary>
		internal string GetFilterDropDownClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterDropDown); }
		internal string GetFilterHighlightRowClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterHighlightRow); }
		internal string GetFilterRowClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterRow); }
		internal string GetFilterOperandDropDownClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterOperandDropDown); }
		internal string GetFilterOperandItemClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterOperandItem); }
		internal string GetFilterOperandItemHoverClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterOperandItemHover); }
		internal string GetFilterOperandButtonClassName() { return lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.FilterOperandButton); }
	}
}

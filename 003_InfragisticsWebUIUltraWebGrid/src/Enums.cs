using System;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>How far the grid's data can be changed on the client.</summary>
	public enum ReadOnly { NotSet, DisplayOnly, Total }

	/// <summary>How the grid's rows are loaded.</summary>
	public enum LoadOnDemand { NotSet, Xml }

	/// <summary>Where columns can be moved.</summary>
	public enum AllowColumnMoving { NotSet, OnClient, OnServer }

	/// <summary>How the bands are shown.</summary>
	public enum ViewType { NotSet, OutlookGroupBy }

	/// <summary>Which band labels the group-by box shows.</summary>
	public enum ShowBandLabels { All, AllWithGroupByColumnsOnly, IntermediateBandsOnly, None }

	/// <summary>Which rows a column filter applies to.</summary>
	public enum RowFilterMode { NotSet, AllRowsInBand, SiblingRowsOnly }

	/// <summary>The browser that the markup is rendered for.</summary>
	public enum BrowserTarget { Auto, IE5, IE6, Netscape }

	/// <summary>The browser level the grid renders for.</summary>
	public enum BrowserLevel { Auto, Xml }

	/// <summary>The document type that the page declares.</summary>
	public enum RenderDtdType { NotSet, Unknown, DefaultMissing, Other, Html40Transitional, Html40Frameset, Html40Strict, Xhtml10Transitional, Xhtml11Strict }

	/// <summary>The kind of an XML HTTP request from the client.</summary>
	public enum XmlHTTPRequestType { NotSet }

	/// <summary>How the grid is bound to its data.</summary>
	public enum BindingOption { NotSet }

	/// <summary>How the pager renders its page links.</summary>
	public enum PagerStyleMode { Numeric, PrevNext, CustomLabels, QuickPages, ComboBox }

	/// <summary>Where the pager is shown.</summary>
	public enum PagerAppearance { Bottom, Top, Both }

	/// <summary>The horizontal alignment of the pager.</summary>
	public enum PagerAlignment { Left, Center, Right }

	/// <summary>Where a special box is shown.</summary>
	public enum BoxLocation { Top, Bottom }

	/// <summary>How the add-new box shows its buttons.</summary>
	public enum AddNewBoxView { Full, Compact }

	public enum AllowAddNew { NotSet }
	public enum AllowSizing { NotSet }
	public enum AllowDelete { NotSet }
	public enum AllowSorting { NotSet }
	public enum AllowUpdate { NotSet }
	public enum CellClickAction { NotSet }
	public enum Expandable { NotSet }
	public enum HeaderClickAction { NotSet }
	public enum SelectType { NotSet }
	public enum RowSelectors { NotSet }
	public enum StationaryMargins { No }
	public enum TabDirection { NotSet }
	public enum FixedHeaderIndicator { NotSet }
	public enum FixedColumnScrollType { NotSet }
	public enum TableLayout { Auto }
	public enum RowNumbering { NotSet }
	public enum XmlLoadOnDemandType { NotSet }
	public enum CellTitleMode { NotSet, Never }
	public enum SortingAlgorithm { NotSet }

	/// <summary>The comparison a filter condition makes; the numbers are those the client sends.</summary>
	public enum FilterComparisionOperator
	{
		Equals, NotEquals, Like, NotLike, LessThan, LessThanOrEqual, GreaterThan, GreaterThanOrEqual,
		StartsWith, DoesNotStartWith, EndsWith, DoesNotEndWith, Contains, DoesNotContain, Empty, NotEmpty
	}

	/// <summary>The filter conditions that the client shows in column headers.</summary>
	public static class AppliedFilters
	{
		public enum Condition
		{
			Equals, NotEquals, Like, NotLike, LessThan, LessThanEquals, GreaterThan, GreaterThanEquals,
			StartsWith, NotStartsWith, EndsWith, NotEndsWith, Contains, NotContains
		}
	}

	/// <summary>The roles that the application styling gives CSS classes to.</summary>
	public enum GridStyleRole
	{
		Item, Alt, Edit, Footer, Header, Label, ExpArea, GrpItem, Sel, SelGrp, SelHeader,
		ActiveBorderTopBottom, ActiveBorderLeft, ActiveBorderRight, AddNewBtn, PagerArea, DropDown, PageLink, PageCurrent,
		FilterDropDown, FilterHighlightRow, FilterRow, FilterOperandDropDown, FilterOperandItem, FilterOperandItemHover, FilterOperandButton
	}

	/// <summary>The priorities at which styles are registered with the application styling.</summary>
	internal static class GridStyleReservedOn
	{
		internal const int ItemSpecial = 100;
	}

	public delegate void FilterPopulatingEventHandler(object sender, EventArgs e);
	public delegate void FilterPopulatedEventHandler(object sender, EventArgs e);
	public delegate void RowFilterApplyingEventHandler(object sender, EventArgs e);
	public delegate void RowFilterAppliedEventHandler(object sender, EventArgs e);
	public delegate void ActiveCellChangeEventHandler(object sender, EventArgs e);
	public delegate void ActiveRowChangeEventHandler(object sender, EventArgs e);
	public delegate void AddRowEventHandler(object sender, EventArgs e);
	public delegate void AddRowBatchEventHandler(object sender, EventArgs e);
	public delegate void ClickCellButtonEventHandler(object sender, EventArgs e);
	public delegate void ClickEventHandler(object sender, EventArgs e);
	public delegate void CollapseRowEventHandler(object sender, EventArgs e);
	public delegate void ColumnMoveEventHandler(object sender, EventArgs e);
	public delegate void ColumnSizeChangeEventHandler(object sender, EventArgs e);
	public delegate void DeleteRowEventHandler(object sender, EventArgs e);
	public delegate void DeleteRowBatchEventHandler(object sender, EventArgs e);
	public delegate void ExpandRowEventHandler(object sender, EventArgs e);
	public delegate void GroupColumnEventHandler(object sender, EventArgs e);
	public delegate void InitializeBandEventHandler(object sender, EventArgs e);
	public delegate void InitializeDataSourceEventHandler(object sender, EventArgs e);
	public delegate void XmlHTTPRequestEventHandler(object sender, EventArgs e);
	public delegate void InitializeFooterEventHandler(object sender, EventArgs e);
	public delegate void InitializeLayoutEventHandler(object sender, EventArgs e);
	public delegate void InitializeRowEventHandler(object sender, EventArgs e);
	public delegate void InitializeGroupByRowEventHandler(object sender, EventArgs e);
	public delegate void MoveRowEventHandler(object sender, EventArgs e);
	public delegate void PageIndexChangedEventHandler(object sender, EventArgs e);
	public delegate void RowSizeChangeEventHandler(object sender, EventArgs e);
	public delegate void SelectedCellsChangeEventHandler(object sender, EventArgs e);
	public delegate void SelectedColumnsChangeEventHandler(object sender, EventArgs e);
	public delegate void SelectedRowsChangeEventHandler(object sender, EventArgs e);
	public delegate void SortColumnEventHandler(object sender, EventArgs e);
	public delegate void UnGroupColumnEventHandler(object sender, EventArgs e);
	public delegate void UpdateGridEventHandler(object sender, EventArgs e);
	public delegate void UpdateCellEventHandler(object sender, EventArgs e);
	public delegate void UpdateCellBatchEventHandler(object sender, EventArgs e);
	public delegate void UpdateRowEventHandler(object sender, EventArgs e);
	public delegate void UpdateRowBatchEventHandler(object sender, EventArgs e);
	public delegate void DemandLoadEventHandler(object sender, EventArgs e);
	public delegate void TemplatedColumnRestoredEventHandler(object sender, EventArgs e);
	public delegate void ItemCommandEventHandler(object sender, EventArgs e);
}

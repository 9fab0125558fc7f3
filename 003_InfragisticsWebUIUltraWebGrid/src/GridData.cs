using System;
using System.Collections;
using System.Collections.Generic;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>A level of the grid's hierarchy: its columns and its filters.</summary>
	public class UltraGridBand
	{
		private ColumnsCollection columns;
		private ColumnFiltersCollection columnFilters;

		/// <summary>The layout the band belongs to.</summary>
		public UltraGridLayout Layout { get; set; }

		public ColumnsCollection Columns
		{
			get
			{
				if (columns == null)
				{
					columns = new ColumnsCollection();
					columns.setBand(this);
				}
				return columns;
			}
		}

		/// <summary>The band's position in the layout's bands.</summary>
		public int Index { get { return Layout == null ? 0 : Layout.Bands.IndexOf(this); } }

		public AllowColumnMoving AllowColumnMoving { get; set; }

		public string DataKeyField { get; set; }

		/// <summary>Which rows this band's column filters apply to.</summary>
		public RowFilterMode RowFilterMode { get; set; }

		/// <summary>The row filter mode in force: the band's own, else all rows of the band.</summary>
		public RowFilterMode RowFilterModeResolved
		{
			get { return RowFilterMode == RowFilterMode.NotSet ? RowFilterMode.AllRowsInBand : RowFilterMode; }
		}

		/// <summary>The filters that apply to all rows of the band.</summary>
		public ColumnFiltersCollection ColumnFilters
		{
			get
			{
				if (columnFilters == null)
					columnFilters = new ColumnFiltersCollection();
				return columnFilters;
			}
		}
	}

	/// <summary>The bands of a layout.</summary>
	public class BandsCollection : IEnumerable
	{
		private readonly ArrayList items = new ArrayList();

		/// <summary>The layout that owns the bands.</summary>
		public UltraGridLayout Lo { get; set; }

		public int Count { get { return items.Count; } }

		public UltraGridBand this[int index] { get { return (UltraGridBand)items[index]; } }

		public int Add(UltraGridBand band)
		{
			band.Layout = Lo;
			return items.Add(band);
		}

		public int IndexOf(UltraGridBand band) { return items.IndexOf(band); }

		public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
	}

	/// <summary>A column of a band.</summary>
	public class UltraGridColumn
	{
		private ListItemCollection validators;
		private ColumnsCollection primaryCollection;

		/// <summary>The name of the column's .NET data type, such as System.Int32.</summary>
		public string DataType { get; set; }

		public bool IsGroupByColumn { get; set; }

		public bool MergeCells { get; set; }

		/// <summary>The ids of the page's validators that check this column's cells.</summary>
		public ListItemCollection Validators
		{
			get
			{
				if (validators == null)
					validators = new ListItemCollection();
				return validators;
			}
		}

		public bool HasValidators { get { return validators != null && validators.Count > 0; } }

		/// <summary>The band the column belongs to.</summary>
		public UltraGridBand Band { get { return primaryCollection == null ? null : primaryCollection.Band; } }

		/// <summary>The column's position in its band.</summary>
		public int Index { get { return primaryCollection == null ? -1 : primaryCollection.IndexOf(this); } }

		internal void setPrimaryCollection(ColumnsCollection columns)
		{
			primaryCollection = columns;
		}
	}

	/// <summary>The columns of a band.</summary>
	public class ColumnsCollection : IEnumerable
	{
		private readonly ArrayList items = new ArrayList();

		public UltraGridBand Band { get; private set; }

		public int Count { get { return items.Count; } }

		public UltraGridColumn this[int index] { get { return (UltraGridColumn)items[index]; } }

		public int Add(UltraGridColumn column)
		{
			column.setPrimaryCollection(this);
			return items.Add(column);
		}

		public int IndexOf(UltraGridColumn column) { return items.IndexOf(column); }

		public IEnumerator GetEnumerator() { return items.GetEnumerator(); }

		internal void setBand(UltraGridBand band)
		{
			Band = band;
		}

		/// <summary>Called when the grid initializes: each column takes this collection as its own.</summary>
		internal void OnInit()
		{
			foreach (UltraGridColumn column in items)
				column.setPrimaryCollection(this);
		}
	}

	/// <summary>A row of the grid: its cells and its child rows.</summary>
	public class UltraGridRow
	{
		private RowsCollection rows;
		private readonly List<UltraGridCell> cells = new List<UltraGridCell>();

		/// <summary>The rows collection that holds this row.</summary>
		internal RowsCollection ParentCollection { get; set; }

		public int Index { get { return ParentCollection == null ? -1 : ParentCollection.IndexOf(this); } }

		public UltraGridRow ParentRow { get { return ParentCollection == null ? null : ParentCollection.ParentRow; } }

		public UltraGridBand Band { get { return ParentCollection == null ? null : ParentCollection.Band; } }

		/// <summary>The child rows.</summary>
		public RowsCollection Rows
		{
			get
			{
				if (rows == null)
					rows = new RowsCollection(this);
				return rows;
			}
		}

		/// <summary>The row's cells, one per column of its band.</summary>
		public List<UltraGridCell> Cells { get { return cells; } }

		/// <summary>The cell of a column, created when first asked for.</summary>
		public UltraGridCell GetCell(UltraGridColumn column)
		{
			while (cells.Count <= column.Index)
				cells.Add(new UltraGridCell());
			return cells[column.Index];
		}
	}

	/// <summary>A cell of a row.</summary>
	public class UltraGridCell
	{
		private object cellValue;

		/// <summary>The value; setting it marks the cell as changed.</summary>
		public object Value
		{
			get { return cellValue; }
			set { cellValue = value; DataChanged = true; }
		}

		/// <summary>True when the value was changed since the cell was loaded.</summary>
		public bool DataChanged { get; set; }
	}

	/// <summary>A collection of rows: the grid's top rows or a row's child rows.</summary>
	public class RowsCollection : IEnumerable
	{
		private readonly ArrayList items = new ArrayList();
		private ColumnFiltersCollection columnFilters;

		public RowsCollection() { }

		internal RowsCollection(UltraGridRow parentRow) { ParentRow = parentRow; }

		public UltraGridRow ParentRow { get; private set; }

		private UltraGridBand band;

		/// <summary>The band of the rows: set for the top rows, else the band after the parent row's.</summary>
		public UltraGridBand Band
		{
			get
			{
				if (band == null && ParentRow != null && ParentRow.Band != null && ParentRow.Band.Layout != null)
				{
					BandsCollection bands = ParentRow.Band.Layout.Bands;
					int next = ParentRow.Band.Index + 1;
					if (next < bands.Count)
						band = bands[next];
				}
				return band;
			}
			set { band = value; }
		}

		public int Count { get { return items.Count; } }

		public UltraGridRow this[int index] { get { return (UltraGridRow)items[index]; } }

		public int Add(UltraGridRow row)
		{
			row.ParentCollection = this;
			return items.Add(row);
		}

		public int IndexOf(UltraGridRow row) { return items.IndexOf(row); }

		public IEnumerator GetEnumerator() { return items.GetEnumerator(); }

		/// <summary>The filters that apply to these rows only.</summary>
		public ColumnFiltersCollection ColumnFilters
		{
			get
			{
				if (columnFilters == null)
					columnFilters = new ColumnFiltersCollection();
				return columnFilters;
			}
		}

		internal void setColumnFilters(ColumnFiltersCollection filters)
		{
			columnFilters = filters;
		}
	}

	/// <summary>The filters of a set of rows, one per column.</summary>
	public class ColumnFiltersCollection
	{
		private readonly ArrayList items = new ArrayList();

		/// <summary>The filter of a column, or null when the column has none.</summary>
		public ColumnFilter GetFilterByColumn(UltraGridColumn column)
		{
			foreach (ColumnFilter filter in items)
				if (filter.Column == column)
					return filter;
			return null;
		}

		/// <summary>Adds an empty filter for a column.</summary>
		public ColumnFilter Add(UltraGridColumn column)
		{
			ColumnFilter filter = new ColumnFilter(column);
			items.Add(filter);
			return filter;
		}
	}

	/// <summary>The filter of a column: its conditions.</summary>
	public class ColumnFilter
	{
		private readonly FilterConditionsCollection conditions = new FilterConditionsCollection();

		public ColumnFilter(UltraGridColumn column) { Column = column; }

		public UltraGridColumn Column { get; private set; }

		public FilterConditionsCollection FilterConditions { get { return conditions; } }
	}

	/// <summary>The conditions of a column filter.</summary>
	public class FilterConditionsCollection
	{
		private readonly ArrayList items = new ArrayList();

		public FilterCondition this[int index] { get { return (FilterCondition)items[index]; } }

		public FilterCondition Add(FilterComparisionOperator comparisonOperator, object compareValue)
		{
			FilterCondition condition = new FilterCondition(comparisonOperator, compareValue);
			items.Add(condition);
			return condition;
		}
	}

	/// <summary>A comparison that a row's cell must pass.</summary>
	public class FilterCondition
	{
		public FilterCondition(FilterComparisionOperator comparisonOperator, object compareValue)
		{
			ComparisonOperator = comparisonOperator;
			CompareValue = compareValue;
		}

		public FilterComparisionOperator ComparisonOperator { get; set; }

		public object CompareValue { get; set; }
	}

	/// <summary>A changed cell of a column and the value it was changed to, as the page validators check it.</summary>
	internal class ChangedCellPair
	{
		internal ChangedCellPair(UltraGridCell cell) { Cell = cell; ChangedValue = cell.Value; }

		internal UltraGridCell Cell { get; private set; }

		internal object ChangedValue { get; private set; }
	}

	/// <summary>The rows selected on the client.</summary>
	public class SelectedRowsCollection { }

	/// <summary>The cells selected on the client.</summary>
	public class SelectedCellsCollection { }

	/// <summary>The columns selected on the client.</summary>
	public class SelectedColsCollection { }

	/// <summary>The items of a value list.</summary>
	public class ValueListItemsCollection { }
}

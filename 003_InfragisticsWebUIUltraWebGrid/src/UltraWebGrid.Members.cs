using System;
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel.Design;
using System.Web.UI;
using System.Xml;
using System.Xml.XPath;
using Infragistics.WebUI.CalcEngine;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>The members of UltraWebGrid that its other parts call.</summary>
	public partial class UltraWebGrid
	{
		/// <summary>The bands of the display layout.</summary>
		public BandsCollection Bands { get { return DisplayLayout.Bands; } }

		/// <summary>The top rows of the display layout.</summary>
		public RowsCollection Rows { get { return DisplayLayout.Rows; } }

		/// <summary>True when the grid is hosted by a designer.</summary>
		internal bool IsDesign { get { return Site != null && Site.DesignMode; } }

		internal GridWebAgent WebAgent
		{
			get
			{
				if (webAgent == null)
					webAgent = new GridWebAgent();
				return webAgent;
			}
		}

		/// <summary>True while the grid answers an XML HTTP request of its client.</summary>
		internal bool IsXmlHttpRequest { get { return isXmlHttpRequest; } }

		internal bool DropDownCombo { get { return dropDownCombo; } }

		internal string BoundDataSourceID
		{
			get { return boundDataSourceID; }
			set { boundDataSourceID = value; }
		}

		/// <summary>
		/// The column that a client-side column id names: the band index and the column index joined by
		/// '_' ("1_2" is the third column of the second band); null when there is no such column.
		/// </summary>
		internal UltraGridColumn ResolveColumnLevel(string level)
		{
			string[] parts = level.Split('_');
			int band, column;
			if (parts.Length < 2 || !int.TryParse(parts[0], out band) || !int.TryParse(parts[parts.Length - 1], out column))
				return null;
			if (band < 0 || band >= Bands.Count || column < 0 || column >= Bands[band].Columns.Count)
				return null;
			return Bands[band].Columns[column];
		}

		/// <summary>The next changed cell of a column after the given one (from the first when null).</summary>
		internal ChangedCellPair GetChangedPostBackValue(UltraGridColumn column, UltraGridCell after)
		{
			bool passed = after == null;
			foreach (UltraGridRow row in RowsOfBand(Rows, column.Band))
			{
				UltraGridCell cell = row.GetCell(column);
				if (!passed)
					passed = cell == after;
				else if (cell.DataChanged)
					return new ChangedCellPair(cell);
			}
			return null;
		}

		private static IEnumerable RowsOfBand(RowsCollection rows, UltraGridBand band)
		{
			ArrayList found = new ArrayList();
			foreach (UltraGridRow row in rows)
			{
				if (row.Band == band)
					found.Add(row);
				else
					found.AddRange((ICollection)RowsOfBand(row.Rows, band));
			}
			return found;
		}

		/// <summary>Sets the pager's page count from the rows there are and the page size.</summary>
		internal void CalculatePageCount()
		{
			Pager pager = DisplayLayout.Pager;
			int rows = Math.Max(serverRowsLength, Rows.Count);
			pager.PageCount = Math.Max(1, (rows + pager.PageSize - 1) / pager.PageSize);
		}

		internal bool InitializeDataSourceHandled()
		{
			return initializeDataSourceHandler != null;
		}

		/// <summary>Raises InitializeDataSource; true when a handler took it.</summary>
		internal bool OnInitializeDataSource()
		{
			if (initializeDataSourceHandler == null)
				return false;
			initializeDataSourceHandler(this, EventArgs.Empty);
			return true;
		}

		/// <summary>Tells the designer that hosts the grid that it changed.</summary>
		internal void RaiseComponentChanged()
		{
			if (!IsDesign || insideOfRaiseComponentChange)
				return;
			insideOfRaiseComponentChange = true;
			try
			{
				IComponentChangeService changes = (IComponentChangeService)Site.GetService(typeof(IComponentChangeService));
				if (changes != null)
					changes.OnComponentChanged(this, null, null, null);
			}
			finally
			{
				insideOfRaiseComponentChange = false;
			}
		}

		/// <summary>Finds the page's calc manager, when there is one, and registers with it.</summary>
		internal void FindCalcManagerAndRegisterWithIt()
		{
			if (calcManager == null && Page != null)
				calcManager = FindCalcManager(Page);
			if (calcManager != null)
				RegisterWithCalcManager();
		}

		private static IUltraCalcManager FindCalcManager(Control parent)
		{
			foreach (Control control in parent.Controls)
			{
				IUltraCalcManager found = control as IUltraCalcManager ?? FindCalcManager(control);
				if (found != null)
					return found;
			}
			return null;
		}

		internal void RegisterWithCalcManager()
		{
			lastCalcManagerGridRegisteredTo = calcManager;
		}

		protected override void CreateControlHierarchy(bool useDataSource) { }

		protected override void PrepareControlHierarchy() { }

		bool IPostBackDataHandler.LoadPostData(string postDataKey, NameValueCollection postCollection)
		{
			bLoadedPostData = true;
			return false;
		}

		void IPostBackDataHandler.RaisePostDataChangedEvent() { }

		/// <summary>Handles the pager's post back, "Page:" and the page number: that page becomes current.</summary>
		void IPostBackEventHandler.RaisePostBackEvent(string eventArgument)
		{
			int page;
			if (eventArgument != null && eventArgument.StartsWith("Page:") && int.TryParse(eventArgument.Substring(5), out page))
			{
				bInsidePageChange = true;
				DisplayLayout.Pager.CurrentPageIndex = page;
				if (pageIndexChangedHandler != null)
					pageIndexChangedHandler(this, EventArgs.Empty);
				bInsidePageChange = false;
			}
		}

		void ICallbackEventHandler.RaiseCallbackEvent(string eventArgument)
		{
			isXmlHttpRequest = true;
			_eventArguments = eventArgument;
		}

		string ICallbackEventHandler.GetCallbackResult()
		{
			return string.Empty;
		}

		/// <summary>A navigator over the grid's rows: a Rows element with a Row element for each row.</summary>
		XPathNavigator IXPathNavigable.CreateNavigator()
		{
			XmlDocument doc = new XmlDocument();
			XmlElement root = doc.CreateElement("Rows");
			doc.AppendChild(root);
			AppendRows(root, Rows);
			return doc.CreateNavigator();
		}

		private static void AppendRows(XmlElement parent, RowsCollection rows)
		{
			foreach (UltraGridRow row in rows)
			{
				XmlElement element = parent.OwnerDocument.CreateElement("Row");
				parent.AppendChild(element);
				for (int i = 0; i < row.Cells.Count; i++)
				{
					XmlElement cell = parent.OwnerDocument.CreateElement("Cell");
					cell.InnerText = Convert.ToString(row.Cells[i].Value);
					element.AppendChild(cell);
				}
				if (row.Rows.Count > 0)
				{
					XmlElement children = parent.OwnerDocument.CreateElement("Rows");
					element.AppendChild(children);
					AppendRows(children, row.Rows);
				}
			}
		}
	}
}

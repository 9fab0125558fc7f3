// A page author's part with the web grid: the grid itself is licensed and refuses to be created
// without a licence; the settings objects it would own are configured on their own and printed.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Web.UI.WebControls;
using Infragistics.WebUI.UltraWebGrid;

static class Program
{
	/// <summary>
	/// Each path that finishes returns 0. A LicenseException from the grid is caught, so the
	/// settings objects below are still built and printed.
	/// </summary>
	static int Main()
	{
		try
		{
			// The new grid is not kept. Only whether its constructor throws matters here.
			new UltraWebGrid("OrdersGrid");
			Console.WriteLine("grid created");
		}
		catch (LicenseException e)
		{
			Console.WriteLine("grid refused: " + e.Message);
		}

		// Each settings object below is created on its own, with no grid to hold it.
		Pager pager = new Pager();
		pager.AllowPaging = true;
		pager.PageSize = 25;
		pager.StyleMode = PagerStyleMode.QuickPages;
		pager.QuickPages = 3;
		pager.Alignment = PagerAlignment.Center;
		pager.Pattern = "Page [currentpageindex] of [pagecount]: [default]";
		// PrevText and NextText are never set here, so these print the pager's own starting
		// values.
		Console.WriteLine("pager: paging {0}, {1} rows a page, {2} ({3} pages each side), {4}, pattern \"{5}\", prev/next \"{6}\"/\"{7}\"",
			pager.AllowPaging, pager.PageSize, pager.StyleMode, pager.QuickPages, pager.Alignment, pager.Pattern, pager.PrevText, pager.NextText);

		AddNewBox addNew = new AddNewBox();
		addNew.Prompt = "New order:";
		addNew.Location = BoxLocation.Top;
		addNew.View = AddNewBoxView.Compact;
		addNew.ButtonStyle.BackColor = Color.LightGray;
		addNew.ButtonConnectorStyle = BorderStyle.Dotted;
		// Hidden is likewise printed without being set.
		Console.WriteLine("add-new box: \"{0}\" at the {1}, {2} view, buttons {3}, connectors {4}, hidden {5}",
			addNew.Prompt, addNew.Location, addNew.View, addNew.ButtonStyle.BackColor.Name, addNew.ButtonConnectorStyle, addNew.Hidden);

		ClientSideEvents events = new ClientSideEvents();
		events.CellClickHandler = "orders_CellClick";
		events.BeforeRowDeletedHandler = "orders_ConfirmDelete";
		events.AfterRowInsertHandler = "orders_RowAdded";
		Console.WriteLine("client-side events: cell click {0}, before row deleted {1}, after row insert {2}",
			events.CellClickHandler, events.BeforeRowDeletedHandler, events.AfterRowInsertHandler);

		ActivationObject activation = new ActivationObject();
		activation.BorderColor = Color.Navy;
		activation.BorderStyle = BorderStyle.Dashed;
		activation.BorderWidth = Unit.Pixel(2);
		// Only the left side gets its own color. The overall BorderColor set above is printed
		// beside it.
		activation.BorderDetails.ColorLeft = Color.Red;
		// AllowActivation is read without being set, so it shows its starting value.
		Console.WriteLine("activation border: allowed {0}, {1} {2} {3}, left side {4}",
			activation.AllowActivation, activation.BorderWidth, activation.BorderStyle, activation.BorderColor.Name, activation.BorderDetails.ColorLeft.Name);
		return 0;
	}
}

namespace Infragistics.WebUI.UltraWebGrid
{
	internal partial class RenderDHTMLGrid : GridRendererBase
	{
		internal RenderDHTMLGrid(UltraGridLayout lo) : base(lo) { }
	}
}

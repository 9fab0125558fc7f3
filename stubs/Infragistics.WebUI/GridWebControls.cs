// Stand-in for the vendor's web-controls assembly (namespace Infragistics.WebUI.WebControls), the part
// that the web grid (003) names.
namespace Infragistics.WebUI.WebControls
{
	/// <summary>A control that resolves its image folder.</summary>
	public partial interface IProvideImageDirectoryResolution { }
}

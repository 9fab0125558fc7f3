// Stand-in for the vendor's calc-engine assembly (namespace Infragistics.WebUI.CalcEngine):
// only the types that the web grid (003) names.
namespace Infragistics.WebUI.CalcEngine
{
	/// <summary>A control whose values take part in a calc manager's formulas.</summary>
	public partial interface IUltraCalcParticipant { }

	/// <summary>The page's calc manager.</summary>
	public partial interface IUltraCalcManager { }
}

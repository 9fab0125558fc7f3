// Stand-in for the vendor's web design-time assembly (namespace Infragistics.WebUI.Design), the part
// that the web grid (003) calls: only those members, written from the grid's callers.
using System;

namespace Infragistics.WebUI.Design
{
	/// <summary>The XML namespace that the markup editor's IntelliSense uses for the control.</summary>
	[AttributeUsage(AttributeTargets.Class)]
	public partial class IntellisenseTargetNamespaceAttribute : Attribute
	{
		public IntellisenseTargetNamespaceAttribute(string targetNamespace) { }
	}

	/// <summary>Whether editing the property switches the designer to the design view.</summary>
	[AttributeUsage(AttributeTargets.Property)]
	public partial class SwitchToDesignViewAttribute : Attribute
	{
		public SwitchToDesignViewAttribute(bool switchToDesignView) { }
	}

	/// <summary>A control that gives the designer its own design-time markup.</summary>
	public partial interface IProvideDesignTimeHtml { }
}

// Stand-in for the vendor's web design-time assembly (namespace Infragistics.WebUI.Design):
// only the members that the files call, written from their callers.
using System;
using System.ComponentModel;

namespace Infragistics.WebUI.Design
{
	/// <summary>A property description named by a resource key; without the vendor's strings the key is the text.</summary>
	[AttributeUsage(AttributeTargets.All)]
	public partial class LocalizedDescriptionAttribute : DescriptionAttribute
	{
		public LocalizedDescriptionAttribute(string key) : base(key) { }
	}

	/// <summary>A property category named by a resource key; without the vendor's strings the key is the text.</summary>
	[AttributeUsage(AttributeTargets.All)]
	public partial class LocalizedCategoryAttribute : CategoryAttribute
	{
		public LocalizedCategoryAttribute(string key) : base(key) { }
	}

	/// <summary>Names the arguments that a client-side event handler receives.</summary>
	[AttributeUsage(AttributeTargets.Property)]
	public partial class ClientSideEventArgumentsAttribute : Attribute
	{
		public ClientSideEventArgumentsAttribute(string arguments) { }
	}

	/// <summary>A control that hands its client-side events to the design-time event editor.</summary>
	public interface IGetClientSideEvents
	{
		object GetClientSideEvents();
		string GetClientSideControlName();
	}

	/// <summary>Design-time editor of a file path property: the framework's URL picker.</summary>
	public partial class FilePathUIEditor : System.Web.UI.Design.UrlEditor
	{
	}
}

// Stand-in for the vendor's shared web assembly (namespace Infragistics.WebUI.Shared):
// only the members that the files call, written from their callers.
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.Shared
{
	/// <summary>A web style that can start tracking its view state at once and tell the designer of changes.</summary>
	public partial class Style : System.Web.UI.WebControls.Style
	{
		public Style() { }

		public Style(bool trackViewState)
		{
			if (trackViewState)
				((IStateManager)this).TrackViewState();
		}

		/// <summary>Clears the style (the files only clear it all).</summary>
		public void Reset(bool all)
		{
			Reset();
		}

		/// <summary>True when the style holds any setting.</summary>
		public static bool HasData(Style style)
		{
			return style != null && !style.IsEmpty;
		}

		/// <summary>True when the style holds any setting, its size included (the files only ask with the size).</summary>
		public static bool HasData(Style style, bool withSize)
		{
			return HasData(style);
		}

		/// <summary>Names the component and its property that hold this style; the notices go through UpdateDesigner.</summary>
		public void SetDesignerOwner(object owner, string propertyName)
		{
		}

		/// <summary>Tells the designer hosting the component that the named property changed.</summary>
		public static void UpdateDesigner(object owner, string propertyName)
		{
			IComponent component = owner as IComponent;
			if (component == null || component.Site == null || !component.Site.DesignMode)
				return;
			IComponentChangeService changes = component.Site.GetService(typeof(IComponentChangeService)) as IComponentChangeService;
			if (changes != null)
				changes.OnComponentChanged(component, TypeDescriptor.GetProperties(component)[propertyName], null, null);
		}
	}

	/// <summary>Base of a control's render properties: the settings objects' view state bag and the product version.</summary>
	public abstract partial class RenderPropsBase : WebComponentBase
	{
		/// <summary>The product version, as the assembly references state it.</summary>
		public static readonly string VersionString = "7.1.20071.1045";

		/// <summary>The client-side name of the control.</summary>
		public string Name { get; set; }

		/// <summary>The unique id of the control on its page.</summary>
		public string UniqueID { get; set; }

		/// <summary>The path and name of the control's script file.</summary>
		public string JavaScriptFileName
		{
			get { object o = ViewState["JavaScriptFileName"]; return o is string ? (string)o : ""; }
			set { ViewState["JavaScriptFileName"] = value; }
		}

		/// <summary>The path and name of the script file common to the controls.</summary>
		public string JavaScriptFileNameCommon
		{
			get { object o = ViewState["JavaScriptFileNameCommon"]; return o is string ? (string)o : ""; }
			set { ViewState["JavaScriptFileNameCommon"] = value; }
		}

		/// <summary>Whether the control renders in compact form.</summary>
		public bool CompactRendering
		{
			get { object o = ViewState["CompactRendering"]; return o is bool ? (bool)o : true; }
			set { ViewState["CompactRendering"] = value; }
		}
	}

	/// <summary>Base of the renderers: writes markup to a text writer.</summary>
	public abstract partial class RendererBase
	{
		protected TextWriter output = new StringWriter();
		protected string newLine = "\n";
		protected int indent;

		public abstract void VisitObjects(HtmlTextWriter o);

		/// <summary>Writes text.</summary>
		protected void w(string s) { output.Write(s); }

		/// <summary>Writes text on a new, indented line.</summary>
		protected void iw(string s)
		{
			output.Write(newLine);
			output.Write(new string('\t', indent));
			output.Write(s);
		}

		/// <summary>The CSS declarations of a font (the grid's renderer writes fonts with it too).</summary>
		public static string WriteFont(FontInfo font, string nl)
		{
			StringBuilder sb = new StringBuilder();
			if (font == null) return "";
			if (font.Names.Length > 0) sb.Append("font-family:" + string.Join(",", font.Names) + ";" + nl);
			if (!font.Size.IsEmpty) sb.Append("font-size:" + font.Size.ToString() + ";" + nl);
			if (font.Bold) sb.Append("font-weight:bold;" + nl);
			if (font.Italic) sb.Append("font-style:italic;" + nl);
			if (font.Underline || font.Strikeout || font.Overline)
				sb.Append("text-decoration:" + ((font.Underline ? "underline " : "") + (font.Overline ? "overline " : "") + (font.Strikeout ? "line-through" : "")).TrimEnd() + ";" + nl);
			return sb.ToString();
		}
	}

	/// <summary>Kind of runtime a product is licensed for.</summary>
	public enum ProductType
	{
		CLR1x,
		CLR2x
	}

	/// <summary>Describes a product that a component can be licensed with.</summary>
	public abstract partial class UltraProductInfoBase
	{
	}

	/// <summary>A product that a component can be licensed with; nothing here reads its details (no licence is checked).</summary>
	public partial class UltraProductInfo : UltraProductInfoBase
	{
		public UltraProductInfo(string name, string registryKey, string keyPrefix, Guid productId, bool registered, ProductType productType, byte major, byte minor)
		{
		}
	}

	/// <summary>Names the component a licence is for and the products it is licensed with.</summary>
	[AttributeUsage(AttributeTargets.Class)]
	public abstract partial class UltraLicenseAttributeBase : Attribute
	{
		protected UltraLicenseAttributeBase(string componentName) { }

		public abstract UltraProductInfoBase[] LicensedWithProducts { get; }
	}
}

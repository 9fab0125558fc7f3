using System;
using System.Drawing;
using System.IO;
using System.Text;
using System.Web.UI.WebControls;
using Infragistics.WebUI.Shared;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>Base of the grid's renderers: the layout being rendered, the markup writers and the render state.</summary>
	internal abstract class GridRendererBase
	{
		internal UltraGridLayout lo;
		internal TextWriter output = new StringWriter();
		internal int indent;

		internal bool allowClientSort = true;
		internal bool addNewIncl;
		internal bool useFixedHeaders;

		internal string resolvedItemClassName;
		internal string resolvedAltClassName;
		internal string resolvedRowLabelClassName;
		internal string resolvedRowExpAreaClassName;
		internal string resolvedGroupClassName;

		protected GridRendererBase(UltraGridLayout lo)
		{
			this.lo = lo;
			this.addNewIncl = lo.Grid != null && lo.Grid.addNewIncl;
		}

		/// <summary>The client-side array of the grid's properties; only the DHTML renderer has one.</summary>
		internal virtual string RenderGridPropertiesArray()
		{
			return string.Empty;
		}

		internal void w(string s) { output.Write(s); }

		internal void w(string format, params object[] args) { output.Write(format, args); }

		internal void wl(string s) { output.Write(s); output.Write("\n"); }

		/// <summary>Writes text on a new line at the current indent.</summary>
		internal void iw(string s)
		{
			output.Write("\n");
			output.Write(new string('\t', indent));
			output.Write(s);
		}

		/// <summary>Steps the indent in and writes text on a new line.</summary>
		internal void siw(string s)
		{
			indent++;
			iw(s);
		}

		/// <summary>Steps the indent out and writes a line.</summary>
		internal void swl(string s)
		{
			if (indent > 0)
				indent--;
			wl(s);
		}

		internal string concat(params string[] parts)
		{
			return string.Concat(parts);
		}

		internal static string concat(StringBuilder sb, params string[] parts)
		{
			sb.Length = 0;
			foreach (string part in parts)
				sb.Append(part);
			return sb.ToString();
		}

		/// <summary>The RGB part of a color's ARGB value as six hex digits.</summary>
		internal string tohex(int argb)
		{
			return tohex(argb, null);
		}

		internal static string tohex(int argb, string prefix)
		{
			return prefix + (argb & 0xFFFFFF).ToString("X6");
		}

		internal string writeColor(Color c)
		{
			return "#" + tohex(c.ToArgb());
		}

		internal string WriteFont(FontInfo font, string nl)
		{
			return RendererBase.WriteFont(font, nl);
		}

		/// <summary>The CSS declarations of a style; only those named in the ';' list, or all when it is empty.</summary>
		internal string writeStyles(GridItemStyle style, string only)
		{
			return StyleText(style, only);
		}

		/// <summary>Writes the CSS declarations of a style; only those named in the ';' list, or all when it is empty.</summary>
		internal void writeStyle(GridItemStyle style, string only)
		{
			w(StyleText(style, only));
		}

		internal static string StyleText(GridItemStyle style, string only)
		{
			StringBuilder sb = new StringBuilder();
			if (style == null)
				return "";
			string[] names = (only ?? "").Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
			Action<string, string> add = delegate(string name, string value)
			{
				bool wanted = names.Length == 0;
				foreach (string n in names)
					wanted |= name == n || name.StartsWith(n + "-");
				if (wanted)
					sb.Append(name).Append(':').Append(value).Append(';');
			};
			if (!style.BackColor.IsEmpty) add("background-color", "#" + tohex(style.BackColor.ToArgb(), null));
			if (!style.ForeColor.IsEmpty) add("color", "#" + tohex(style.ForeColor.ToArgb(), null));
			FontInfo font = style.Font;
			if (font.Names.Length > 0) add("font-family", string.Join(",", font.Names));
			if (!font.Size.IsEmpty) add("font-size", font.Size.ToString());
			if (font.Bold) add("font-weight", "bold");
			if (font.Italic) add("font-style", "italic");
			if (!style.BorderColor.IsEmpty) add("border-color", "#" + tohex(style.BorderColor.ToArgb(), null));
			if (style.BorderStyle != BorderStyle.NotSet) add("border-style", style.BorderStyle.ToString().ToLowerInvariant());
			if (!style.BorderWidth.IsEmpty) add("border-width", style.BorderWidth.ToString());
			BorderDetails sides = style.BorderDetails;
			AddSide(add, "top", sides.ColorTop, sides.StyleTop, sides.WidthTop);
			AddSide(add, "right", sides.ColorRight, sides.StyleRight, sides.WidthRight);
			AddSide(add, "bottom", sides.ColorBottom, sides.StyleBottom, sides.WidthBottom);
			AddSide(add, "left", sides.ColorLeft, sides.StyleLeft, sides.WidthLeft);
			if (!style.Height.IsEmpty) add("height", style.Height.ToString());
			if (!style.Width.IsEmpty) add("width", style.Width.ToString());
			if (style.HorizontalAlign != HorizontalAlign.NotSet) add("text-align", style.HorizontalAlign.ToString().ToLowerInvariant());
			return sb.ToString();
		}

		private static void AddSide(Action<string, string> add, string side, Color color, BorderStyle borderStyle, Unit width)
		{
			if (!color.IsEmpty) add("border-" + side + "-color", "#" + tohex(color.ToArgb(), null));
			if (borderStyle != BorderStyle.NotSet) add("border-" + side + "-style", borderStyle.ToString().ToLowerInvariant());
			if (!width.IsEmpty) add("border-" + side + "-width", width.ToString());
		}
	}

	/// <summary>Renders the grid as plain HTML for down-level browsers.</summary>
	internal class RenderDnLvlHTML : GridRendererBase
	{
		internal RenderDnLvlHTML(UltraGridLayout lo) : base(lo) { }
	}
}

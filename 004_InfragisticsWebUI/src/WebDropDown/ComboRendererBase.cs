/*
 * Base for the dropdown's renderers that holds the shared RenderProps and offers helpers: one
 * turns a Web Controls Style into an inline CSS string, one writes a hidden input tied to the
 * control's UniqueID, and two virtual hooks return empty script and image paths unchanged.
 */
namespace Infragistics.WebUI.WebDropDown
{
	using System.Drawing;
	using System.Text;
	using System.Web.UI;
	using System.Web.UI.WebControls;

	using Infragistics.WebUI.Shared;
	
	internal abstract class ComboRendererBase : RendererBase
	{
		internal ComboRendererBase( RenderProps rp )
		{
			this.rp = rp;
		}

		public override void VisitObjects( HtmlTextWriter o )
		{
		}

		internal RenderProps rp;

		public virtual string RenderSpecificJavaScript()
		{
			return string.Empty;
		}

		#region writeStyles

		/// <summary>
		/// A null style gives an empty string. Otherwise the inherited WriteFont output comes
		/// first, then one "name:value;" pair for each set property, so BorderStyle Inset and Width
		/// 200px add "border-style:Inset;width:200px;".
		/// </summary>
		protected string writeStyles( System.Web.UI.WebControls.Style style )
		{
			StringBuilder sb = new StringBuilder();

			if (style == null)
				return sb.ToString( );

			sb.Append( WriteFont(style.Font, newLine) );

			Color c = style.BackColor;
            if (!c.IsEmpty)
			{
				sb.Append("background:" + ColorTranslator.ToHtml(style.BackColor) +";");
			}

            c = style.BorderColor;
            if(!c.IsEmpty)       
				sb.Append("border-color:" + ColorTranslator.ToHtml(style.BorderColor) +";");

            if(!style.ForeColor.IsEmpty)       
				sb.Append("color:" + ColorTranslator.ToHtml(style.ForeColor) +";");

            if ( style.BorderStyle != BorderStyle.NotSet)
				sb.Append("border-style:" + style.BorderStyle.ToString() +";");

			if (!style.BorderWidth.IsEmpty)
				sb.Append("border-width:" + style.BorderWidth.ToString() +";");

			if (!style.Width.IsEmpty)
				sb.Append("width:" + style.Width.ToString() +";");

			if (!style.Height.IsEmpty)
				sb.Append("height:" + style.Height.ToString() +";");

			return sb.ToString();
		}
		#endregion

		internal void writeHiddenDataField()
		{
			// Writes <input type="hidden" id="X_hidden" name="X_hidden"> where X is rp.UniqueID,
			// so id and name carry the same value.
			iw("<input type=\"hidden\" id=\"");		w(rp.UniqueID);
			w("_hidden\" name=\"");					w(rp.UniqueID);
			w("_hidden\">");
		}

		protected virtual string ImagePath( string img )
		{
			return img;
		}
	}
	
}

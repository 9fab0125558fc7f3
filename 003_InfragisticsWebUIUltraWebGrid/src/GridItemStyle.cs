using System;
using System.Drawing;
using System.Web.UI.WebControls;
using Infragistics.WebUI.Shared;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>The style of a grid element: a web style with per-side borders, a styling role, merging and backup.</summary>
	public class GridItemStyle : Infragistics.WebUI.Shared.Style
	{
		private BorderDetails borderDetails;
		private GridItemStyle backup;

		public GridItemStyle() { }

		public GridItemStyle(bool trackViewState) : base(trackViewState) { }

		/// <summary>The role that the application styling gives this style.</summary>
		public GridStyleRole Role { get; set; }

		/// <summary>The border settings of each side.</summary>
		public BorderDetails BorderDetails
		{
			get
			{
				if (borderDetails == null)
					borderDetails = new BorderDetails();
				return borderDetails;
			}
		}

		/// <summary>True when the style holds no setting, the per-side borders included.</summary>
		public new bool IsEmpty()
		{
			return base.IsEmpty && HorizontalAlign == HorizontalAlign.NotSet && (borderDetails == null || borderDetails.IsEmpty);
		}

		/// <summary>True when no font setting is made.</summary>
		public bool IsFontEmpty()
		{
			FontInfo font = Font;
			return font.Names.Length == 0 && font.Size.IsEmpty && !font.Bold && !font.Italic &&
				!font.Underline && !font.Overline && !font.Strikeout;
		}

		public override void CopyFrom(System.Web.UI.WebControls.Style s)
		{
			base.CopyFrom(s);
			GridItemStyle other = s as GridItemStyle;
			if (other == null)
				return;
			if (other.HorizontalAlign != HorizontalAlign.NotSet)
				HorizontalAlign = other.HorizontalAlign;
			if (other.borderDetails != null)
				BorderDetails.CopyFrom(other.borderDetails);
		}

		public override void Reset()
		{
			base.Reset();
			ViewState.Remove("HorizontalAlign");
			if (borderDetails != null)
				borderDetails.Reset();
		}

		/// <summary>
		/// Takes the settings of another style that this one leaves unset, only those of the listed
		/// groups (background, font, color, cursor, text-align, vertical-align, white-space, text-overflow).
		/// </summary>
		public void MergeWith(System.Web.UI.WebControls.Style s, string groups)
		{
			if (s == null)
				return;
			string list = ";" + groups + ";";
			if (list.Contains(";background;") && BackColor.IsEmpty)
				BackColor = s.BackColor;
			if (list.Contains(";color;") && ForeColor.IsEmpty)
				ForeColor = s.ForeColor;
			if (list.Contains(";font;"))
				Font.MergeWith(s.Font);
			if (list.Contains(";text-align;") && HorizontalAlign == HorizontalAlign.NotSet && s is GridItemStyle)
				HorizontalAlign = ((GridItemStyle)s).HorizontalAlign;
		}

		/// <summary>The horizontal alignment of the element's content.</summary>
		public HorizontalAlign HorizontalAlign
		{
			get { object v = ViewState["HorizontalAlign"]; return v == null ? HorizontalAlign.NotSet : (HorizontalAlign)v; }
			set { ViewState["HorizontalAlign"] = value; }
		}

		/// <summary>True when a setting differs from the backup taken by CreateBackup.</summary>
		public bool HasChanges
		{
			get { return backup != null && Describe(this) != Describe(backup); }
		}

		/// <summary>Keeps the current settings so that Rollback can restore them.</summary>
		public void CreateBackup()
		{
			backup = new GridItemStyle();
			backup.CopyFrom(this);
		}

		/// <summary>Makes the current settings the valid ones: the backup is dropped.</summary>
		public void Commit()
		{
			backup = null;
		}

		/// <summary>Restores the settings kept by CreateBackup.</summary>
		public void Rollback()
		{
			if (backup == null)
				return;
			GridItemStyle kept = backup;
			Reset();
			CopyFrom(kept);
			backup = null;
		}

		private static string Describe(GridItemStyle style)
		{
			return GridRendererBase.StyleText(style, "") + "|" + style.CssClass;
		}
	}
}

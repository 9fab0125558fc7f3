using System;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>
	/// The layout's part in the application styling: the CSS class of each role, and the roles of the
	/// styles registered with it. With app styling off every role's class is empty.
	/// </summary>
	internal class GridAppStylingParticipant
	{
		internal const string ClassPrefix = "igg_";
		private readonly UltraGridLayout lo;

		internal GridAppStylingParticipant(UltraGridLayout lo) { this.lo = lo; }

		internal string GetObjectRoleClassName(GridStyleRole role)
		{
			return lo.Grid != null && lo.Grid.WebAgent.EnableAppStylingResolved ? ClassPrefix + role : "";
		}

		/// <summary>Registers a style for a role: the style takes the role.</summary>
		internal void PreRegisterStyle(GridItemStyle style, GridItemStyle mergedStyle, GridStyleRole role, int reservedOn)
		{
			style.Role = role;
			if (mergedStyle != null)
				mergedStyle.Role = role;
		}
	}

	/// <summary>The grid's agent for the application styling: whether it is on, and the CSS classes it gives.</summary>
	internal class GridWebAgent
	{
		/// <summary>Whether the application styling is on; no style set ships here, so it is off unless set.</summary>
		internal bool EnableAppStylingResolved { get; set; }

		/// <summary>Called as the grid initializes; without a style set there is nothing to load.</summary>
		internal void HandleAppStylingOnInit(UltraWebGrid grid) { }

		internal string GetObjectRoleClassName(UltraGridLayout lo, GridStyleRole role)
		{
			return lo.AppStylingParticipant.GetObjectRoleClassName(role);
		}

		/// <summary>The CSS classes of a style: its role's class with app styling on, and its own class.</summary>
		internal string GetClassName(GridItemStyle style)
		{
			string roleClass = EnableAppStylingResolved ? GridAppStylingParticipant.ClassPrefix + style.Role : "";
			return (roleClass + " " + style.CssClass).Trim();
		}

		/// <summary>The CSS class of a role of an object with app styling on, else empty.</summary>
		internal string GetStyleClassString(string objectName, string roleName)
		{
			return EnableAppStylingResolved ? GridAppStylingParticipant.ClassPrefix + roleName : "";
		}
	}

	/// <summary>Resolves the styles of the layout's elements.</summary>
	internal class StyleResolver
	{
		internal StyleResolver(UltraGridLayout lo) { }
	}

	/// <summary>Hands the grid's markup to the renderer plug-ins; none is plugged in here.</summary>
	internal class RendererConsumerBase { }

	/// <summary>Binds the grid to its data source.</summary>
	internal class DBBinding
	{
		internal DBBinding(UltraWebGrid grid) { }
	}

	/// <summary>What the grid returns to the client for an XML HTTP request.</summary>
	public class XmlHTTPResponse { }
}

/*
 * Template container for the dropdown, acting as a naming container so child control IDs stay
 * unique, with an extra Style kept in ViewState.
 */
namespace Infragistics.WebUI.WebDropDown
{
	using System;
	using System.ComponentModel;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;

	using Infragistics.WebUI.Shared;



	/// <summary>
	/// The panel that contains the template content of the dropdown.
	/// </summary>
	[ ToolboxItem( false ) ]
	public class DropDownPanel : Panel, INamingContainer
	{



	
		/// <summary>
		/// Additional style information.
		/// </summary>
		public Infragistics.WebUI.Shared.Style Style 
		{
			get
			{
				Object o = this.ViewState[ "Style" ];
				
				if ( o == null )
				{
					Infragistics.WebUI.Shared.Style style = new Infragistics.WebUI.Shared.Style();
					this.ViewState[ "Style" ] = style;
					// Marking the new default entry as not dirty keeps a style that was only read,
					// never assigned, out of the saved view state.
					this.ViewState.SetItemDirty( "Style", false );
					return style;
				}
				else
				{
					return (Infragistics.WebUI.Shared.Style)o;
				}
			}
			set
			{
				this.ViewState["Style"] = value;
			}
		}

	}
}

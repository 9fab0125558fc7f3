/*
 * Holds string constants that other code can use to find embedded resources, designer types and
 * assemblies by name; each fully qualified value must match the display name of the assembly it
 * names.
 */
using System;

///<exclude/>
internal class AssemblyRef {
	/// <summary>
	/// Dotted base name without culture or file extension, the form a ResourceManager base name
	/// takes.
	/// </summary>
	public const String BaseResourceName = "Infragistics.WebUI.WebSchedule.strings";
	private const String AssemblyVersionString = "Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";

	public const string Design = "Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";
	/// <summary>
	/// Assembly-qualified type name: the type first, then the assembly display name.
	/// </summary>
	public const String Designer = "Infragistics.WebUI.WebSchedule.Design.WebDateChooserDesigner, Pelvalio.WebUI.WebDateChooser.v7.1.Design, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";
	public const String DesignerAssembly = "Pelvalio.WebUI.WebDateChooser.v7.1.Design, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";
	public const String StyleEditor = "Infragistics.WebUI.Design.StyleEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb"; 
	/// <summary>
	/// Embedded manifest resource names, with path segments joined by dots.
	/// </summary>
	public const String ResCalendarJavaScript	= "Infragistics.WebUI.WebSchedule.ig_calendar.js";
	public const String ResDropDownJavaScript	= "Infragistics.WebUI.WebSchedule.ig_WebDropDown.js";
	public const String ResImageUp				= "Infragistics.WebUI.WebSchedule.Res.igsch_xpblueup.gif";
	public const String ResImageDown				= "Infragistics.WebUI.WebSchedule.Res.igsch_xpbluedn.gif";
}

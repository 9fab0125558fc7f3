using System.Runtime.CompilerServices;

// The grid library (003) builds on this library's licence attribute.
[ assembly: InternalsVisibleTo( "InfragisticsWebUIUltraWebGrid" ) ]

namespace Infragistics.WebUI.WebDateChooser
{
	// CalendarLayout imports this namespace; it holds nothing that the files use.
	internal static class NamespaceHolder
	{
	}
}

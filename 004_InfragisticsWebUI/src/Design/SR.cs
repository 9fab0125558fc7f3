/*
 * Looks up localized strings through one shared ResourceManager on this assembly's base resource
 * name, in the current UI culture; an unknown name gives null.
 */
using System.Resources;

namespace Infragistics.WebUI.Design
{
	/// <summary>
	/// The library's localizable strings (resource WebSchedule/strings.resx).
	/// </summary>
	internal sealed class SR
	{
		private static readonly ResourceManager resources = new ResourceManager( AssemblyRef.BaseResourceName, typeof( SR ).Assembly );

		private SR()
		{
		}

		internal static string GetString( string name )
		{
			return resources.GetString( name );
		}
	}
}

using System;
using System.ComponentModel;
using System.Globalization;
using System.Resources;

namespace Infragistics.WebUI.UltraWebGrid
{
	/// <summary>The grid's strings, from its resources (strings.resx); a missing key reads as itself.</summary>
	internal static class SR
	{
		private static readonly ResourceManager resources =
			new ResourceManager("Infragistics.WebUI.UltraWebGrid.strings", typeof(SR).Assembly);

		internal static string GetString(string name)
		{
			return resources.GetString(name, CultureInfo.CurrentUICulture) ?? name;
		}
	}

	/// <summary>A property description given by the key of a grid string.</summary>
	[AttributeUsage(AttributeTargets.All)]
	internal sealed class LocalizedDescriptionAttribute : DescriptionAttribute
	{
		public LocalizedDescriptionAttribute(string key) : base(key) { }

		public override string Description { get { return SR.GetString(DescriptionValue); } }
	}
}

namespace Infragistics.WebUI.UltraWebGrid.Localization
{
	/// <summary>A property category given by the key of a grid string.</summary>
	[AttributeUsage(AttributeTargets.All)]
	internal sealed class LocalizedCategoryAttribute : CategoryAttribute
	{
		public LocalizedCategoryAttribute(string key) : base(key) { }

		protected override string GetLocalizedString(string value) { return SR.GetString(value); }
	}
}

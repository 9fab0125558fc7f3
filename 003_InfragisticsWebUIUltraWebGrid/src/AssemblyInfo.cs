using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("InfragisticsWebUIUltraWebGrid.Tests")]

// Stand-in for the vendor's web-controls assembly (namespace Infragistics.WebUI.WebControls):
// only the members that the files call, written from their callers.
using System;

namespace Infragistics.WebUI.WebControls
{
	/// <summary>What the browser's user agent string tells of it.</summary>
	public partial class ClientMachine
	{
		private readonly string agent;

		public ClientMachine(string userAgent) { agent = userAgent ?? ""; }

		public bool IsIE { get { return agent.Contains("MSIE ") || agent.Contains("Trident/"); } }
		public bool IsFirefox { get { return agent.Contains("Firefox/"); } }
		public bool IsNetscape { get { return agent.Contains("Netscape"); } }
		public bool IsMac { get { return agent.Contains("Mac"); } }

		/// <summary>The browser's major version, 0 when unknown.</summary>
		public int MajorVersion
		{
			get
			{
				string mark = IsIE && agent.Contains("MSIE ") ? "MSIE " : IsFirefox ? "Firefox/" : IsNetscape ? "Netscape/" : "Mozilla/";
				int at = agent.IndexOf(mark);
				if (at < 0) return 0;
				at += mark.Length;
				int end = at;
				while (end < agent.Length && char.IsDigit(agent[end])) end++;
				int version;
				return int.TryParse(agent.Substring(at, end - at), out version) ? version : 0;
			}
		}
	}
}

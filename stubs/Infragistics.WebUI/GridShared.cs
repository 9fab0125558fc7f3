// Stand-in for the vendor's shared web assembly (namespace Infragistics.WebUI.Shared), the part that
// the web grid (003) calls: only those members, written from the grid's callers.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.Shared
{
	/// <summary>Base of the settings objects (the grid's, the render properties, the calendar's client events): a view state bag with backup, commit and rollback.</summary>
	public abstract partial class WebComponentBase : IStateManager
	{
		private StateBag viewState;
		private bool isTrackingViewState;
		private Dictionary<string, object> backup;

		protected StateBag ViewState
		{
			get
			{
				if (viewState == null)
				{
					viewState = new StateBag(false);
					if (isTrackingViewState)
						((IStateManager)viewState).TrackViewState();
				}
				return viewState;
			}
		}

		public bool IsTrackingViewState { get { return isTrackingViewState; } }

		/// <summary>Drops every setting, so that each property is back at its default.</summary>
		public virtual void Reset()
		{
			if (viewState != null)
				viewState.Clear();
		}

		public virtual void TrackViewState()
		{
			isTrackingViewState = true;
			if (viewState != null)
				((IStateManager)viewState).TrackViewState();
		}

		public virtual object SaveViewState()
		{
			return viewState == null ? null : ((IStateManager)viewState).SaveViewState();
		}

		public virtual void LoadViewState(object savedState)
		{
			if (savedState != null)
				((IStateManager)ViewState).LoadViewState(savedState);
		}

		/// <summary>True when a setting differs from the backup taken by CreateBackup.</summary>
		public virtual bool HasChanges
		{
			get
			{
				if (backup == null)
					return false;
				Dictionary<string, object> now = Snapshot();
				if (now.Count != backup.Count)
					return true;
				foreach (KeyValuePair<string, object> pair in now)
				{
					object old;
					if (!backup.TryGetValue(pair.Key, out old) || !object.Equals(old, pair.Value))
						return true;
				}
				return false;
			}
		}

		/// <summary>Keeps the current settings so that Rollback can restore them.</summary>
		public virtual void CreateBackup()
		{
			backup = Snapshot();
		}

		/// <summary>Makes the current settings the valid ones: the backup is dropped.</summary>
		public virtual void Commit()
		{
			backup = null;
		}

		/// <summary>Restores the settings kept by CreateBackup.</summary>
		public virtual void Rollback()
		{
			if (backup == null)
				return;
			ViewState.Clear();
			foreach (KeyValuePair<string, object> pair in backup)
				ViewState[pair.Key] = pair.Value;
			backup = null;
		}

		private Dictionary<string, object> Snapshot()
		{
			Dictionary<string, object> values = new Dictionary<string, object>();
			if (viewState != null)
				foreach (string key in viewState.Keys)
					values[key] = viewState[key];
			return values;
		}
	}

	/// <summary>The four sides of a border, each with its own color, style and width.</summary>
	public partial class BorderDetails : IStateManager
	{
		private readonly StateBag viewState = new StateBag(false);

		private T Get<T>(string key, T defaultValue)
		{
			object value = viewState[key];
			return value == null ? defaultValue : (T)value;
		}

		public Color ColorLeft { get { return Get("ColorLeft", Color.Empty); } set { viewState["ColorLeft"] = value; } }
		public Color ColorTop { get { return Get("ColorTop", Color.Empty); } set { viewState["ColorTop"] = value; } }
		public Color ColorRight { get { return Get("ColorRight", Color.Empty); } set { viewState["ColorRight"] = value; } }
		public Color ColorBottom { get { return Get("ColorBottom", Color.Empty); } set { viewState["ColorBottom"] = value; } }
		public BorderStyle StyleLeft { get { return Get("StyleLeft", BorderStyle.NotSet); } set { viewState["StyleLeft"] = value; } }
		public BorderStyle StyleTop { get { return Get("StyleTop", BorderStyle.NotSet); } set { viewState["StyleTop"] = value; } }
		public BorderStyle StyleRight { get { return Get("StyleRight", BorderStyle.NotSet); } set { viewState["StyleRight"] = value; } }
		public BorderStyle StyleBottom { get { return Get("StyleBottom", BorderStyle.NotSet); } set { viewState["StyleBottom"] = value; } }
		public Unit WidthLeft { get { return Get("WidthLeft", Unit.Empty); } set { viewState["WidthLeft"] = value; } }
		public Unit WidthTop { get { return Get("WidthTop", Unit.Empty); } set { viewState["WidthTop"] = value; } }
		public Unit WidthRight { get { return Get("WidthRight", Unit.Empty); } set { viewState["WidthRight"] = value; } }
		public Unit WidthBottom { get { return Get("WidthBottom", Unit.Empty); } set { viewState["WidthBottom"] = value; } }

		/// <summary>True when no side holds a setting.</summary>
		[Browsable(false)]
		public bool IsEmpty { get { return viewState.Count == 0; } }

		/// <summary>Takes every side's settings of another border.</summary>
		public void CopyFrom(BorderDetails source)
		{
			if (source == null || source == this)
				return;
			foreach (string key in source.viewState.Keys)
				viewState[key] = source.viewState[key];
		}

		/// <summary>Drops every side's settings.</summary>
		public void Reset()
		{
			viewState.Clear();
		}

		bool IStateManager.IsTrackingViewState { get { return ((IStateManager)viewState).IsTrackingViewState; } }
		void IStateManager.TrackViewState() { ((IStateManager)viewState).TrackViewState(); }
		object IStateManager.SaveViewState() { return ((IStateManager)viewState).SaveViewState(); }
		void IStateManager.LoadViewState(object state) { ((IStateManager)viewState).LoadViewState(state); }
	}

	/// <summary>A licence granted to a component; the provider below grants none, so none is ever made.</summary>
	public abstract partial class UltraLicense : License
	{
	}

	/// <summary>
	/// Stand-in for the vendor's licence provider (a licence server): it always refuses. With
	/// LicenseManager.Validate the licensed component's constructor throws LicenseException.
	/// </summary>
	public partial class UltraLicenseProvider : LicenseProvider
	{
		public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
		{
			if (allowExceptions)
				throw new LicenseException(type, instance, "No valid licence was found for " + type.Name + ".");
			return null;
		}
	}

	/// <summary>A component licensed through UltraLicenseProvider.</summary>
	public partial interface IUltraLicensedComponent { }

	/// <summary>The assembly names of the vendor's shared assemblies.</summary>
	public static partial class AssemblyVersion
	{
		public const string AssemblyRef = "Pelvalio.WebUI.Shared.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";
	}

	/// <summary>The URLs of the shared images.</summary>
	public static partial class ImageUrls
	{
		/// <summary>The progress indicator image in the page's application folder.</summary>
		public static string getProgressIndicatorImage(Page page)
		{
			return page.ResolveUrl("~/ig_common/images/ig_progressIndicator.gif");
		}
	}

	/// <summary>The kind of a saved preset.</summary>
	public enum PresetType
	{
		All
	}

	/// <summary>A control that answers XML HTTP callbacks on its own.</summary>
	public partial class SmartCallback { }

	/// <summary>Styles parsed from a style sheet.</summary>
	public partial class ParsedStyleCollection { }

	public partial interface IPlugInConsumer { }
	public partial interface ICanEditNavBar { }
	public partial interface IResolveStyles { }
	public partial interface IXPathDataNavigable { }
	public partial interface ISmartCallbackRender { }
	public partial interface IProvideStyleSheet { }
	public partial interface IProvideAppStyling { }
	public partial interface IProvideDefaultStyles { }
}

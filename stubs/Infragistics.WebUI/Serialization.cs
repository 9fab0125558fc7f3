// Stand-in for the vendor's preset serializer (namespace Infragistics.WebUI.Util.Serialization):
// only the members that the web grid (003) calls, written from its callers. A preset is an XML file
// holding the component's settings that its filter document (a mask of property names) selects.
using System;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Xml;
using Infragistics.WebUI.Shared;

namespace Infragistics.WebUI.Util.Serialization
{
	/// <summary>A component whose settings can be saved as a preset and loaded from one.</summary>
	public partial interface ISupportPresetSerialization
	{
		/// <summary>
		/// The mask of what a preset holds: below its root each element names a property of the object
		/// that its parent element stands for, whose simple settings (and masked parts) the preset takes.
		/// Null means every simple setting of the component itself.
		/// </summary>
		XmlDocument FilterDocument { get; }
	}

	/// <summary>Saves a component's settings as a preset and loads them back.</summary>
	public static partial class Serializer
	{
		public static void SavePreset(ISupportPresetSerialization component, string filePath, string name, string desc, PresetType presetType)
		{
			using (StreamWriter writer = new StreamWriter(filePath, false, Encoding.UTF8))
				SavePreset(component, writer, name, desc, presetType);
		}

		public static void SavePreset(ISupportPresetSerialization component, Stream stream, string name, string desc, PresetType presetType)
		{
			StreamWriter writer = new StreamWriter(stream, new UTF8Encoding(false));
			SavePreset(component, writer, name, desc, presetType);
			writer.Flush();
		}

		public static void SavePreset(ISupportPresetSerialization component, TextWriter textWriter, string name, string desc, PresetType presetType)
		{
			XmlDocument doc = new XmlDocument();
			XmlElement root = doc.CreateElement("Preset");
			root.SetAttribute("Name", name ?? "");
			root.SetAttribute("Description", desc ?? "");
			root.SetAttribute("Type", presetType.ToString());
			doc.AppendChild(root);

			XmlDocument mask = component.FilterDocument;
			if (mask == null || mask.DocumentElement == null)
				WriteSettings(component, root);
			else
				WriteMasked(component, mask.DocumentElement, root);

			doc.Save(textWriter);
		}

		public static void LoadPreset(ISupportPresetSerialization component, string filePath, bool reset)
		{
			using (StreamReader reader = new StreamReader(filePath))
				LoadPreset(component, reader, reset);
		}

		public static void LoadPreset(ISupportPresetSerialization component, Stream stream, bool reset)
		{
			LoadPreset(component, new StreamReader(stream), reset);
		}

		/// <summary>Applies a preset's settings; with reset each object the preset names is reset first.</summary>
		public static void LoadPreset(ISupportPresetSerialization component, TextReader reader, bool reset)
		{
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(reader);
			if (doc.DocumentElement == null || doc.DocumentElement.Name != "Preset")
				throw new XmlException("The document is not a preset.");
			ReadSettings(component, doc.DocumentElement, reset);
		}

		private static void WriteMasked(object target, XmlElement mask, XmlElement into)
		{
			foreach (XmlNode node in mask.ChildNodes)
			{
				XmlElement part = node as XmlElement;
				if (part == null)
					continue;
				PropertyDescriptor property = TypeDescriptor.GetProperties(target)[part.Name];
				if (property == null)
					continue;
				object value = property.GetValue(target);
				if (value == null)
					continue;
				if (IsSimple(property))
				{
					if (property.ShouldSerializeValue(target))
						into.SetAttribute(property.Name, property.Converter.ConvertToInvariantString(value));
					continue;
				}
				XmlElement child = into.OwnerDocument.CreateElement(property.Name);
				WriteSettings(value, child);
				WriteMasked(value, part, child);
				if (child.HasAttributes || child.HasChildNodes)
					into.AppendChild(child);
			}
		}

		private static void WriteSettings(object target, XmlElement into)
		{
			foreach (PropertyDescriptor property in TypeDescriptor.GetProperties(target))
				if (IsSimple(property) && property.ShouldSerializeValue(target))
					into.SetAttribute(property.Name, property.Converter.ConvertToInvariantString(property.GetValue(target)));
		}

		private static void ReadSettings(object target, XmlElement from, bool reset)
		{
			if (reset && target is WebComponentBase)
				((WebComponentBase)target).Reset();
			PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(target);
			foreach (XmlAttribute attribute in from.Attributes)
			{
				PropertyDescriptor property = properties[attribute.Name];
				if (property != null && IsSimple(property))
					property.SetValue(target, property.Converter.ConvertFromInvariantString(attribute.Value));
			}
			foreach (XmlNode node in from.ChildNodes)
			{
				XmlElement part = node as XmlElement;
				PropertyDescriptor property = part == null ? null : properties[part.Name];
				object value = property == null ? null : property.GetValue(target);
				if (value != null)
					ReadSettings(value, part, reset);
			}
		}

		private static bool IsSimple(PropertyDescriptor property)
		{
			return !property.IsReadOnly && property.IsBrowsable &&
				property.Converter != null &&
				property.Converter.CanConvertTo(typeof(string)) &&
				property.Converter.CanConvertFrom(typeof(string));
		}
	}
}

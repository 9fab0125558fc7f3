using System;
using System.Web;
using System.Xml;
using System.Reflection;
using System.ComponentModel;
using System.Web.UI.WebControls;

namespace Infragistics.WebUI.WebSchedule.Util
{
	public class ClientStateXmlParser
	{

        /// <summary>
        /// Processes the XML and assigns values to controls or to the current object.
        /// </summary>
        /// <param name="control">Dropdown control</param>
        /// <param name="node">Xml node to persist</param>
        /// <param name="currentObj">Current property object</param>
		public static void ProcessXmlData( WebControl control, System.Xml.XmlNode node, object currentObj )
		{
			ProcessXmlData( control, node, currentObj, false );
		}


        /// <summary>
        /// Processes the XML and assigns values to controls or to the current object.
        /// </summary>
        /// <param name="control">Dropdown control</param>
        /// <param name="node">Xml node to persist</param>
        /// <param name="currentObj">Current property object</param>
        /// <param name="ignoreCase">Ignore case of the XML nodes?</param>
		public static void ProcessXmlData( WebControl control, System.Xml.XmlNode node, object currentObj, bool ignoreCase )
		{
			if ( node == null || currentObj == null )
				return;

			object val = null;

			// PROCESS AN ARRAY
			if ( currentObj is System.Array )
			{
				System.Array arr = (System.Array)currentObj;

				foreach ( XmlNode xn in node.ChildNodes )
				{
					if ( xn != null && xn.Attributes != null && xn.Attributes["Index"] != null && xn.Attributes["Value"] != null )
					{
						int index = System.Convert.ToInt32( xn.Attributes["Index"].Value );
						val = HttpUtility.UrlDecode(xn.Attributes["Value"].Value);

						TypeConverter tc = TypeDescriptor.GetConverter(arr.GetType().GetElementType());
						if (tc != null && tc.CanConvertFrom(typeof(string)))
						{
							val = tc.ConvertFromString((string)val);
						}

						arr.SetValue( val, index );
					}
				}
			}
			// PROCESS AN OBJECT
			else
			{
				// SET PROPERTIES ON THE CURRENT OBJECT
				foreach ( XmlAttribute xa in node.Attributes )
				{
					PropertyDescriptor pd = TypeDescriptor.GetProperties(currentObj).Find( xa.Name, ignoreCase );

					if ( pd != null )
					{
						val = HttpUtility.UrlDecode(xa.Value);
						
						// Support 'object' type
						if (pd.Converter.CanConvertFrom( typeof( string ) ) || pd.PropertyType == typeof( object ))
						{
							if(pd.PropertyType != typeof( object ))
							{
								val = pd.Converter.ConvertFromString((string)val);
							}
							
							// Support 'LinkedEventAttribute' to call back to the control
							// to allow it to set additional properties
							AttributeCollection attributes = pd.Attributes;
							Attribute eventAttribute = attributes[typeof(LinkedEventAttribute)];
							bool processed = false;

							if (eventAttribute != null)
							{
								MethodInfo method = control.GetType().GetMethod(((LinkedEventAttribute)eventAttribute).EventName);
								processed = (bool)method.Invoke (control, new object[] { val } );
							}
							if (!processed)
							pd.SetValue( currentObj, val );
						}
					}
				}

				// PROCESS SUB OBJECTS
				foreach ( XmlNode xn in node.ChildNodes )
				{
					PropertyDescriptor pd = TypeDescriptor.GetProperties(currentObj).Find( xn.Name, ignoreCase );

					if ( pd != null )
					{
						ProcessXmlData( control, xn, pd.GetValue( currentObj ), ignoreCase );
					}
				}
			}
		}
	}

    // Added support for linked event Attribute to be associated with
    // a property to allow custom persistance code to get called on the
    // parent control
    [AttributeUsage(AttributeTargets.Property, Inherited=false, AllowMultiple=true)]
    internal sealed class LinkedEventAttribute: Attribute
    {
        internal string eventName;
        internal LinkedEventAttribute(string eventName)
        { 
            this.eventName = eventName; 
        }
        internal string EventName
        { 
            get { return eventName; } 
        }
    }
}

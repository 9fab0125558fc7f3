using Infragistics.WebUI.Design;
using System;

namespace Infragistics.WebUI.WebSchedule
{
	///<summary>
	/// Thrown when a value is requested from the WebDateChooser or
	/// an instance of a daterangeitem and the value was null
	///</summary>
	public class NullDateException : System.Exception
	{
		private string strError;
		/// <summary>
		/// Default Constructure for the NullDateException class
		/// </summary>
		public NullDateException() : this(SR.GetString("NullDateExceptionMessage"))
		{
		}
		/// <summary>
		/// Constructore used to pass a message to the exception
		/// </summary>
		/// <param name="strErrorMsg">Message to be put into the Exception</param>
		public NullDateException(string strErrorMsg)
		{
			strError = strErrorMsg;
		}

		/// <summary>
		/// Returns the message that was passed in the constructor or default message
		/// </summary>
		public override string Message
		{
			get
			{
				return strError;
			}
		}
	}
}

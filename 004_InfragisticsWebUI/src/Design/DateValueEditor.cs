/*
 * Supplies a design-time drop-down calendar for editing a date property. GetEditStyle offers the
 * drop-down only when the designer context is complete. EditValue then shows a single-date
 * MonthCalendar through the editor service and waits until DateSelected records a pick and closes
 * it. The selectedDate field carries that pick back to EditValue.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Security;
using System.Security.Permissions;
using System.Security.Principal;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using Infragistics.WebUI.WebSchedule;

namespace Infragistics.WebUI.Design
{
	public class DateValueEditor : UITypeEditor
	{
		DateTime selectedDate = DateTime.MinValue;
		IWindowsFormsEditorService edSvc;
		
		public DateValueEditor()
		{
		}
		
		/// <summary>
		/// Returns the editor style
		/// </summary>
		public override UITypeEditorEditStyle GetEditStyle( ITypeDescriptorContext context )
		{
			if( context == null || context.Container == null || context.Container.Components == null || context.PropertyDescriptor == null )
				return UITypeEditorEditStyle.None;
			return UITypeEditorEditStyle.DropDown;
		}

		/// <summary>
		/// Brings up the drop-down calendar for editing the associated property
		/// </summary>
		public override object EditValue( ITypeDescriptorContext context, IServiceProvider provider, object value )
		{
			if( context == null || context.Container == null || context.Instance == null || context.Container.Components == null || context.PropertyDescriptor == null )
				return value;

			System.Windows.Forms.MonthCalendar c = new System.Windows.Forms.MonthCalendar();
			if( value != null && value is DateTime )
				c.SetDate( ( DateTime )value );

			edSvc = provider.GetService(typeof(System.Windows.Forms.Design.IWindowsFormsEditorService)) as IWindowsFormsEditorService;
			if (edSvc == null)
				return value;

			c.DateSelected += new DateRangeEventHandler( DateSelected );
			c.MaxSelectionCount = 1;
			// Reset so that a date picked during an earlier edit is not returned when the user
			// closes the drop-down without picking.
			selectedDate = DateTime.MinValue;
			edSvc.DropDownControl(c);

			// MinValue means nothing was picked, so dismissing the calendar sets the property to
			// DBNull.Value rather than keeping the old value.
			if ( selectedDate != DateTime.MinValue )
				return selectedDate;
			else
				return DBNull.Value;
		}

		private void DateSelected( object sender, DateRangeEventArgs e )
		{
			selectedDate = ( ( System.Windows.Forms.MonthCalendar )sender ).SelectionStart;
			// Closing the drop-down lets the waiting DropDownControl call in EditValue return.
			edSvc.CloseDropDown();
		}
	}
}

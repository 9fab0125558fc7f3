using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.Design;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml;
using System.Xml.XPath;
using Infragistics.WebUI.Shared;
using Infragistics.WebUI.Design;
using Infragistics.WebUI.Util.Serialization;
using Infragistics.WebUI.WebControls;
using Infragistics.WebUI.UltraWebGrid;

namespace Infragistics.WebUI.UltraWebGrid
{
	#region UltraWebGrid
	public partial class UltraWebGrid : BaseDataList
	  , System.Web.UI.IPostBackDataHandler, System.Web.UI.IPostBackEventHandler, IUltraLicensedComponent  
		, System.Web.UI.INamingContainer 
		, IGetClientSideEvents
		, IPlugInConsumer
		, IProvideDesignTimeHtml 
		, ICanEditNavBar
		, ISupportPresetSerialization
		,Infragistics.WebUI.CalcEngine.IUltraCalcParticipant
		,System.Web.UI.ICallbackEventHandler
		,IResolveStyles
		,IProvideImageDirectoryResolution
		,IXPathDataNavigable
		,System.Xml.XPath.IXPathNavigable
		,ISmartCallbackRender
		,IProvideStyleSheet
		, IProvideAppStyling
		,IProvideDefaultStyles
		{

		private void RehydrateCurrentFilters(string curFilters, UltraGridBand band)
		{
			// Do nothing if the filter string is empty.
			//
			if (IsNullOrEmpty(curFilters))
				return;

			string[] filterList = curFilters.Split(new char[] { '\u0003' });
			bool rehydrateOnTheFlyRow = false;

			ColumnFiltersCollection filters = null;
			if (band.RowFilterModeResolved == RowFilterMode.AllRowsInBand)
			{
				filters = band.ColumnFilters;
			}
			else if (band.Index == 0)
			{
				filters = this.Rows.ColumnFilters;
			}
			else
			{
				if (filters == null)
					filters = new ColumnFiltersCollection();

				rehydrateOnTheFlyRow = true;
			}
			
			for (int i = 0; i < filterList.Length; i++)
			{
				if (filterList[i].Length > 0)
				{
					
					string[] columnInfo = filterList[i].Split(new char[] { '\u0005' });

					// Get the column to return info about.
					//
					UltraGridColumn column = this.ResolveColumnLevel(columnInfo[0]);

					ColumnFilter	filter	= filters.GetFilterByColumn(column);
					if (filter == null)
						filter = filters.Add(column);

					// Add the condition.
					//
					// Since this method is used to hydrate callback state, the value
					// that is being passed in should be sent in verbatim.
					//
					// Use the data type specified on the column. Otherwise the results
					// will vary depending on the session state persistence of the column
					// filter conditions.
					//
					FilterCondition cond = filter.FilterConditions.Add( (FilterComparisionOperator)int.Parse( columnInfo[1]), columnInfo[2] );

					// Convert the filter condition value to the right type if it's not of 
					// right type already.
					//
					if ( FilterComparisionOperator.Equals != cond.ComparisonOperator && 
						FilterComparisionOperator.Empty != cond.ComparisonOperator &&
						FilterComparisionOperator.NotEmpty != cond.ComparisonOperator &&
						null != column.DataType && column.DataType.Length > 0 )
					{
						Type type = Type.GetType( column.DataType );
						if ( null != type && null != columnInfo[2] &&
							  type != columnInfo[2].GetType( ) )
						{
							if ( TypeDescriptor.GetConverter( type ).CanConvertFrom( columnInfo[2].GetType( ) ) )
								cond.CompareValue = TypeDescriptor.GetConverter( type ).ConvertFrom( columnInfo[2] );
						}
					}
				}
			}


			// Added code to rehydrate the filters of any on the fly rows.
			//

			if (rehydrateOnTheFlyRow)
			{
				// Only go upto the one less than the total length of the expanded rows because after that the band has on-the
				// fly row in it so row at the len - 1 + 1 = len, which means row at index len - 1 is the parent one.
				//
				UltraGridRow row = this.Rows[0];
				
				for (int i = 1; i < rowToExpand.Length; i++)
					row = row.Rows[0];

				if ( null != filters )
					row.Rows.setColumnFilters( filters );
			}
		}	

	}
	#endregion //UltraWebGrid
}

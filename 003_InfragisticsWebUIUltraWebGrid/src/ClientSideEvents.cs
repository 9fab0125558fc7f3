using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Web;
using System.Web.UI;
using Infragistics.WebUI.Design;
namespace Infragistics.WebUI.UltraWebGrid
{
    /// <summary>
    /// Summary description for ClientSideEvents
    /// </summary>
    [ Themeable( false ) ]
    public class ClientSideEvents : Infragistics.WebUI.Shared.WebComponentBase
    {
        private const string ClientSideEventEditor = "Infragistics.WebUI.Design.ClientSideEventEditor, Pelvalio.WebUI.Design.v7.1, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb";
		
		/// <summary>
		/// Constructor
		/// </summary>
		public ClientSideEvents()
		{
		}


		/// <summary>
		/// Called when Data Grid binds data to the grid at client-side runtime.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterHttpXmlResponseProcessed")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterXmlHttpResponseProcessed
		{
			get
			{
				object o = ViewState["AfterXmlHttpResponseProcessed"];
				return (o == null) ? String.Empty : (string)o;
			}

			set
			{
				ViewState["AfterXmlHttpResponseProcessed"] = value;
			}
		}

		/// <summary>
		/// Called when Grid makes a XmlHTTP request call at client-side runtime.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeXmlHttpRequest")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName,type")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeXmlHttpRequest
		{
			get
			{
				object o = ViewState["BeforeXmlHttpRequest"];
				return (o == null) ? String.Empty : (string)o;
			}

			set
			{
				ViewState["BeforeXmlHttpRequest"] = value;
			}
		}
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeFilterDroppedDown")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oFilterDropDown")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeFilterDroppedDown
		{
			get
			{
				object o = ViewState["BeforeFilterDroppedDown"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeFilterDroppedDown"] = value;
			}
		}
        [LocalizedDescription("LD_ClientSideEvents_P_AfterFilterDroppedDown")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oFilterDropDown")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterFilterDroppedDown
		{
			get
			{
				object o = ViewState["AfterFilterDroppedDown"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterFilterDroppedDown"] = value;
			}
		}

        [LocalizedDescription("LD_ClientSideEvents_P_BeforeFilterPopulated")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName,oColumnFilter,oColumn, workingFilterList, lastKnownFilterList")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeFilterPopulated
		{
			get
			{
				object o = ViewState["BeforeFilterPopulated"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeFilterPopulated"] = value;
			}
		}
        [LocalizedDescription("LD_ClientSideEvents_P_AfterFilterPopulated")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oColumn, workingList")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterFilterPopulated
		{
			get
			{
				object o = ViewState["AfterFilterPopulated"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterFilterPopulated"] = value;
			}
		}
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeFilterClosed")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oColumn")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeFilterClosed
		{
			get
			{
				object o = ViewState["BeforeFilterClosed"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeFilterClosed"] = value;
			}
		}
        [LocalizedDescription("LD_ClientSideEvents_P_AfterFilterClosed")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oColumn")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterFilterClosed
		{
			get
			{
				object o = ViewState["AfterFilterClosed"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterFilterClosed"] = value;
			}
		}

		/// <summary>
		/// Called after the row filter has been applied to the rows.
		/// Use this method to do any needed post processing after filtering.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowFilterApplied")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oColumn")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowFilterApplied
		{
			get
			{
				object o = ViewState["AfterRowFilterApplied"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowFilterApplied"] = value;
			}
		}
		/// <summary>
		/// Called before the row filter is applied to the rows in the grid.
		/// Returning false from this method will cancel the filtering operation.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowFilterApplied")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, oColumn")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowFilterApplied
		{
			get
			{
				object o = ViewState["BeforeRowFilterApplied"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowFilterApplied"] = value;
			}
		}

		/// <summary>
		/// Called after the grid has sent a row update request to the server via XmlHTTP
		/// to be processed. This property can provide a handler for the "rowUpdateResult"
		/// event that is fired when the XmlHTTPResponse is recieved. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowUpdateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowUpdateHandler
		{
			get
			{
				object o = ViewState["AfterRowUpdate"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowUpdate"] = value;
			}
		}
		/// <summary>
		/// Client side event triggered when row data is about to be sent to the server via a XMLRequest.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowUpdateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowUpdateHandler
		{
			get
			{
				object o = ViewState["BeforeRowUpdate"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowUpdate"] = value;
			}
		}
		/// <summary>
		/// Call back made from the server response to an XmlHTTP request.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_XmlHTTPResponse")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, gridResponse")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string XmlHTTPResponseHandler
		{
			get
			{
				object o = ViewState["XmlHTTPResponse"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["XmlHTTPResponse"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a cell is updated.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterCellUpdateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterCellUpdateHandler
		{
			get
			{
				object o = ViewState["AfterCellUpdate"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterCellUpdate"] = value;
			}
		}


		/// <summary>
		/// Client side event triggered after a column is moved.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterColumnMove")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterColumnMoveHandler
		{
			get
			{
				object o = ViewState["AfterColumnMove"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterColumnMove"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a column is resized.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterColumnSizeChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId, width")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterColumnSizeChangeHandler
		{
			get
			{
				object o = ViewState["AfterColumnSizeChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterColumnSizeChange"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a cell enters edit mode.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterEnterEditModeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterEnterEditModeHandler
		{
			get
			{
				object o = ViewState["AfterEnterEditMode"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterEnterEditMode"] = value;
			}
		}
		/// <summary>
		/// Client side event triggered after a cell exits edit mode.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterExitEditModeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterExitEditModeHandler
		{
			get
			{
				object o = ViewState["AfterExitEditMode"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterExitEditMode"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a row becomes active.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowActivateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowActivateHandler
		{
			get
			{
				object o = ViewState["AfterRowActivate"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowActivate"] = value;
			}
		}	

		/// <summary>
		/// Client side event triggered after a row has collapsed it's child rows.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowCollapsedHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowCollapsedHandler
		{
			get
			{
				object o = ViewState["AfterRowCollapsed"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowCollapsed"] = value;
			}
		}	

		/// <summary>
		/// Client side event triggered after a row is deleted.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowDeletedHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowDeletedHandler
		{
			get
			{
				object o = ViewState["AfterRowDeleted"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterRowDeleted"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a row edit dialog is closed.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowTemplateClose")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, bSaveChanges")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowTemplateCloseHandler
		{
			get
			{
				object o = ViewState["AfterRowTemplateClose"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowTemplateClose"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a row edit dialog is opened.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowTemplateOpen")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowTemplateOpenHandler
		{
			get
			{
				object o = ViewState["AfterRowTemplateOpen"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowTemplateOpen"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a row has expanded to show its child rows.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowExpandedHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowExpandedHandler
		{
			get
			{
				object o = ViewState["AfterRowExpanded"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["AfterRowExpanded"] = value;
			}
		}
		
		/// <summary>
		/// event gets fired after an insert row has been inserted
		/// client side
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowInsertHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, index")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowInsertHandler
		{
			get
			{
				object o = ViewState["AfterRowInsert"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterRowInsert"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a row is resized.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterRowSizeChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, height")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterRowSizeChangeHandler
		{
			get
			{
				object o = ViewState["AfterRowSizeChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterRowSizeChange"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a grid select changes.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterSelectChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, id")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterSelectChangeHandler
		{
			get
			{
				object o = ViewState["AfterSelectChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterSelectChange"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered after a column is sorted. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterSortColumnHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]
		public string AfterSortColumnHandler
		{
			get
			{
				object o = ViewState["AfterSortColumn"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterSortColumn"] = value;
			}
		}

		
		/// <summary>
		/// Client side event triggered before a cell changes its value.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeCellChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]	
		public string BeforeCellChangeHandler
		{
			get
			{
				object o = ViewState["BeforeCellChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeCellChange"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered after a cell's value changes. 
		/// This event is triggered only after the first changed to the cell value,
		/// and on the first update of the cell. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeCellUpdateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, value")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeCellUpdateHandler
		{
			get
			{
				object o = ViewState["BeforeCellUpdate"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeCellUpdate"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered before a column is moved.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeColumnMove")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeColumnMoveHandler
		{
			get
			{
				object o = ViewState["BeforeColumnMove"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeColumnMove"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered before a column is resized.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeColumnSizeChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId, width")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeColumnSizeChangeHandler
		{
			get
			{
				object o = ViewState["BeforeColumnSizeChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeColumnSizeChange"] = value;
			}
		}

		/// <summary>
		/// Event fires before a cell enters edit mode.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeEnterEditModeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeEnterEditModeHandler
		{
			get
			{
				object o = ViewState["BeforeEnterEditMode"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeEnterEditMode"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a cell exits edit mode.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeExitEditModeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, newValue")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeExitEditModeHandler
		{
			get
			{
				object o = ViewState["BeforeExitEditMode"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeExitEditMode"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a row becomes active.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowActivateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowActivateHandler
		{
			get
			{
				object o = ViewState["BeforeRowActivate"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowActivate"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a row becomes not active.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowDeactivateHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowDeactivateHandler
		{
			get
			{
				object o = ViewState["BeforeRowDeactivate"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowDeactivate"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a row has collapsed its child rows.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowCollapsedHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowCollapsedHandler
		{
			get
			{
				object o = ViewState["BeforeRowCollapsed"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowCollapsed"] = value;
			}
		}	

		/// <summary>
		/// Client side event triggered before a row is deleted.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowDeletedHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowDeletedHandler
		{
			get
			{
				object o = ViewState["BeforeRowDeleted"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeRowDeleted"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a row edit dialog is closed.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowTemplateClose")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, bSaveChanges")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowTemplateCloseHandler
		{
			get
			{
				object o = ViewState["BeforeRowTemplateClose"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowTemplateClose"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a row edit dialog is opened.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowTemplateOpen")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, templateId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowTemplateOpenHandler
		{
			get
			{
				object o = ViewState["BeforeRowTemplateOpen"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowTemplateOpen"] = value;
			}
		}
		/// <summary>
		/// Client side event triggered before a row expands to show its child rows.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowExpandedHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowExpandedHandler
		{
			get
			{
				object o = ViewState["BeforeRowExpanded"];
				return (o == null) ? String.Empty : (string)o;
			}
			
			set
			{
				ViewState["BeforeRowExpanded"] = value;
			}
		}
		/// <summary>
		/// event fires before an insert row is about to be inserted 
		/// client side
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowInsertHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, parentRowId, rowId, index")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowInsertHandler
		{
			get
			{
				object o = ViewState["BeforeRowInsert"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeRowInsert"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a row is resized.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeRowSizeChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeRowSizeChangeHandler
		{
			get
			{
				object o = ViewState["BeforeRowSizeChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeRowSizeChange"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when grid select has changed.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeSelectChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, id")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeSelectChangeHandler
		{
			get
			{
				object o = ViewState["BeforeSelectChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeSelectChange"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered before a column is sorted. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeSortColumnHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]
		public string BeforeSortColumnHandler
		{
			get
			{
				object o = ViewState["eforeSortColumn"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["eforeSortColumn"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a cell button is clicked. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_ClickCellButtonHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]	
		public string ClickCellButtonHandler
		{
			get
			{
				object o = ViewState["ClickCellButton"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["ClickCellButton"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered anytime a cell's value changes via keystroke.  
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_CellChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]	
		public string CellChangeHandler
		{
			get
			{
				object o = ViewState["CellChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["CellChange"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered when a mouse click occurs on a cell. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_CellClickHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, button")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string CellClickHandler
		{
			get
			{
				object o = ViewState["CellClick"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["CellClick"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered when a column is drag-and-dropped to a new postion.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_ColumnDragHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId, insertBeforeColumnId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string ColumnDragHandler
		{
			get
			{
				object o = ViewState["ColumnDrag"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["ColumnDrag"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered when the mouse is clicked on a Column Header. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_ColumnHeaderClickHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, columnId, button")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]
		public string ColumnHeaderClickHandler
		{
			get
			{
				object o = ViewState["ColumnHeaderClick"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["ColumnHeaderClick"] = value;
			}
		}
		
		/// <summary>
		/// Client side event triggered when the mouse is double clicked anywhere in the grid.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_DblClickHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string DblClickHandler
		{
			get
			{
				object o = ViewState["DblClick"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["DblClick"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a key is pressed while a cell is in edit mode.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_EditKeyDownHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, key")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string EditKeyDownHandler
		{
			get
			{
				object o = ViewState["EditKeyDown"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["EditKeyDown"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a key is released while a cell is in edit mode.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_EditKeyUpHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, key")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string EditKeyUpHandler
		{
			get
			{
				object o = ViewState["EditKeyUp"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["EditKeyUp"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the mouse is clicked on a Corner Image. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_GridCornerImageClickHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string GridCornerImageClickHandler
		{
			get
			{
				object o = ViewState["GridCornerImageClick"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["GridCornerImageClick"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the grid initializes itself at runtime.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_InitializeLayoutHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string InitializeLayoutHandler
		{
			get
			{
				object o = ViewState["InitializeLayout"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["InitializeLayout"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered for each row when the grid initializes itself at runtime.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_InitializeRowHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string InitializeRowHandler
		{
			get
			{
				object o = ViewState["InitializeRow"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["InitializeRow"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a key is pressed while within the grid.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_KeyDownHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, key")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string KeyDownHandler
		{
			get
			{
				object o = ViewState["KeyDown"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["KeyDown"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a key is released while within the grid.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_KeyUpHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, cellId, key")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string KeyUpHandler
		{
			get
			{
				object o = ViewState["KeyUp"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["KeyUp"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the mouse is pressed anywhere within the grid.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_MouseDownHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, id, button")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string MouseDownHandler
		{
			get
			{
				object o = ViewState["MouseDown"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["MouseDown"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the mouse hovers over a grid object.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_MouseOverHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, id, objectType")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string MouseOverHandler
		{
			get
			{
				object o = ViewState["MouseOver"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["MouseOver"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the mouse pointer moves out 
		/// of the boundaries of the grid object that originally fired the event.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_MouseOutHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, id, objectType")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string MouseOutHandler
		{
			get
			{
				object o = ViewState["MouseOut"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["MouseOut"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the mouse is raised up anywhere within the grid.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_MouseUpHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, id, button")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string MouseUpHandler
		{
			get
			{
				object o = ViewState["MouseUp"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["MouseUp"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a row selector is clicked on.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_RowSelectorClickHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, rowId, button")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string RowSelectorClickHandler
		{
			get
			{
				object o = ViewState["RowSelectorClick"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["RowSelectorClick"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a cell template needs to update its child cells. 
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_TemplateUpdateCellsHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, controlId, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string TemplateUpdateCellsHandler
		{
			get
			{
				object o = ViewState["TemplateUpdateCells"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["TemplateUpdateCells"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered only when a cell template needs to update the 
		/// value of a single child control. This event occurs before an 
		/// OnTemplateUpdateCells event is triggered and at the time the server sends 
		/// the Grid the cell value, which is in turn sent to the cell template 
		/// if a ValueListSelChange or an OnTemplateUpdateCells event is: 
		/// <para class="body">
		///		Set to Location="RowSelectorList", and the cellId is ""... 
		///		Set to Location="CellList", and the cellId is set to the Cell 
		///		you would like to update... 
		///			If the cellId is an empty string, the value is sent to ALL of 
		///			the Cells that contain the control with the specified controlId... 
		///		Allows the Cell template to update a child control with the value
		///		that was received by the server.
		///	</para>
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_TemplateUpdateControlsHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, controlId, cellId, value")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string TemplateUpdateControlsHandler
		{
			get
			{
				object o = ViewState["TemplateUpdateControls"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["TemplateUpdateControls"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when a user selects a value from a valuelist control.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_ValueListSelChangeHandler")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, selectId, cellId")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string ValueListSelChangeHandler
		{
			get
			{
				object o = ViewState["ValueListSelChange"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["ValueListSelChange"] = value;
			}
		}

		/// <summary>
		/// Client side event triggered when the grid is virtually scrolled.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_XmlVirtualScroll")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, topRowNo")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string XmlVirtualScrollHandler
		{
			get
			{
				object o = ViewState["XmlVirtualScroll"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["XmlVirtualScroll"] = value;
			}
		}

		/// <summary>
		/// Event triggered before the clipboard data is sent to the local clipboard.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_BeforeClipboardOperation")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, operationType, options")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string BeforeClipboardOperation
		{
			get
			{
				object o = ViewState["BeforeClipboardOperation"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["BeforeClipboardOperation"] = value;
			}
		}

		/// <summary>
		/// Event triggered after the clipboard data has been sent to the local clipboard.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_AfterClipboardOperation")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, operationType, data")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string AfterClipboardOperation
		{
			get
			{
				object o = ViewState["AfterClipboardOperation"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["AfterClipboardOperation"] = value;
			}
		}

		/// <summary>
		/// Event triggered when an error occurs during clipboard operations.
		/// </summary>
        [LocalizedDescription("LD_ClientSideEvents_P_ClipboardError")]
		[DefaultValue("")]
		[Editor(ClientSideEventEditor, typeof(UITypeEditor))]
		[ClientSideEventArguments("gridName, errorNumber, message, oError")]
		[Design.SwitchToDesignView(true)]
        [NotifyParentProperty(true)]		
		public string ClipboardError
		{
			get
			{
				object o = ViewState["ClipboardError"];
				return (o == null) ? String.Empty : (string)o;
			}
			set
			{
				ViewState["ClipboardError"] = value;
			}
		}

        public override string ToString()
        {
			return "";
        }	

			
		/// <summary>
		/// Copies the state of one ClientSideEvents instance to another
		/// </summary>
		/// <param name="passin">the ClientSideEvents instance to copy from</param>
		public ClientSideEvents CopyFrom(ClientSideEvents passin)
		{
			if ( passin == this )
				return this;

			AfterCellUpdateHandler = passin.AfterCellUpdateHandler;
			AfterColumnMoveHandler = passin.AfterColumnMoveHandler;
			AfterColumnSizeChangeHandler = passin.AfterColumnSizeChangeHandler;
			AfterEnterEditModeHandler = passin.AfterEnterEditModeHandler;
			AfterExitEditModeHandler = passin.AfterExitEditModeHandler;
			AfterRowActivateHandler = passin.AfterRowActivateHandler;
			AfterRowCollapsedHandler = passin.AfterRowCollapsedHandler;
			AfterRowDeletedHandler = passin.AfterRowDeletedHandler;
			AfterRowTemplateCloseHandler = passin.AfterRowTemplateCloseHandler;
			AfterRowTemplateOpenHandler = passin.AfterRowTemplateOpenHandler;
			AfterRowExpandedHandler = passin.AfterRowExpandedHandler;
			AfterRowInsertHandler = passin.AfterRowInsertHandler;
			AfterRowSizeChangeHandler = passin.AfterRowSizeChangeHandler;
			AfterSelectChangeHandler = passin.AfterSelectChangeHandler;
			BeforeCellChangeHandler = passin.BeforeCellChangeHandler;
			BeforeCellUpdateHandler = passin.BeforeCellUpdateHandler;
			BeforeColumnMoveHandler = passin.BeforeColumnMoveHandler;
			BeforeColumnSizeChangeHandler = passin.BeforeColumnSizeChangeHandler;
			BeforeEnterEditModeHandler = passin.BeforeEnterEditModeHandler;
			BeforeExitEditModeHandler = passin.BeforeExitEditModeHandler;
			BeforeRowActivateHandler = passin.BeforeRowActivateHandler;
			BeforeRowDeactivateHandler = passin.BeforeRowDeactivateHandler;
			BeforeRowCollapsedHandler = passin.BeforeRowCollapsedHandler;
			BeforeRowDeletedHandler = passin.BeforeRowDeletedHandler;
			BeforeRowTemplateCloseHandler = passin.BeforeRowTemplateCloseHandler;
			BeforeRowTemplateOpenHandler = passin.BeforeRowTemplateOpenHandler;
			BeforeRowExpandedHandler = passin.BeforeRowExpandedHandler;
			BeforeRowInsertHandler = passin.BeforeRowInsertHandler;
			BeforeRowSizeChangeHandler = passin.BeforeRowSizeChangeHandler;
			BeforeSelectChangeHandler = passin.BeforeSelectChangeHandler;
			DblClickHandler = passin.DblClickHandler;
			EditKeyDownHandler = passin.EditKeyDownHandler;
			EditKeyUpHandler = passin.EditKeyUpHandler;
			GridCornerImageClickHandler = passin.GridCornerImageClickHandler;
			CellChangeHandler = passin.CellChangeHandler;
			CellClickHandler = passin.CellClickHandler;
			ClickCellButtonHandler = passin.ClickCellButtonHandler;
			ColumnDragHandler = passin.ColumnDragHandler;
			ColumnHeaderClickHandler = passin.ColumnHeaderClickHandler;
			InitializeLayoutHandler = passin.InitializeLayoutHandler;
			InitializeRowHandler = passin.InitializeRowHandler;
			KeyDownHandler = passin.KeyDownHandler;
			KeyUpHandler = passin.KeyUpHandler;
			MouseDownHandler = passin.MouseDownHandler;
			MouseOverHandler = passin.MouseOverHandler;
			MouseOutHandler = passin.MouseOutHandler;
			MouseUpHandler = passin.MouseUpHandler;
			RowSelectorClickHandler = passin.RowSelectorClickHandler;
			TemplateUpdateCellsHandler = passin.TemplateUpdateCellsHandler;
			TemplateUpdateControlsHandler = passin.TemplateUpdateControlsHandler;
			ValueListSelChangeHandler = passin.ValueListSelChangeHandler;
			XmlHTTPResponseHandler = passin.XmlHTTPResponseHandler;
			AfterXmlHttpResponseProcessed = passin.AfterXmlHttpResponseProcessed;
			BeforeXmlHttpRequest = passin.BeforeXmlHttpRequest;
			BeforeFilterDroppedDown = passin.BeforeFilterDroppedDown;
			AfterFilterDroppedDown = passin.AfterFilterDroppedDown;
			BeforeFilterPopulated = passin.BeforeFilterPopulated;
			AfterFilterPopulated = passin.AfterFilterPopulated;
			BeforeFilterClosed = passin.BeforeFilterClosed;
			AfterFilterClosed = passin.AfterFilterClosed;
			AfterRowFilterApplied = passin.AfterRowFilterApplied;
			BeforeRowFilterApplied = passin.BeforeRowFilterApplied;
			AfterRowUpdateHandler = passin.AfterRowUpdateHandler;
			BeforeRowUpdateHandler = passin.BeforeRowUpdateHandler;
			AfterSortColumnHandler = passin.AfterSortColumnHandler;
			BeforeSortColumnHandler = passin.BeforeSortColumnHandler;
			XmlVirtualScrollHandler = passin.XmlVirtualScrollHandler;
			BeforeClipboardOperation = passin.BeforeClipboardOperation;
			AfterClipboardOperation = passin.AfterClipboardOperation;
			ClipboardError = passin.ClipboardError;

			return this;
		}
    }
}

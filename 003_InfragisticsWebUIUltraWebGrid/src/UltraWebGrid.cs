/*
 * Implements the server-side core of a data grid web control. It owns the grid's state and one
 * delegate slot per event, and it builds the layout object that ties bands, columns, rows and
 * styles back to the grid. The page lifecycle drives it in order: OnInit calls Control_Init, which
 * runs Initialize once to create and link the layout, copy DataSourceID and detect the page's
 * DOCTYPE; OnLoad then calls Control_Load, which binds data automatically when no rows exist and
 * post data was not already loaded. Page validators read changed cell values one at a time through
 * ValidationProperty. Preset saving and loading go to a serializer, and the standard WebControl
 * appearance properties are routed to the layout's frame style.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using System.Data;
using System.Collections;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Web;
using System.Web.UI;
using System.Web.UI.Design;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Resources;
using Infragistics.WebUI.Shared;
using System.Web.Caching;
using System.Drawing;
using Infragistics.WebUI.CalcEngine;
using Infragistics.WebUI.UltraWebGrid.Localization;

namespace Infragistics.WebUI.UltraWebGrid
{
	[
		LicenseProvider(typeof(UltraLicenseProvider)),
		DefaultEvent("InitializeLayout"),
		ToolboxData("<{0}:UltraWebGrid runat=server></{0}:UltraWebGrid>"), 
		ValidationProperty("ValidationProperty"),
		DefaultProperty("DisplayLayout"),
		UltraLicense("UltraWebGrid"),
		Designer("Infragistics.WebUI.UltraWebGrid.Design.UltraGridDesigner,Pelvalio.WebUI.UltraWebGrid.v7.1.Design, Version=7.1.20071.1045, Culture=neutral, PublicKeyToken=7dd5c3163f2cd0cb"),
		Infragistics.WebUI.Design.IntellisenseTargetNamespace("http://schemas.vendor.example/ASPNET/WebControls/UltraWebGrid")
	]
	public partial class UltraWebGrid : BaseDataList, IPostBackDataHandler, IPostBackEventHandler, IUltraLicensedComponent, INamingContainer, Infragistics.WebUI.Design.IGetClientSideEvents, IPlugInConsumer, Infragistics.WebUI.Design.IProvideDesignTimeHtml, ICanEditNavBar, Infragistics.WebUI.Util.Serialization.ISupportPresetSerialization, IUltraCalcParticipant, ICallbackEventHandler, IResolveStyles, Infragistics.WebUI.WebControls.IProvideImageDirectoryResolution, IXPathDataNavigable, IXPathNavigable, ISmartCallbackRender, IProvideStyleSheet, IProvideAppStyling, Infragistics.WebUI.Shared.IProvideDefaultStyles
	{
		/// <summary>
		/// Default style sheet file names for the grid, its optimized variant and the drop-down
		/// combo.
		/// </summary>
		private const string defaultStyleSheetFileName = "ig_grid.css";
		private const string defaultStyleSheetFileNameOpt = "ig_grid_opt.css";
		private const string defaultComboStyleSheetFileName = "ig_combo.css";

		public const string defaultPreset = "InfragisticsDefault.xml";
		/// <summary>
		/// Cache for the preset mask document; the FilterDocument getter fills it once after a
		/// successful load and returns it on later calls.
		/// </summary>
		private XmlDocument filterDoc = null;		
			
		/// <summary>
		/// The grid's layout object, created lazily by DisplayLayout or CreateLayoutObject; bands,
		/// rows and the frame style hang off it, and the style resolver is built around it.
		/// </summary>
		private UltraGridLayout	lo = null;
			
		internal UltraGridLayout		designLayout = null;
		/// <summary>
		/// Rows and bands held aside until CreateLayoutObject runs; when non-null they replace the
		/// layout's own rows and bands there.
		/// </summary>
		internal RowsCollection			tempRows = null;
		internal BandsCollection		tempBands = null;
		private		   string[]			rowPath = null;
		internal bool					enableClientSideSorting = false;
		internal bool					addNewIncl = false;
			
		internal System.Text.StringBuilder	cssClasses = null;
		public  System.Web.UI.Design.TemplatedControlDesigner gridDesigner = null;

			
		/// <summary>
		/// Guards Initialize so the layout is built and the document type detected only once per
		/// control instance.
		/// </summary>
		internal bool				bInitialized = false;

			
		/// <summary>
		/// When set on a postback, Control_Load skips both data source initialization and the
		/// automatic DataBind.
		/// </summary>
		internal bool				bLoadedPostData = false;
		internal bool				isPostDataLoaded = false;
		private bool				isDisposing = false;
		private bool				doNotClearDataSource = false;
				
		private bool needPerformGroupRows = false;
		
		/// <summary>
		/// Holds the single changed cell value under test while ValidationProperty calls
		/// validator.Validate(); the validator reads the property again and receives this value.
		/// </summary>
		private object tempValidationProperty = null;

		//Keep track of the last search so we can get right for search again
		internal UltraGridCell lastSearchedCell = null;
		internal string lookingString = null;
		internal bool backwardSearch = false;
		internal bool findExact = false;


		private System.ComponentModel.IComponent navBar = null;

		private StyleResolver resolver = null;

		internal RendererConsumerBase mRendererConsumer = null;

        /// <summary>
        /// Starts as NotSet; IdentifyDocumentType replaces it once and never changes it afterwards.
        /// </summary>
        private RenderDtdType documentType = RenderDtdType.NotSet;
		
		private bool dropDownCombo = false;

		private bool dropDownComboInitDS = false;
		private System.Text.StringBuilder renderedPostJavaScript = null;

		internal string sqlWhere = null;

		internal string _sortOrder;

		internal int[] rowToExpand = null;
		internal int rowToStart;
		internal int indexToStart = 0;

		internal bool selRowsChanged;
		internal bool selColsChanged;
		internal bool selCellsChanged;
		internal bool gridUpdated;
		internal SelectedRowsCollection oldSelRows;
		internal SelectedCellsCollection oldSelCells;
		internal SelectedColsCollection oldSelCols;
		private int _autoRowCount;
		private bool needDataBind;
		private bool isXmlHttpRequest = false;
		private bool renderStarted;
		private GridRendererBase renderer;
		private System.Web.UI.Design.IDataSourceFieldSchema[] dataSourceSchema;
		private System.Web.UI.DataSourceSelectArguments dsArguments;
		private DBBinding dataBinding;
		/// <summary>
		/// Backing delegates for the grid's events, one field per event; the ClickEventHandler type
		/// serves both the click and the double-click slots.
		/// </summary>
		private FilterPopulatingEventHandler filterPopulatingHandler;
		internal System.Collections.ArrayList _filterValuesGatheredAtBind;
		internal UltraGridColumn _filterColumnForDataAck;
		internal ValueListItemsCollection _filterValueListGatheredAtBind;
		private FilterPopulatedEventHandler filterPopulatedHandler;
		private RowFilterApplyingEventHandler rowFilterApplyingHandler;
		private RowFilterAppliedEventHandler rowFilterAppliedHandler;
		private ActiveCellChangeEventHandler activeCellChangeHandler;
		private ActiveRowChangeEventHandler activeRowChangeHandler;
		private AddRowEventHandler addRowHandler;
		private AddRowBatchEventHandler addRowBatchHandler;
		private ClickCellButtonEventHandler clickCellButtonHandler;
		private ClickEventHandler clickHandler;
		private CollapseRowEventHandler collapseRowHandler;
		private ColumnMoveEventHandler columnMoveHandler;
		private ColumnSizeChangeEventHandler columnSizeChangeHandler;
		private ClickEventHandler dblClickHandler;
		private DeleteRowEventHandler deleteRowHandler;
		private DeleteRowBatchEventHandler deleteRowBatchHandler;
		private ExpandRowEventHandler expandRowHandler;
		private GroupColumnEventHandler groupColumnHandler;
		private InitializeBandEventHandler initializeBandHandler;
		private InitializeDataSourceEventHandler initializeDataSourceHandler;
		private XmlHTTPRequestEventHandler xmlHttpRequestHandler;
		private InitializeFooterEventHandler initializeFooterHandler;
		private InitializeLayoutEventHandler initializeLayoutHandler;
		private InitializeRowEventHandler initializeRowHandler;
		private InitializeGroupByRowEventHandler initializeGroupByRowHandler;
		private MoveRowEventHandler moveRowHandler;
		private PageIndexChangedEventHandler pageIndexChangedHandler;
		private RowSizeChangeEventHandler rowSizeChangeHandler;
		private SelectedCellsChangeEventHandler selectedCellsChangeHandler;
		private SelectedColumnsChangeEventHandler selectedColumnsChangeHandler;
		private SelectedRowsChangeEventHandler selectedRowsChangeHandler;
		private SortColumnEventHandler sortColumnHandler;
		private UnGroupColumnEventHandler unGroupColumnHandler;
		private UpdateGridEventHandler updateGridHandler;
		private UpdateCellEventHandler updateCellHandler;
		private UpdateCellBatchEventHandler updateCellBatchHandler;
		private UpdateRowEventHandler updateRowHandler;
		private UpdateRowBatchEventHandler updateRowBatchHandler;
		private DemandLoadEventHandler demandLoadHandler;
		private System.EventHandler simpleHandler;
		private TemplatedColumnRestoredEventHandler templatedColumnRestoredHandler;
		private Infragistics.WebUI.Shared.UltraLicense license;
		internal System.Xml.XmlDocument _valueXml;
		internal System.Collections.ArrayList filterConditionsViaXmlRequest;
		internal ValueListItemsCollection filterConditionsValueListViaXmlRequest;
		private XmlHTTPRequestType xmlRequestType;
		private bool bInsidePageChange;
		private bool isRendertime;
		private IUltraCalcManager calcManager;
		private IUltraCalcManager lastCalcManagerGridRegisteredTo;
		private object mTag;
		private bool insideOfRaiseComponentChange;
		private bool useAccessibleHeader;
		private ItemCommandEventHandler itemCommandHandler;
		private bool customBind;
		private Infragistics.WebUI.Shared.SmartCallback smartCallback;
		private BindingOption bindingOption;
		private System.Collections.Hashtable xpathAttributes;
		private System.EventHandler secondSimpleHandler;
		private GridWebAgent webAgent;
		private Infragistics.WebUI.Shared.ParsedStyleCollection parsedStyles;
		private Infragistics.WebUI.WebControls.ClientMachine _Client;
		private bool renderInitScriptsInline;

		/// <summary>
		/// Loads the preset mask XML from the assembly's embedded resources and caches it in
		/// filterDoc. If the resource is missing, null is returned and nothing is cached, so each
		/// later call tries again. Any exception during loading is caught, which leaves filterDoc
		/// null. The finally block closes the reader and the stream on every path, including the
		/// early return.
		/// </summary>
		System.Xml.XmlDocument Infragistics.WebUI.Util.Serialization.ISupportPresetSerialization.FilterDocument
		{
			get
			{
				if (this.filterDoc != null)
					return this.filterDoc;

				XmlDocument doc = null;
				Stream stream = null;
				XmlTextReader reader = null;

				try
				{
					stream = typeof(UltraWebGrid).Assembly.GetManifestResourceStream("Infragistics.WebUI.UltraWebGrid.UltraWebGridPresetMask.xml");

					if (stream == null)
						return null;

					reader = new XmlTextReader(stream);
					// A null XmlResolver keeps the reader from resolving external entities or DTDs
					// named in the resource.
					reader.XmlResolver = null;

					doc = new XmlDocument();
					doc.Load(reader);

					// Cached only after Load succeeds, so a parse failure leaves the cache empty
					// for the next call.
					this.filterDoc = doc;
				}
				catch (Exception)
				{
				}
				finally
				{
					if (reader != null)
						reader.Close();
					reader = null;

					if (stream != null)
						stream.Close();
					stream = null;
				}

				return this.filterDoc;
			}
		}

		/// <summary>
		/// Saves the grid's settings as a preset to a file.
		/// </summary>
		public void SavePreset(string filePath, string name, string desc, PresetType presetType)
		{
			// The SavePreset overloads pass the grid itself to the serializer, which decides what
			// is written; they differ only in destination.
			Infragistics.WebUI.Util.Serialization.Serializer.SavePreset(this, filePath, name, desc, presetType);
		}

		/// <summary>
		/// Saves the grid's settings as a preset to a text writer.
		/// </summary>
		public void SavePreset(TextWriter textWriter, string name, string desc, PresetType presetType)
		{
			Infragistics.WebUI.Util.Serialization.Serializer.SavePreset(this, textWriter, name, desc, presetType);
		}

		/// <summary>
		/// Saves the grid's settings as a preset to a stream.
		/// </summary>
		public void SavePreset(Stream stream, string name, string desc, PresetType presetType)
		{
			Infragistics.WebUI.Util.Serialization.Serializer.SavePreset(this, stream, name, desc, presetType);
		}

		/// <summary>
		/// Loads a preset from a file.
		/// </summary>
		public void LoadPreset(string filePath, bool reset)
		{
			// The reset flag goes unchanged to the serializer; the LoadPreset overloads differ
			// only in source.
			Infragistics.WebUI.Util.Serialization.Serializer.LoadPreset(this, filePath, reset);
		}

		/// <summary>
		/// Loads a preset from a stream.
		/// </summary>
		public void LoadPreset(Stream stream, bool reset)
		{
			Infragistics.WebUI.Util.Serialization.Serializer.LoadPreset(this, stream, reset);
		}

		/// <summary>
		/// Loads a preset from a text reader.
		/// </summary>
		public void LoadPreset(TextReader reader, bool reset)
		{
			Infragistics.WebUI.Util.Serialization.Serializer.LoadPreset(this, reader, reset);
		}

		/// <summary>
		/// Returns true for null and for a zero-length string, the same as string.IsNullOrEmpty.
		/// </summary>
		internal static bool IsNullOrEmpty(string s)
		{
			return string.IsNullOrEmpty(s);
		}

		/// <summary>
		/// Controls
		/// </summary>
		public override System.Web.UI.ControlCollection Controls
		{
			get{return base.Controls;}
		}

		internal bool	NeedPerformGroupRows
		{
			get 
			{
				return needPerformGroupRows;
			}
			set 
			{
				needPerformGroupRows = value;
			}
		}

		/// <summary>
		/// Packs three values into one 64-bit key: objectType in bits 48-63, operationType in bits
		/// 32-47 and index in bits 0-31. For example, objectType 2, operationType 1 and index 5
		/// give 0x0002000100000005. The three Get methods below reverse this by masking and
		/// shifting.
		/// </summary>
		internal static ulong CreateCollectionChangeTriplet( ushort operationType, uint index, ushort objectType )
		{
			return	(((ulong)objectType)<<48) | 
				(((ulong)operationType)<<32) |
				index;
		} // grid.CreateCollectionChangeTriplet()
		
		internal static ushort GetOperationTypeFromCollectionChangeTriplet( ulong triplet )
		{
			// Masks bits 32-47 and shifts them down; for 0x0002000100000005 this yields 1.
			return (ushort)((0xffff00000000 & triplet) >> 32);
		} // grid.GetOperationTypeFromCollectionChangeTriplet()
		
		internal static uint GetIndexFromCollectionChangeTriplet( ulong triplet )
		{
			// Keeps the low 32 bits; for 0x0002000100000005 this yields 5.
			return (uint)(0xffffffff & triplet);
		} // grid.GetIndexFromCollectionChangeTriplet()
		
		internal static ushort GetObjectTypeFromCollectionChangeTriplet( ulong triplet )
		{
			// Keeps the top 16 bits; for 0x0002000100000005 this yields 2.
			return (ushort)((triplet & 0xffff000000000000) >> 48);
		} // grid.GetObjectTypeFromCollectionChangeTriplet()
		
		/// <summary>
		/// Gets the object that represents information returned to the client if a client sent the XMLHTTP request.
		/// </summary>
		[System.ComponentModel.Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public XmlHTTPResponse ClientResponse
		{
			// The backing field is created with the control, so this returns an object even before
			// any XMLHTTP request.
			get{return clientResponse;}
		}

		/// <summary>
		/// Value validated by the page validators that target the grid.
		/// </summary>
		[
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			EditorBrowsable(EditorBrowsableState.Never)
		]
		public object ValidationProperty
		{
			// The class's ValidationProperty attribute names this property, so each page validator
			// that targets the grid reads it. Each read advances validatorNumber to the next
			// BaseValidator whose ControlToValidate equals the grid's ID, so successive reads pair
			// up with successive validators in collection order. For every column that lists that
			// validator's ID, each changed post-back cell value is run through the validator in
			// turn.
			get
			{
				// Re-entrant path: while the loop below calls validator.Validate(), that validator
				// reads this property again and gets the one value under test.
				if (this.tempValidationProperty != null)
					return this.tempValidationProperty;

				if (this.Page != null && this.Page.Validators != null && this.Page.Validators.Count > 0)
				{
					// Moves to the next validator. After passing the last one, the counter wraps
					// to zero and the invalid pairs from the previous round are cleared.
					this.validatorNumber++;

					if (this.validatorNumber >= this.Page.Validators.Count)
					{
						this.validatorNumber = 0;
						this.invalidChangedCellPairs.Clear();
					}

					// find the next validator that validates this grid
					while (this.validatorNumber < this.Page.Validators.Count &&
						(!(this.Page.Validators[this.validatorNumber] is BaseValidator) ||
						((BaseValidator)this.Page.Validators[this.validatorNumber]).ControlToValidate != this.ID))
					{
						this.validatorNumber++;
					}

					// If no further validator targets the grid, validatorNumber equals the count
					// and the fallback at the end decides the result.
					if (this.validatorNumber < this.Page.Validators.Count)
					{
						BaseValidator validator = (BaseValidator)this.Page.Validators[this.validatorNumber];
						ChangedCellPair lastPair = null;

						for (int bandIndex = 0; bandIndex < this.Bands.Count; bandIndex++)
						{
							for (int columnIndex = 0; columnIndex < this.Bands[bandIndex].Columns.Count; columnIndex++)
							{
								UltraGridColumn column = this.Bands[bandIndex].Columns[columnIndex];
								UltraGridCell cell = null;

								// Only columns whose validator list holds this validator's ID take
								// part; HasValidators is checked before each index.
								for (int i = 0; column.HasValidators && i < column.Validators.Count; i++)
								{
									if (column.Validators[i].Value == validator.ID)
									{
										ChangedCellPair pair;

										// Each call receives the previous pair's cell and returns
										// the next changed value in the column, and null ends the
										// walk; cell starts as null for each column.
										while ((pair = this.GetChangedPostBackValue(column, cell)) != null)
										{
											this.tempValidationProperty = pair.ChangedValue;
											validator.Validate();

											// A failing value is recorded in
											// invalidChangedCellPairs and becomes the candidate
											// result; for a RequiredFieldValidator a passing value
											// becomes the candidate as well.
											if (!validator.IsValid)
											{
												this.invalidChangedCellPairs.Add(pair);
												lastPair = pair;
											}
											else if (validator is RequiredFieldValidator)
											{
												lastPair = pair;
											}

											cell = pair.Cell;
										}
									}
								}
							}

							// Clears the re-entrant value before returning, so a later read
							// outside this loop does not pick up a cell value. If a pair was
							// recorded, the last pair's value is returned to the validator that
							// read the property.
							this.tempValidationProperty = null;

							if (lastPair != null)
								return lastPair.ChangedValue;
						}
					}
				}

				// Fallback when nothing was recorded. A RequiredFieldValidator receives true,
				// which converts to a non-empty string, so it passes. Any other validator receives
				// null.
				if (this.Page.Validators != null && this.Page.Validators.Count > 0 &&
					this.validatorNumber < this.Page.Validators.Count &&
					this.Page.Validators[this.validatorNumber] != null &&
					this.Page.Validators[this.validatorNumber] is RequiredFieldValidator)
					return true;

				return null;
			}
		}
		
		
		private		 System.Collections.ArrayList		addedRowsLevels = new System.Collections.ArrayList();
		private		 System.Collections.ArrayList		deletedRowsLevels = new System.Collections.ArrayList();
		internal bool				bCreateChildrenAllowed = true;
		
		internal int				expandingRow = -1;
		
		/// <summary>
		/// Starts at -1 so the first read of ValidationProperty lands on index 0.
		/// </summary>
		private					int			validatorNumber = -1;
		/// <summary>
		/// Pairs that failed validation in the current round; cleared when ValidationProperty wraps
		/// back to the first validator.
		/// </summary>
		internal	 System.Collections.ArrayList
								invalidChangedCellPairs = new System.Collections.ArrayList();
		
		
		private					XmlHTTPResponse		clientResponse = new XmlHTTPResponse();
		
		internal				int			serverRowsLength = -1;

		/// <summary>
		/// Contains the ID of the DataSource control to which this data-bound control is bound.
		/// </summary>
		private		 string		boundDataSourceID = System.String.Empty;
		private		 string		designDataSourceID = System.String.Empty;
		private bool				firstTimeInit = true;			

		internal string _value = "";
		private string _eventArguments = "";
		internal string filterConditionsColumn = "";
		internal string filterConditionsParentRowId = "";
		private string caption = string.Empty;
		internal string imageDirectory = string.Empty;

		/// <summary>
		/// ctor.
		/// </summary>
		public UltraWebGrid()
		{
			// The data-binding helper is created first. LicenseManager.Validate throws if no valid
			// license is granted. The layout is not built here; it appears on first DisplayLayout
			// access or in Initialize.
			dataBinding = new DBBinding(this);
			
			license = LicenseManager.Validate( typeof(UltraWebGrid), this) as UltraLicense;
			mRendererConsumer = new RendererConsumerBase();
		}

		/// <summary>
		/// Creates a style resolver around the current layout on first use; DisplayLayout and
		/// CreateLayoutObject also replace it whenever they create a layout, which keeps the
		/// resolver and the layout paired.
		/// </summary>
		private StyleResolver Resolver
		{
			get
			{
				if (null == this.resolver)
					this.resolver = new StyleResolver(lo);

				return this.resolver;
			}
		}
		
		/// <summary>
		/// ctor.
		/// </summary>
		/// <param name="id">Id</param>
		public UltraWebGrid(string id) : this()
		{			
			// ID is set before Initialize so that the layout name, which is taken from ClientID,
			// reflects it.
			this.ID = id;
			this.license = LicenseManager.Validate( typeof(UltraWebGrid), this) as UltraLicense;
			this.mRendererConsumer = new RendererConsumerBase();
			this.Initialize();
		}


		/// <summary>
		/// GetGridName
		/// </summary>
		/// <returns>String</returns>
		internal string GetGridName() 
		{
			// Builds the name from ClientID with every underscore replaced by 'x'; for example,
			// ctl00_Grid1 becomes ctl00xGrid1, and a null ClientID gives an empty string.
			string name = this.ClientID;
			name = name == null ? string.Empty : name;

			name = name.Replace("_", "x");

			return name;
		}

		/// <summary>
		/// Initialize
		/// </summary>
		internal void Initialize()
		{
			//return if initialized
			if (this.bInitialized)
				return;
							
			// The layout must exist before Bands is read. Page may still be null here;
			// IdentifyDocumentType then leaves the type Unknown.
			this.CreateLayoutObject();

			this.BoundDataSourceID = this.DataSourceID;
			
			this.IdentifyDocumentType(this.Page);

			// Set last, so an exception in any step above leaves the grid uninitialized and a
			// later call starts over.
			this.bInitialized = true;
		}

		/// <summary>
		/// Creates the layout if needed, then links every part back to it and to the grid: the
		/// bands, each band's column collection, each column's owning collection, and the add-new
		/// and group-by boxes. It also ensures at least one band exists, so Bands[0] is valid for
		/// the root rows and the key field.
		/// </summary>
		private void CreateLayoutObject()
		{
			//create the display layout object if not null
			if (null == this.lo)
			{
				this.lo = new UltraGridLayout();
				this.lo.Grid = this;

				this.resolver = new StyleResolver(lo);
			}

			// The name is refreshed on every call, because ClientID may have changed since the
			// layout was created.
			this.lo.Name = this.GetGridName();

			if (this.tempBands != null)
				this.lo.setBands(this.tempBands);

			if (this.tempRows != null)
				this.lo.Rows = this.tempRows;

			this.lo.Bands.Lo = this.lo;

			if (this.lo.HasAddNewBox)
				this.lo.AddNewBox.lo = this.lo;

			if (this.lo.GroupByBox != null)
				this.lo.GroupByBox.lo = this.lo;

			// An empty layout gets a default band so that the root rows and the DataKeyField step
			// below can use Bands[0].
			if (0 == this.lo.Bands.Count) 
			{
				UltraGridBand band = new UltraGridBand();
				this.lo.Bands.Add(band);
				this.lo.Rows.Band = band;
			}

			foreach(UltraGridBand band in this.lo.Bands)
			{
				band.Layout = this.lo;
				band.Columns.setBand(band);

				foreach (UltraGridColumn column in band.Columns)
					column.setPrimaryCollection(band.Columns);
			}

			lo.Grid = this;

			int rowCount = lo.Rows.Count;

			// Root rows are pointed at the first band again, even if the rows were replaced above.
			lo.Rows.Band = lo.Bands[0];

			// A non-empty grid DataKeyField overrides the first band's key field; an empty one
			// leaves the band's setting unchanged.
			if (DataKeyField != null && DataKeyField.Length > 0)
			{
				lo.Bands[0].DataKeyField = DataKeyField;
			}
		}

		/// <summary>
		/// OnDataPropertyChanged
		/// </summary>
		protected override void OnDataPropertyChanged()
		{
			// When both DataSource and DataSourceID are cleared, the scroll offsets and the
			// starting row are reset to zero, so the next binding starts at the top.
			base.OnDataPropertyChanged ();

			if (null == this.DataSource)
			{
				if (null == this.DataSourceID || 0 == this.DataSourceID.Length )
				{
					if (this.DisplayLayout != null)
					{
						this.DisplayLayout.ScrollTop = 0;
						this.DisplayLayout.ScrollLeft = 0;
						this.rowToStart = 0;
					}
				}
			}
		}

		/// <summary>
		/// OnLoad
		/// </summary>
		protected override void OnLoad(System.EventArgs e)
		{
			// Base first: Load handlers run before the grid tries to bind itself.
			base.OnLoad (e);
			Control_Load();
		}

		protected override void OnInit(System.EventArgs e)
		{
			// App styling is applied before base.OnInit raises Init. Then the layout is built and
			// each band's columns are initialized. Registration with a calc manager happens here
			// only if one was already assigned.
			this.WebAgent.HandleAppStylingOnInit(this);
			base.OnInit(e);

			Control_Init();

			if (this.calcManager != null)
				this.RegisterWithCalcManager();
        }
		private void Control_Init()
		{
            this.Initialize();

			// The count is read once; Initialize has already ensured there is at least one band.
			for (int i = 0, count = this.Bands.Count; i < count; i++)
				this.Bands[i].Columns.OnInit();
		}

		private void Control_Load()
		{
            // Xml load-on-demand needs data from an InitializeDataSource handler or a
            // DataSourceID, unless the current request is itself an XmlHttp request; otherwise a
            // localized exception is thrown.
            if (this.DisplayLayout.LoadOnDemand == Infragistics.WebUI.UltraWebGrid.LoadOnDemand.Xml &&
                !this.InitializeDataSourceHandled() && !IsBoundUsingDataSourceID && !this.IsXmlHttpRequest)
                throw new Exception(SR.GetString("LD_UltraGridLayout_LoadOnDemand_Xml_Settings"));

			this.FindCalcManagerAndRegisterWithIt();

			// Automatic binding is skipped only on a postback whose post data is already loaded; a
			// first request or any other postback continues.
			if ( ! ( this.Page.IsPostBack && bLoadedPostData ) )
			{
				if (Rows.Count == 0)
				{
					// OnInitializeDataSource runs first, and a true result short-circuits the
					// rest. A drop-down combo with neither DataSourceID nor DataSource also counts
					// as handled, so DataBind is not called.
					bool handled = this.OnInitializeDataSource() ||
						(DropDownCombo && !IsBoundUsingDataSourceID && DataSource == null);

                    // With a DataSourceID, DataBind is called here only on postbacks, never on the
                    // first request.
                    if (!handled && (!IsBoundUsingDataSourceID || this.Page.IsPostBack))
						this.DataBind ();
				}
			}

		}

		# region Properties

		# region DisplayLayout property

		/// <summary>
		/// Returns null instead of creating a layout when none exists yet.
		/// </summary>
		object Infragistics.WebUI.Design.IGetClientSideEvents.GetClientSideEvents()
		{
			if (lo == null)
				return null;

			return this.DisplayLayout.ClientSideEvents;
		}

		string Infragistics.WebUI.Design.IGetClientSideEvents.GetClientSideControlName()
		{
			// Returns the server ID, not the name that GetGridName derives from ClientID.
			return this.ID;
		}

		/// <summary>
		/// DisplayLayout
		/// </summary>
		[
			PersistenceMode(PersistenceMode.InnerProperty),
			NotifyParentProperty(true),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_DisplayLayout"),
			TypeConverter(typeof(ExpandableObjectConverter)), 
			DesignerSerializationVisibility(DesignerSerializationVisibility.Content)
		]
		public UltraGridLayout DisplayLayout
		{
			get	
			{
				// Creates a bare layout on first access, without the band and linking work of
				// CreateLayoutObject, and pairs a new style resolver with it.
				if (lo == null)
				{
					lo = new UltraGridLayout();
					lo.Grid = this;

					resolver = new StyleResolver(lo);
				}
	
				return lo;
			}
		}


		# endregion

		#region Page

		/// <summary>
		/// CssClass
		/// </summary>
		[
			Browsable(false),
			EditorBrowsable(EditorBrowsableState.Never),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public override string CssClass
		{
			get
			{
				// The CSS class lives on the frame style. The getter may create the layout, but
				// the setter drops the value when no layout exists yet.
				return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).CssClass;
			}
			set
			{
				if (lo != null) 
				{
					((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).CssClass = value;
				}
			}
		}

		/// <summary>
		/// Enabled
		/// </summary>
		[
			Browsable(false),
			EditorBrowsable(EditorBrowsableState.Never)
		]
		public override bool Enabled
		{
			// Always reports true and ignores assignments; ToolTip and AccessKey below likewise
			// always return an empty string and discard assignments.
			get { return true; }
			set { }
		}
		
		/// <summary>
		/// ToolTip
		/// </summary>
		[
			Browsable(false),
			EditorBrowsable(EditorBrowsableState.Never)
		]
		public override string ToolTip
		{
			get { return ""; }
			set { }
		}
		
		/// <summary>
		/// Get/Set the AccessKey for the grid.
		/// </summary>
		[
			Browsable(false),
			EditorBrowsable(EditorBrowsableState.Never)
		]
		public override string AccessKey
		{
			get
			{
				return "";
			}
			set
			{
			}
		}
		#endregion

		# region Browser

		/// <summary>
		/// The browser level: IE4 or IE3 or high/low
		/// </summary>
		[
			LocalizedCategory("LC_Behavior"),
			DefaultValue(typeof(BrowserLevel), "Auto"),
			NotifyParentProperty(true),
			LocalizedDescription("LD_UltraWebGrid_P_Browser")
		]
		public BrowserLevel Browser
		{
			get
			{
				// Stored in ViewState; returns Auto when never set.
				object tempObj = this.ViewState["Browser"];

				if (tempObj != null)
					return (BrowserLevel)tempObj;

				return BrowserLevel.Auto;
			}
			set
			{
				//Manage the supporting property settings based
				//on whether the browser property is going to low or high
				if (value != BrowserLevel.Xml)
				{
					// Any level other than Xml resets Xml-only settings: a set ReadOnly goes back
					// to NotSet, Xml load-on-demand goes to NotSet, and client-side column moving
					// becomes server-side at grid and band level. Choosing Xml changes none of
					// these.
					if (this.DisplayLayout != null)
					{
						if (this.DisplayLayout.ReadOnly != ReadOnly.NotSet)
							this.DisplayLayout.ReadOnly = ReadOnly.NotSet;

						if (DisplayLayout.LoadOnDemand == LoadOnDemand.Xml)
							this.DisplayLayout.LoadOnDemand = LoadOnDemand.NotSet;

						//Col Moving both at grid level and band level
						if (this.DisplayLayout.AllowColumnMovingDefault == AllowColumnMoving.OnClient)
							this.DisplayLayout.AllowColumnMovingDefault = AllowColumnMoving.OnServer;
						//Loop thru the bands
						for (int i = 0; i < this.Bands.Count; i++)
						{
							if (this.Bands[i].AllowColumnMoving == AllowColumnMoving.OnClient)
								this.Bands[i].AllowColumnMoving = AllowColumnMoving.OnServer;
						}
					}
				}
				
				// Written after the adjustments, so even Auto is stored explicitly in ViewState.
				this.ViewState["Browser"] = value;
			}
		}

		/// <summary>
		/// DocumentType
		/// </summary>
		protected internal RenderDtdType DocumentType
		{
			get { return this.documentType; }
		}

		/// <summary>
		/// IsXHTML
		/// </summary>
		internal bool IsXHTML
		{
			get 
			{  
				// True only for the two XHTML types; Unknown, DefaultMissing and all other values
				// count as non-XHTML.
				return this.DocumentType == RenderDtdType.Xhtml10Transitional ||
					this.DocumentType == RenderDtdType.Xhtml11Strict;	
			}
		}

		/// <summary>
		/// IdentifyDocumentType
		/// </summary>
		/// <param name="p"></param>
		protected void IdentifyDocumentType(System.Web.UI.Page p)
		{
			// Runs once, because any value other than NotSet, including Unknown, is final. It
			// takes the page's first control, descending through nested master pages to their
			// first child. If that control is a literal, its upper-cased text is parsed for a
			// DOCTYPE.
			if (this.documentType != RenderDtdType.NotSet)
				return;

			// Unknown remains when there is no page, the page has no controls, or the first
			// control is not a literal.
			this.documentType = RenderDtdType.Unknown;

			System.Web.UI.LiteralControl firstControl = null;
			if (p != null && null != p.Controls && p.Controls.Count > 0)
			{
				Control control = p.Controls[0];

				// If we find a master page, get its first child
				while (null != control && control is System.Web.UI.MasterPage)
				{
					if (control.Controls.Count > 0)
						control = control.Controls[0];
					else
						control = null;
				}

				firstControl = control as System.Web.UI.LiteralControl;
				if (firstControl != null)
				{
					// Upper-casing once lets every later search use upper-case literals, whatever
					// the markup's casing.
					string text = firstControl.Text.ToUpperInvariant();

					// Find the DOCTYPE tag.
					int docTypeStarterIndex = text.IndexOf("<!DOCTYPE HTML");
					if (docTypeStarterIndex > -1)
					{
						int doctypeEnderIndex = text.IndexOf(">", docTypeStarterIndex);
						// Cuts the text down to the DOCTYPE declaration, up to but not including
						// the first '>' after it.
						text = text.Substring(docTypeStarterIndex, doctypeEnderIndex - docTypeStarterIndex);

						// Find the DTD specified after the DOCTYPE.
						int dtdStarterIndex = text.IndexOf("-//W3C//DTD ", 0);
						
						// DTD found.
						if (dtdStarterIndex > -1)
						{
							// ========== XHTML 1.0
							int foundIndex = text.IndexOf("XHTML 1.0", dtdStarterIndex + "-//W3C//DTD ".Length);
							// For example, the DTD "-//W3C//DTD XHTML 1.0 Transitional//EN"
							// matches here and gives Xhtml10Transitional.
							if (foundIndex > -1)
							{
								// Transitional.
								if (text.IndexOf("TRANSITIONAL", foundIndex + "XHTML 1.0".Length) != -1)
									this.documentType = RenderDtdType.Xhtml10Transitional;
								// Strict.
								else if (text.IndexOf("STRICT", foundIndex + "XHTML 1.0".Length) != -1)
									this.documentType = RenderDtdType.Xhtml10Transitional;
								// Other.
								else
									this.documentType = RenderDtdType.Other;


								return;
							}

							// ========== XHTML 1.1
							foundIndex = text.IndexOf("XHTML 1.1//EN", 0);
							// XHTML 1.1 is searched from the start of the cut text rather than
							// after the DTD marker, and any match gives Xhtml11Strict.
							if (foundIndex > -1)
							{
								this.documentType = RenderDtdType.Xhtml11Strict;

								return;
							}

							// ========== HTML 4.0
							foundIndex = text.IndexOf("HTML 4.0", dtdStarterIndex + "-//W3C//DTD ".Length);
							// Keywords are searched from 9 characters past the match, which skips
							// "HTML 4.0" and one more character. For example, "-//W3C//DTD HTML
							// 4.01//EN" has no Transitional or Frameset but still contains "//",
							// so it gives Html40Strict.
							if (foundIndex > -1)
							{
								// Transitional.
								if (text.IndexOf("TRANSITIONAL", foundIndex + 9) != -1)
									this.documentType = RenderDtdType.Html40Transitional;
								// Frameset
								else if (text.IndexOf("FRAMESET", foundIndex + 9) != -1)
									this.documentType = RenderDtdType.Html40Frameset;
								// Strict.
								else if (text.IndexOf("//", foundIndex + 9) != -1)
									this.documentType = RenderDtdType.Html40Strict;
								// Other.
								else
									this.documentType = RenderDtdType.Other;


								return;
							}

							// We have found an unrecognized DTD. 
							this.documentType = RenderDtdType.Other;



							return;
						}
						// doc type tag found, but the DTD is not there.
						else
						{
							this.documentType = RenderDtdType.Other;



							return;
						}
					}
					else
					{
						// A literal first control with no DOCTYPE gives DefaultMissing, which is
						// distinct from Unknown.
						this.documentType = RenderDtdType.DefaultMissing;
					}
				}
			}



			return;
		}
		#endregion
		#region BackColor
		/// <summary>
		/// Get/Set the background color for the grid (cascades into the framestyle but overrides the framestyle if framestyle was provided).
		/// </summary>
		[
			PersistenceMode(PersistenceMode.InnerProperty),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_BackColor")
		]
		public override Color BackColor
		{
			get
			{
				// Appearance values are stored on the layout's frame style, not on the control's
				// own style, and reading them creates the layout if needed.
				return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BackColor;
			}
			set
			{
				((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BackColor = value;
				// The change notification is raised only at design time here and in the other
				// color and width setters.
				if (this.IsDesign)
					RaiseComponentChanged ();
			}
		}
		#endregion

		#region BorderColor
		/// <summary>
		/// Get/Set the border color for the grid (cascades into the framestyle but overrides the framestyle if framestyle was provided). 
		/// </summary>
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_BorderColor")
		]
		public override Color BorderColor
		{
			get
			{
				return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BorderColor;
			}
			set
			{
				((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BorderColor = value;
				if (this.IsDesign)
					RaiseComponentChanged ();
			}
		}
		#endregion
		#region BorderStyle
		/// <summary>
		/// Get/Set the border style for the grid (cascades into the framestyle but overrides the framestyle if framestyle was provided).
		/// </summary>
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_BorderStyle")
		]
		public override BorderStyle BorderStyle
		{
			get
			{
				return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BorderStyle;
			}
			set 
			{
				((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BorderStyle = value;
				// Unlike the color setters, this raises the change notification without checking
				// IsDesign.
				RaiseComponentChanged ();
			}
		}
		#endregion

		#region BorderWidth
		/// <summary>
		///Get/Set the border width for the grid (cascades into the framestyle but overrides the framestyle if framestyle was provided).
		/// </summary>
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_BorderWidth")
		]
		public override Unit BorderWidth
		{
			get {return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BorderWidth;}
			set 
			{
				((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).BorderWidth = value;

				if (this.IsDesign)
					RaiseComponentChanged ();
			}
		}
		#endregion

		#region Font
		/// <summary>
		/// Font - Provide the font object that has the font information for the grid (cascades into the framestyle but overrides the framestyle if framestyle was provided).
		/// </summary>
		[
			NotifyParentProperty(true),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_Font")
		]
		public override FontInfo Font
		{
			// Getter only: the returned FontInfo is changed in place.
			get {return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).Font;}
		}
		#endregion

		#region ForeColor
		/// <summary>
		/// Get/Set the fore ground color for the grid (cascades into the framestyle but overrides the framestyle if framestyle was provided).
		/// </summary>
		[
			NotifyParentProperty(true), 
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_ForeColor")
		]
		public override Color ForeColor
		{
			get
			{
				return ((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).ForeColor;
			}
			set
			{
				((System.Web.UI.WebControls.Style)this.DisplayLayout.FrameStyle).ForeColor = value;
				if (this.IsDesign)
					RaiseComponentChanged ();
			}
		}
		#endregion

		#region CellStyles

		#region CellPadding
		/// <summary>
		///CellPadding
		/// </summary>
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			DefaultValue(0),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_CellPadding")
		]
		public int CellPadding
		{
			get
			{
				// Kept on the layout as the grid-wide default rather than on the frame style; the
				// setters here and for CellSpacing raise the change notification on every
				// assignment.
				return this.DisplayLayout.CellPaddingDefault;
			}
			set
			{
				this.DisplayLayout.CellPaddingDefault = value;

				RaiseComponentChanged ();
			}
		}
		#endregion

		#region CellSpacing
		/// <summary>
		/// CellSpacing
		/// </summary>
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			DefaultValue(0),
			LocalizedCategory("LC_Appearance"),
			LocalizedDescription("LD_UltraWebGrid_P_CellSpacing")
		]
		public int CellSpacing
		{
			get
			{
				return this.DisplayLayout.CellSpacingDefault;
			}
			set
			{
				this.DisplayLayout.CellSpacingDefault = value;

				RaiseComponentChanged ();
			}
		}
		#endregion

		#region HorizontalAlign
		/// <summary>
		/// HorizontalAlign
		/// </summary>
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			NotifyParentProperty(true),
			DefaultValue(HorizontalAlign.NotSet),
			Browsable(false),
			LocalizedDescription("LD_UltraWebGrid_P_HorizontalAlign")
		]
		public HorizontalAlign HorizontalAlign
		{
			get
			{
				// Reads and writes the frame style directly, without the cast that the other
				// appearance properties use.
				return this.DisplayLayout.FrameStyle.HorizontalAlign;
			}
			set
			{
				this.DisplayLayout.FrameStyle.HorizontalAlign = value;
				RaiseComponentChanged ();
			}
		}
		#endregion

		#endregion
		#endregion
	}

	
}

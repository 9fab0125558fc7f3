/*
 * Builds the grid's client-side settings as one JavaScript array literal string, plus cached CSS
 * class name lookups and an escaping helper for the page URL. RenderGridPropertiesArray first
 * walks every band and column: in OutlookGroupBy view it counts group-by columns and band labels,
 * and in any view a column with MergeCells turns off the shared allowClientSort flag. It then
 * makes sure the pager has a page count and works out the page URL. Last, it joins layout
 * defaults, class names, image URLs, accessibility text and filter descriptors into nested arrays
 * in a fixed order. The class name getters resolve each name once and keep it in a resolved* field
 * for later calls on the same renderer.
 */
#region Using directives
using Infragistics.WebUI.Shared;
using System;
using System.Text;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;
#endregion
namespace Infragistics.WebUI.UltraWebGrid
{
	#region RenderDHTMLGrid
	/// <summary>
	/// render topmost table that is the bounding reference in dht grid
	/// in IE5 and IESmart
	/// </summary>
	internal partial class RenderDHTMLGrid : GridRendererBase
    {
		/// <summary>
		/// Only forwards the layout to the base constructor; no renderer fields are initialized
		/// here.
		/// </summary>
		internal RenderDHTMLGrid(UltraGridLayout lo) : base(lo) { }

        #region RenderGridPropertiesArray
        /// <summary>
        /// Returns a bracketed, comma-separated array whose entries have no names, so each entry's
        /// position is its meaning; adding, removing or reordering one shifts every later index.
        /// Calling it has side effects: it may set allowClientSort to false and may make the grid
        /// calculate its page count. StationaryMargins is emitted only for IE6, IE5 or an up-level
        /// Netscape browser and is 0 otherwise. The activation border and the filter condition list
        /// go out as nested arrays.
        /// </summary>
        internal override string RenderGridPropertiesArray()
		{
			// Stays 0 outside OutlookGroupBy view, so other views always emit 0 in the group count
			// slot.
			int intGroups = 0;

			// Determine # of Groups in order to calculate Group Index
			if ( lo.ViewType == ViewType.OutlookGroupBy )
			{
                // Each band adds its group-by columns and then, depending on ShowBandLabels,
                // possibly one label. Example with two bands, where band 0 has one group-by column
                // and band 1 has none: All gives 1+1 for band 0 and +1 for band 1, a total of 3.
                // AllWithGroupByColumnsOnly gives 2, because band 1 added nothing.
                // IntermediateBandsOnly also gives 2, because band 0 is not the last band.
                for (int i = 0; i < lo.Bands.Count; i++ )
				{
					// Snapshot of the running total, compared afterwards to tell whether this band
					// added any group-by column.
					int oldGroups = intGroups;
                    for ( int j = 0; j < lo.Bands[i].Columns.Count; j++ )
                    {
                        if (lo.Bands[i].Columns[j].IsGroupByColumn )
							intGroups++;

                        // Unlike the other branch, this loop never stops early once sorting is
                        // disabled, because every column still has to be counted for groups.
                        if ( lo.Bands[i].Columns[j].MergeCells )
                            allowClientSort = false;
                    }

                    // Add band label
                    if ( lo.GroupByBox.ShowBandLabels == Infragistics.WebUI.UltraWebGrid.ShowBandLabels.All )
						intGroups++;

                    // Add band label if column in prior band has been added
                    else if ( lo.GroupByBox.ShowBandLabels == Infragistics.WebUI.UltraWebGrid.ShowBandLabels.AllWithGroupByColumnsOnly
						&& intGroups != oldGroups )
						intGroups++;

                    // Add band label if column in prior band has been added and this is an intermediate band
                    else if ( lo.GroupByBox.ShowBandLabels == Infragistics.WebUI.UltraWebGrid.ShowBandLabels.IntermediateBandsOnly
						|| lo.GroupByBox.ShowBandLabels == Infragistics.WebUI.UltraWebGrid.ShowBandLabels.None )
                    {
                        // IntermediateBandsOnly and None are handled the same way here: a label
                        // counts only when this band added a group-by column and it is not the
                        // last band. Example: two bands, each with one group-by column, gives 2
                        // after band 0 and 3 after band 1, with no label for the last band.
                        if ( intGroups != oldGroups && i < lo.Bands.Count - 1 )
							intGroups++;
                    }
                }
			}
			else
			{
                // Outside grouped view only the merge check matters, so both loop conditions stop
                // as soon as allowClientSort is false; if it was already false, no column is
                // visited at all.
                for ( int bandIndex = 0; bandIndex < lo.Bands.Count && allowClientSort; bandIndex++ )
				{
                    for ( int colIndex = 0; colIndex < lo.Bands[bandIndex].Columns.Count && allowClientSort; colIndex++ )
                    {
                        if ( lo.Bands[bandIndex].Columns[colIndex].MergeCells )
                        {
                            allowClientSort = false;
                        }
                    }
                }
			}

            // A PageCount of -1 stands for a count not yet worked out; it is calculated here so
            // that the PageCount slot emitted below holds a real value when paging is on.
            if ( lo.Pager.AllowPaging && lo.Pager.PageCount == -1 )
            {
                lo.Grid.CalculatePageCount();
            }

            // Stays empty at design time or when the grid has no Page, so the URL slot then holds
            // an empty string.
            string pageURL = String.Empty;

            if (!lo.Grid.IsDesign && lo.Grid.Page != null)
            {
                // AbsoluteUri is the full request URL, including any query string.
                pageURL = lo.Grid.Page.Request.Url.AbsoluteUri;

                // The two paths differ when the request was handed off to another file for
                // execution. The requested path is then swapped for the executing one, so
                // "/a.aspx?x=1" becomes "/b.aspx?x=1". Replace swaps every occurrence of the
                // requested path, not just the first.
                if (!lo.Grid.Page.Request.FilePath.Equals(lo.Grid.Page.Request.CurrentExecutionFilePath))
                {
                    pageURL = pageURL.Replace(lo.Grid.Page.Request.FilePath, lo.Grid.Page.Request.CurrentExecutionFilePath);
                }
            }

			// Do not show section 508 tooltips and alt text for non-endusers
			bool section508Compliant = lo.Section508Compliant;

            // End User Features Array
			return "[" +
                addNewIncl.ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture) + "," +
                ((int) lo.AddNewBox.View) + "," +
                ((int) lo.AllowAddNewDefault) + "," +
                ((int) lo.AllowColSizingDefault) + "," +
                ((int) lo.AllowDeleteDefault) + "," +
                ((int) lo.AllowSortingDefault) + "," +
                "\"" + GetItemClassName() + "\"," +
                "\"" + GetAltClassName() + "\"," +
                ((int) lo.AllowUpdateDefault) + "," +
                ((int) lo.CellClickActionDefault) + "," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.Edit) + "\"," +
                ((int) lo.ExpandableDefault) + "," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.Footer) + "\"," +
                "\"" + GetGroupClassName() + "\"," +
                intGroups + "," +
                "\"" + lo.Grid.WebAgent.GetObjectRoleClassName(lo, GridStyleRole.Header) + "\"," +
                ((int) lo.HeaderClickActionDefault) + "," +
                ((int) lo.IndentationDefault) + "," +
                "\"" + lo.NullTextDefault + "\"," +
                "\"" + GetRowExpAreaClassName() + "\"," +
                "\"" + GetRowLabelClassName() + "\"," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.SelGrp) + "\"," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.SelHeader) + "\"," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.Sel) + "\"," +
                ((int) lo.RowSizingDefault) + "," +
                ((int) lo.SelectTypeCellDefault) + "," +
                ((int) lo.SelectTypeColDefault) + "," +
                ((int) lo.SelectTypeRowDefault) + "," +
                ((int) lo.GroupByBox.ShowBandLabels) + "," +
                ((int) lo.ViewType) + "," +
                lo.Pager.AllowPaging.ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture) + "," +
                lo.Pager.PageCount + "," +
                lo.Pager.CurrentPageIndex + "," +
                lo.Pager.PageSize + "," +
                "\"" + lo.ImageUrls.CollapseImageResolved + "\"," +
                "\"" + lo.ImageUrls.ExpandImageResolved + "\"," +
                "\"" + lo.ImageUrls.CurrentRowImageResolved + "\"," +
                "\"" + lo.ImageUrls.CurrentEditRowImageResolved + "\"," +
                "\"" + lo.ImageUrls.NewRowImageResolved + "\"," +
                "\"" + lo.ImageUrls.BlankImageResolved + "\"," +
                "\"" + lo.ImageUrls.SortAscendingResolved + "\"," +
                "\"" + lo.ImageUrls.SortDescendingResolved + "\"," +

                // Activation Object
                "[" + lo.ActivationObject.AllowActivation.ToString().ToLower(CultureInfo.CurrentCulture) + "," +
                "\"" + "#" + tohex(lo.ActivationObject.BorderColor.ToArgb()) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderStyle != BorderStyle.NotSet ? lo.ActivationObject.BorderStyle.ToString() : "") + "\"" + "," +
                "\"" + lo.ActivationObject.BorderWidth.ToString() + "\"" + "," +
                "[" + "\"" + (lo.ActivationObject.BorderDetails.ColorLeft.IsEmpty ? "" : "#" + tohex(lo.ActivationObject.BorderDetails.ColorLeft.ToArgb())) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.ColorTop.IsEmpty ? "" : "#" + tohex(lo.ActivationObject.BorderDetails.ColorTop.ToArgb())) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.ColorRight.IsEmpty ? "" : "#" + tohex(lo.ActivationObject.BorderDetails.ColorRight.ToArgb())) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.ColorBottom.IsEmpty ? "" : "#" + tohex(lo.ActivationObject.BorderDetails.ColorBottom.ToArgb())) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.StyleLeft != BorderStyle.NotSet ? lo.ActivationObject.BorderDetails.StyleLeft.ToString() : "") + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.StyleTop != BorderStyle.NotSet ? lo.ActivationObject.BorderDetails.StyleTop.ToString() : "") + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.StyleRight != BorderStyle.NotSet ? lo.ActivationObject.BorderDetails.StyleRight.ToString() : "") + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.StyleBottom != BorderStyle.NotSet ? lo.ActivationObject.BorderDetails.StyleBottom.ToString() : "") + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.WidthLeft.ToString()) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.WidthTop.ToString()) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.WidthRight.ToString()) + "\"" + "," +
                "\"" + (lo.ActivationObject.BorderDetails.WidthBottom.ToString()) + "\"" + "]" +
                "]" +
                "," +

                // CurrentCulture.NumberFormat.CurrencyGroupSeparator/CurrencyDecimalSeparator for DHTML object
                "\"" + CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator + "|" +
                        CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator + "\"" + "," +

				((int) lo.RowSelectorsDefault) + "," +
                "\"" + lo.Grid.UniqueID + "\"" + "," +
                (lo.Browser == BrowserTarget.IE6 ||
                lo.Browser == BrowserTarget.IE5 ||
                lo.IsNetscapeUpLevelBrowser() ? (int) lo.StationaryMargins : 0) + "," +
                ((int) lo.LoadOnDemand) + "," +
                "\"" + (lo.ImageUrls.RowLabelBlankImage == "" ? "" : lo.ImageUrls.RowLabelBlankImageResolved) + "\"" + "," +
                lo.EnableInternalRowsManagement.ToString().ToLower(System.Globalization.CultureInfo.CurrentCulture) + "," +
                ((int) lo.TabDirection) + "," +
                "\"" + lo.Grid.ClientID + "\"" + "," +
                lo.DefaultCentury + "," +
                useFixedHeaders.ToString().ToLower() + "," +
                ((int) lo.FixedHeaderIndicatorDefault) + "," +
                "\"" + lo.ImageUrls.FixedHeaderOnImageResolved + "\"" + "," +
                "\"" + lo.ImageUrls.FixedHeaderOffImageResolved + "\"" + "," +
                ((int) lo.FixedColumnScrollType) + "," +
                ((int) lo.TableLayout) + "," +
                ((int) lo.AllowRowNumberingDefault) + "," +
                (lo.EnableClientSideRenumbering ? "1" : "0") + "," +
                ((int) lo.XmlLoadOnDemandType) + "," +
                (section508Compliant ? "1" : "0") + "," +
                "\"" + SR.GetString("Section508RowTooltipFormat") + "\"" + "," +
                "\"" + SR.GetString("Section508ChildRowTooltipFormat") + "\"" + "," +
                "\"" + lo.FilterOptionsDefault.GetFilterDropDownClassName() + "\"" + "," +
                "\"" + lo.FilterOptionsDefault.GetFilterHighlightRowClassName() + "\"" + "," +
                "\"" + lo.ImageUrls.FilterImageResolved + "\"" + "," +
                "\"" + lo.ImageUrls.FilterAppliedImageResolved + "\"" + "," +
                "\"" + "" + "\"" + "," +
                "\"" + ((lo.Grid.Page == null) ? "ig_progressIndicator.gif" : Infragistics.WebUI.Shared.ImageUrls.getProgressIndicatorImage(lo.Grid.Page)) + "\"" + "," +
                lo.EnableProgressIndicator.ToString().ToLower() + "," +
                ((int) lo.CellTitleModeResolved)+ "," +
                ((int) lo.HeaderTitleModeDefault) + "," +
                // alt text for images, only for accessibility enabled scenarios
                "\"" + (section508Compliant ? lo.Images.SortAscendingImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.SortDescendingImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.ExpandImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.CollapseImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.CurrentRowImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.CurrentEditRowImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.FixedHeaderOnImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.FixedHeaderOffImage.AlternateText : "") + "\"" + "," +
                "\"" + (section508Compliant ? lo.Images.NewRowImage.AlternateText : "") + "\"" + "," +
                "\"" + lo.ImageUrls.GridCornerImageResolved + "\"" + "," +
                "\"" + EncodePageUrlForScript(pageURL) + "\"" + "," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.ActiveBorderTopBottom) + "\"" + "," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.ActiveBorderLeft) + "\"" + "," +
                "\"" + lo.AppStylingParticipant.GetObjectRoleClassName(GridStyleRole.ActiveBorderRight) + "\"" + "," +
                "[" +
                    // filter header images
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.Equals, lo.Images.FilterEqualsImageResolved,
                        lo.Images.FilterEqualsImage.AlternateText ,lo.FilterOptionsDefault.EqualsString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.NotEquals, lo.Images.FilterNotEqualsImageResolved,
                        lo.Images.FilterNotEqualsImage.AlternateText, lo.FilterOptionsDefault.NotEqualsString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.Like, lo.Images.FilterLikeImageResolved,
                        lo.Images.FilterLikeImage.AlternateText, lo.FilterOptionsDefault.LikeString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.NotLike, lo.Images.FilterNotLikeImageResolved,
                        lo.Images.FilterNotLikeImage.AlternateText, lo.FilterOptionsDefault.NotLikeString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.LessThan, lo.Images.FilterLessThanImageResolved,
                        lo.Images.FilterLessThanImage.AlternateText, lo.FilterOptionsDefault.LessThanString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.LessThanEquals, lo.Images.FilterLessThanEqualsImageResolved,
                        lo.Images.FilterLessThanEqualsImage.AlternateText, lo.FilterOptionsDefault.LessThanOrEqualsString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.GreaterThan, lo.Images.FilterGreaterThanImageResolved,
                        lo.Images.FilterGreaterThanImage.AlternateText, lo.FilterOptionsDefault.GreaterThanString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.GreaterThanEquals, lo.Images.FilterGreaterThanEqualsImageResolved,
                        lo.Images.FilterGreaterThanEqualsImage.AlternateText, lo.FilterOptionsDefault.GreaterThanOrEqualsString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.StartsWith, lo.Images.FilterStartsWithImageResolved,
                        lo.Images.FilterStartsWithImage.AlternateText, lo.FilterOptionsDefault.StartsWithString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.NotStartsWith, lo.Images.FilterDoesNotStartWithImageResolved,
                        lo.Images.FilterDoesNotStartWithImage.AlternateText, lo.FilterOptionsDefault.DoesNotStartWithString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.EndsWith, lo.Images.FilterEndsWithImageResolved,
                        lo.Images.FilterEndsWithImage.AlternateText, lo.FilterOptionsDefault.EndsWithString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.NotEndsWith, lo.Images.FilterDoesNotEndWithImageResolved,
                        lo.Images.FilterDoesNotEndWithImage.AlternateText, lo.FilterOptionsDefault.DoesNotEndWithString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.Contains, lo.Images.FilterContainsImageResolved,
                        lo.Images.FilterContainsImage.AlternateText, lo.FilterOptionsDefault.ContainsString) + "," +
                    string.Format("[{0},\"{1}\",\"{2}\",\"{3}\"]", (int)AppliedFilters.Condition.NotContains, lo.Images.FilterDoesNotContainImageResolved,
                        lo.Images.FilterDoesNotContainImage.AlternateText, lo.FilterOptionsDefault.DoesNotContainString) + "]" + "," +
                    "\"" + lo.FilterOptionsDefault.GetFilterRowClassName() + "\"" + "," +
                    "\"" + lo.FilterOptionsDefault.GetFilterOperandDropDownClassName() + "\"" + "," +
                    "\"" + lo.FilterOptionsDefault.GetFilterOperandItemClassName() + "\"" + "," +
                    "\"" + lo.FilterOptionsDefault.GetFilterOperandItemHoverClassName() + "\"" + "," +
                    "\"" + lo.FilterOptionsDefault.GetFilterOperandButtonClassName() + "\"" + "," +
                    ((int)lo.SortingAlgorithmDefault) +
                    "]";
        }
        #endregion RenderGridPropertiesArray

        /// <summary>
        /// Escapes a string so it can sit inside a quoted JavaScript string literal within a script
        /// block without ending the literal or the block.
        /// </summary>
        private static string EncodePageUrlForScript(string value)
        {
            // Null and empty input come back unchanged; the caller always passes at least
            // String.Empty.
            if (string.IsNullOrEmpty(value))
                return value;
            // The output is at least as long as the input, so the input length is a lower bound
            // for the initial capacity.
            StringBuilder sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                switch (c)
                {
                    // The backslash itself is doubled so existing backslashes are not read as
                    // escape sequences by the client.
                    case '\\': sb.Append("\\\\"); break;
                    // Both quote kinds are escaped, so the result is usable inside either single-
                    // or double-quoted literals; the caller wraps it in double quotes.
                    case '"': sb.Append("\\\""); break;
                    case '\'': sb.Append("\\'"); break;
                    // Angle brackets become hex escapes so a sequence like "</script>" can never
                    // appear in the page markup and close the enclosing script block early.
                    case '<': sb.Append("\\x3c"); break;
                    case '>': sb.Append("\\x3e"); break;
                    // Raw CR or LF inside a JavaScript string literal is a syntax error, so they
                    // are written as escape sequences.
                    case '\r': sb.Append("\\r"); break;
                    case '\n': sb.Append("\\n"); break;
                    // U+2028 and U+2029 count as line terminators in JavaScript source, so they
                    // too would break a string literal if left raw.
                    case '\u2028': sb.Append("\\u2028"); break;
                    case '\u2029': sb.Append("\\u2029"); break;
                    // Every other character, including non-ASCII ones, is copied as is.
                    default: sb.Append(c); break;
                }
            }
            return sb.ToString();
        }

        #region CSSClass Names
        /// <summary>
        /// Resolves the item role class through the web agent on first use and caches it; null
        /// marks "not yet resolved", so a resolved empty string is also cached. Later style changes
        /// are not picked up by the same renderer instance.
        /// </summary>
        internal string GetItemClassName()
        {
            if (resolvedItemClassName == null)
                resolvedItemClassName = lo.Grid.WebAgent.GetObjectRoleClassName(lo, GridStyleRole.Item);
            return resolvedItemClassName;
        }
        /// <summary>
        /// Same lazy caching as the item class, for the alternate row role.
        /// </summary>
        internal string GetAltClassName()
        {
            if (resolvedAltClassName == null)
                resolvedAltClassName = lo.Grid.WebAgent.GetObjectRoleClassName(lo, GridStyleRole.Alt);

            return resolvedAltClassName;
        }
        /// <summary>
        /// Caches the row label role class after its first lookup.
        /// </summary>
        internal string GetRowLabelClassName()
        {
            if (resolvedRowLabelClassName == null)
                resolvedRowLabelClassName = lo.Grid.WebAgent.GetObjectRoleClassName(lo, GridStyleRole.Label);

            return resolvedRowLabelClassName;
        }

        /// <summary>
        /// Caches the row expansion area role class after its first lookup.
        /// </summary>
        internal string GetRowExpAreaClassName()
        {
            if (resolvedRowExpAreaClassName == null)
                resolvedRowExpAreaClassName = lo.Grid.WebAgent.GetObjectRoleClassName(lo, GridStyleRole.ExpArea);

            return resolvedRowExpAreaClassName;
        }

        /// <summary>
        /// Caches the group-by item role class; its value fills the group class slot in the
        /// properties array.
        /// </summary>
        internal string GetGroupClassName()
        {
            if (resolvedGroupClassName == null)
                resolvedGroupClassName = lo.Grid.WebAgent.GetObjectRoleClassName(lo, GridStyleRole.GrpItem);

            return resolvedGroupClassName;
        }

        #endregion CSSClass Names

    } // class 
	#endregion
}

using System;
using System.Web.UI;
using System.Text;
using System.Collections.Generic;
using Albezo.Controls.Search;

namespace Albezo.Controls
{
    /// <summary>
    /// This class implements the Web Custom Control/Server Control MultiPurposeDropDownList. 
    /// It is used on both Enterprise and Mobile applications to consistently format diaplay and facillitate searching.
    /// Developers may extend
    /// this class to add custom extenders consistent with products directions.
    /// </summary>
    [System.Web.UI.ToolboxData("<{0}:MultiPurposeDropDownList runat=server></{0}:MultiPurposeDropDownList>")]
    public class MultiPurposeDropDownList : MultiPurposeDropDownListBase
    {
        /// <summary>
        /// Constructor for use when consumer needs to specify a select staement explicitly. The caller will supply code that 
        /// will call FillDropDown or FillSortedDropDown. This is useful for dropdowns that are driven from static lists and therefore
        /// do not use the standard data grid pattern.
        /// For example:
        /// new MultiPurposeDropDownList(Page, new string[]{"BillRateScheduleName"});
        /// </summary>
        /// <param name="page"></param>
        /// <param name="columnNames"></param>
        public MultiPurposeDropDownList(System.Web.UI.Page page, string[] columnNames)
            : base(page, columnNames)
        {
            // Every constructor routes through CommonConstructor so the mobile or enterprise files
            // are chosen however the control is created.
            CommonConstructor();
        }

        /// <summary>
        /// Constructor for use when consumer does not need to specify a select staement explicitly. The caller will implicity 
        /// call FillDropDown via the constructor with the underlying data grid pattern.
        /// </summary>
        /// <param name="columnNames"></param>
        public MultiPurposeDropDownList(string[] columnNames)
            : base(columnNames)
        {
            CommonConstructor();
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public MultiPurposeDropDownList()
        {
            CommonConstructor();
        }

        /// <summary>
        /// Control will display respectively for mobile or enterprise
        /// </summary>
        /// <param name="output">HTML stream context</param>
        protected override void Render(System.Web.UI.HtmlTextWriter output)
        {
            // IsMobile also chooses the script and CSS files in CommonConstructor. Both decisions
            // must agree so that the markup matches the loaded script.
            if (IsMobile())
            {
                RenderForMobile(output);
            }
            else
            {
                RenderForEnterprise(output);
            }
        }

        /// <summary>
        /// Code that needs to be common across constructors.
        /// </summary>
        private void CommonConstructor()
        {
            //Checks the browser information.
            if (IsMobile())
            {
                // The mobile files pair with the select-based markup written by RenderForMobile.
                JavaScriptFile = "/JS/cth.Mobile.js";
                CSSFile = "/CSS/cth.Mobile.css";
            }
            else
            {
                // The desktop files pair with the table-based markup written by
                // RenderForEnterprise.
                JavaScriptFile = "/JS/cth.js";
                CSSFile = "/CSS/cth.css";
            }
        }

        /// <summary>
        /// Returns JSON string for the column definition of the multipurpose dropdownlist
        /// </summary>
        /// <returns>StringBuilder</returns>
        private StringBuilder SerializeColumnDefintionToJSON()
        {
            var col = new StringBuilder(1000);
            col.Append("[");
            // Only the fourth and later data columns become column definitions; the first three
            // are skipped. With three or fewer columns the result is "[]", and no row level
            // attributes are written either.
            if (DropdownListData.Columns.Count > STATICCOLUMNS)
            {

                //Attach the Row level attributes
                foreach (var rwAtrb in RowLevelAttributesNames)
                {
                    // Each row attribute entry ends with a trailing comma. This keeps the array
                    // valid because at least one type 2 column entry always follows when this
                    // branch runs.
                    col.Append(string.Format(@"{{""type"":1,""Name"":""{0}""}},", rwAtrb));
                }

                // Every column name from index 3 onward is looked up in ColumnMappings for its
                // sort type (Item1) and header text (Item2).
                for (int i = STATICCOLUMNS; i < DropdownListData.Columns.Count; i++)
                {
                    string fieldName = DropdownListData.Columns[i].ColumnName;
                    // Commas go only between column entries, since the first entry (index 3)
                    // already follows the row attribute commas. With five columns, for example,
                    // this yields entries for indexes 3 and 4 separated by one comma.
                    if (i != STATICCOLUMNS)
                        col.Append(",");

                    //The squote in JS/Byte code would not work well with single quote
                    //Hence this uses double quote from the JSON....and JS throws anomyols error 
                    //if we dont eval this input properly.
                    col.Append(
                        (string.Format(
                            @"{{""type"":2,""sortType"":{0},""name"":""{1}"",""text"":""{2}"",""title"":""{3}""}}", ColumnMappings[fieldName].Item1, fieldName, ColumnMappings[fieldName].Item2, HoverOver))
                        );
                }
            }
            col.Append("]");

            return col;
        }

        /// <summary>
        /// Render the control in the enterprise world
        /// </summary>
        /// <param name="output"></param>
        private void RenderForEnterprise(System.Web.UI.HtmlTextWriter output)
        {
            // Nothing at all is rendered until DropdownListData is bound, including the script and
            // hidden fields.
            if (DropdownListData == null) return;  //Dropdowndata has not been bound.

            //Lets take up the loading of javascript file
            LoadJavaScript();

            //Parse for the column definition
            var colStr = SerializeColumnDefintionToJSON();

            //Populate
            var eleStr = SerializeDropdownListToJSON(false);

            //Add the desired HTML attribute

            output.Write(string.Format("<div id='{0}_div' style='{1}'><div class='cthWrap'>", this.ID, Visible ? "display:inline-block" : "display:none"));
            // The DCol suffix turns the class into cthDColTxt for the dual column variant.
            output.Write(string.Format("<div class='cthTxtWrap'><input class='cth{1}Txt' id='{0 }_ddltxt' ", this.ID, isUDFDualCol ? "DCol" : string.Empty));
            //isUDFDualCol added into classname for custom css logic in case of dual col control - timebuilder
            output.Write(string.Format(" type='text' controlType='cth' onclick='cth_GetObj(\"{0}\",{1}, event)' onfocus='cth_GetObj(\"{0}\",{1}, event)' value=\"{2}\" tabindex={3} hidval=\"{4}\" ", this.ID, ControlRegister, Albezo.CommonServices.Utility.ConvToHTML(Text, true, false), TabIndex, System.Web.HttpUtility.HtmlAttributeEncode(Value)));
            // A width style is written only when Width renders as non-empty text. Otherwise the
            // CSS class decides the width.
            if (string.Compare(Width.ToString(), string.Empty) != 0)
                output.Write(string.Format(" style='width:{0}'", Width.ToString()));
            output.Write(string.Format("{0} onmouseover='cth_SetTitle(this)' />", Disabled ? " disabled='disabled' " : string.Empty));    
            // Disabled and IsMultiSelect are lowercased into the JavaScript literals true and
            // false. When disabled, the inline handlers return before opening the list.
            output.Write(string.Format("<img class='cthImg' src='{0}' onmouseover='if ({4}) return; else cth_SetImgTitle(this,{3});' onclick='if ({4}) return; else cth_GetObj(\"{1}\",{2}, event);' id='{1}_ddlimg'/>", DropDownImg, this.ID, ControlRegister, IsMultiSelect.ToString().ToLower(), Disabled.ToString().ToLower()));
            output.Write(string.Format("</div><div class='cthdd' id='{0}_dd' tabindex='-1'>", this.ID));
            // Fixed table layout is added only when the browser reports itself as "IE".
            output.Write(string.Format("<table class='ctdDdTbl' border='0' cellpadding='0' cellspacing='0' id='{0}_ddltbl' {1}><thead></thead><tbody></tbody></table>", this.ID, HttpRequest.Browser.Browser == "IE" ? "style='table-layout: fixed'" : string.Empty));
            output.Write("</div></div>");

            //Apply set of hidden feilds.
            output.Write(string.Format("<div class='cthHidden'><input type='hidden' name='{0}_hidVal' id='{0}_hidVal' value='{1}' />", this.ID, System.Web.HttpUtility.HtmlAttributeEncode(Value)));
            // Text goes through ConvToHTML here, while Value uses HtmlAttributeEncode. Both end up
            // inside single- or double-quoted attributes.
            output.Write(string.Format("<input type='hidden' name='{0}_hidTxt' id='{0}_hidTxt' value='{1}' />", this.ID, Albezo.CommonServices.Utility.ConvToHTML(Text, true, false)));
            //Path of drop down image button
            output.Write(string.Format("<input id='{0}_hidClass' type='hidden' ", this.ID));
            // The value attribute is single-quoted, so the JSON inside it uses double quotes. Each
            // ToJSONString call appends its own "," so that the fixed colDef/options/inputParams
            // tail can close the object without a trailing comma.
            output.Write("value='{");
            output.Write(ToJSONString("id", this.ID, ","));
            output.Write(ToJSONString("referencePosition", ReferencePosition, ","));
            //Displaycolumn that should be used to display in the text box
            output.Write(ToJSONString("displayCol", _internalDisplayColumn, ","));
            //Source where the application should go, after triggering autopopulate
            output.Write(ToJSONString("sourcePath", Src, ","));
            //Contains the search text that was used.
            output.Write(ToJSONStringWithEncoding("prevSearchTxt", Text, ",", false));
            //Search type like contains etc
            if (SearchTypeQuery != MultiPurposeDropDownListSearch.SearchType.StartsWith)
            {
                // The searchQuery key is left out for StartsWith, so it reaches the client only
                // for the other search types.
                output.Write(ToJSONString("searchQuery", SearchTypeQuery.ToString(), ","));
            }
            // Each flag is written only in its non-default state. For example, visibleControl
            // appears only as false when the control is hidden, and isMultiSelect appears only as
            // true.
            output.Write(string.Format("{0}{1}{2}{3}", Disabled ? ToJSONString("disabledControl", true, ",") : string.Empty, Visible ? string.Empty : ToJSONString("visibleControl", false, ","), IsMultiSelect ? ToJSONString("isMultiSelect", true, ",") : string.Empty, IsMultiColumn ? ToJSONString("isMultiColumn", true, ",") : string.Empty));

            //Attach the control level attributes
            foreach (KeyValuePair<string, string> ctlAtrb in ControlLevelAttributes)
            {
                // Attributes with a null or empty value are dropped entirely rather than written
                // as empty strings.
                if (!string.IsNullOrEmpty(ctlAtrb.Value))
                {
                    // Control level attribute values are written through ToJSONString with no
                    // further encoding here.
                    output.Write(ToJSONString(ctlAtrb.Key, ctlAtrb.Value, ","));
                }
            }
            // colDef, options and inputParams must stay last. The extra brace closes the object
            // opened by "value='{".
            output.Write(string.Format("\"colDef\":{0},\"options\":{1},\"inputParams\":{2}}}' ", colStr.ToString(), eleStr.ToString(), GenerateInputParam()));
            output.Write("/></div></div>");
        }

        /// <summary>
        /// Render the control in the mobile world
        /// </summary>
        /// <param name="output"></param>
        private void RenderForMobile(System.Web.UI.HtmlTextWriter output)
        {
            //this is to ensure backwards compatibiity, since the SearchPage.aspx
            //has been deprecated
            if (DropdownListData == null) return;  //Dropdowndata has not been bound.

            // On the mobile path Src is replaced with the search postback page unless it already
            // points at UDFDataSrv.
            if ((ui == "M") && Src.IndexOf("UDFDataSrv") == -1)
            {
                Src = "/mobile/UserControl/SearchPostBack.aspx";
            }

            //Lets take up the loading of javascript file
            LoadJavaScript();

            //Populate
            var eleStr = SerializeDropdownListToJSON(false);

            //Add the desired HTML attribute

            output.Write("<div id='{0}_div' style='{1}' ", this.ID, Visible ? "display:inline-block;" : "display:none");
            // The whole wrapper div handles click and focus on mobile, not just the text box.
            // HtmlTextWriter.Write with arguments formats the string the same way string.Format
            // does.
            output.Write("onclick='cth_GetObj(\"{0}\",{1}, event)' onfocus='cth_GetObj(\"{0}\",{1}, event);'>", this.ID, ControlRegister);
            output.Write("<div class='cthWrap'>");

            output.Write("<div id=\"{0}_divText\" class=\"cthTxtWrap\">", this.ID);
            output.Write(
                "<input id='{0}_ddltxt' type=\"search\" controlType=\"cth\" class=\"cthTxt\" value=\"{1}\" tabindex={2} hidval=\"{3}\" {4} {5} ",
                this.ID,
                Albezo.CommonServices.Utility.ConvToHTML(Text, true, false),
                TabIndex,
                System.Web.HttpUtility.HtmlAttributeEncode(Value),
                Width.ToString().Length == 0 ? string.Empty : string.Format("style=\"width:{0};\"", Width.ToString()),
                Disabled ? "disabled='disabled' " : string.Empty
                );
            output.Write(" controlType='cth'/>");
            // The image passes the control ID to initializeClick rather than to cth_GetObj.
            output.Write("<img class=\"cthIconDD\" src='{0}' id='{1}_ddlimg' style=\"width:16px\" onclick=\"initializeClick('{2}',event)\" />", DropDownImg, this.ID, this.ID);

            output.Write("</div>");
            output.Write("<div id=\"{0}_divDD\" class=\"cthDDWrap\">", this.ID);
            // The select starts hidden, and "multiple" is added only for multi-select controls.
            output.Write("<select id=\"{0}_DD\" style=\"display:none\"class=\"cthdd\" {1} {2} {3}></select>", this.ID, Disabled ? "disabled='disabled' " : string.Empty, IsMultiSelect ? "multiple" : string.Empty, Width.ToString().Length == 0 ? string.Empty : string.Format("style=\"width:{0};\"", Width.ToString()));
            output.Write("</div>");
            output.Write("</div>");
            output.Write("</div>");

            //Apply set of hidden feilds.
            output.Write("<div class='cthHidden'><input type='hidden' name='{0}_hidVal' id='{0}_hidVal' value='{1}' />", this.ID, System.Web.HttpUtility.HtmlAttributeEncode(Value));
            output.Write("<input type='hidden' name='{0}_hidTxt' id='{0}_hidTxt' value='{1}' />", this.ID, Albezo.CommonServices.Utility.ConvToHTML(Text, true, false));
            //Path of drop down image button
            output.Write("<input id='{0}_hidClass' type='hidden' ", this.ID);
            output.Write("value='{");
            // The mobile hidden JSON omits referencePosition and colDef, which are written only on
            // the enterprise path.
            output.Write(ToJSONString("id", this.ID, ","));
            //fYI no HTML encoded calls to be done on any items outside src and PrevSearchTxt
            //All data has already been HTML encoded. Call here can lead to double bubble.
            //Displaycolumn that should be used to display in the text box
            output.Write(ToJSONString("displayCol", _internalDisplayColumn, ","));
            //Source where the application should go, after triggering autopopulate
            output.Write(ToJSONString("sourcePath", Src, ","));
            //Contains the search text that was used.
            output.Write(ToJSONStringWithEncoding("prevSearchTxt", Text, ",", false));
            //Search type like contains etc
            if (SearchTypeQuery != MultiPurposeDropDownListSearch.SearchType.StartsWith)
            {
                output.Write(ToJSONString("searchQuery", SearchTypeQuery.ToString(), ","));
            }
            output.Write(
                "{0}{1}{2}{3}",
                Disabled ? ToJSONString("disabledControl", true, ",") : string.Empty,
                Visible ? string.Empty : ToJSONString("visibleControl", false, ","),
                IsMultiSelect ? ToJSONString("isMultiSelect", true, ",") : string.Empty,
                IsMultiColumn ? ToJSONString("isMultiColumn", true, ",") : string.Empty);

            //Attach the control level attributes
            foreach (KeyValuePair<string, string> ctlAtrb in ControlLevelAttributes)
            {
                if (!string.IsNullOrEmpty(ctlAtrb.Value))
                {
                    output.Write(ToJSONString(ctlAtrb.Key, ctlAtrb.Value, ","));
                }
            }

            // The object ends with options and inputParams. The extra brace closes the "value='{"
            // opened above.
            output.Write("\"options\":{0},\"inputParams\":{1}}}' ", eleStr.ToString(), GenerateInputParam());
            output.Write("/>");
            // This closes the cthHidden div. The wrapper divs were already closed before the
            // hidden fields.
            output.Write("</div>");
        }
    }
}

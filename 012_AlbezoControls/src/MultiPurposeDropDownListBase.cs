#region

using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Script.Serialization;
using System.Web.UI;
using System.Web.UI.WebControls;
using Albezo.CommonServices;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.Extensions;
using Albezo.Controls.Search;

#endregion

namespace Albezo.Controls
{
    /// <summary>
    /// Base Class for MultiPurposeDropDownList
    /// </summary>
    public abstract class MultiPurposeDropDownListBase : WebControl, IAlbezoControls
    {
        /// <summary>
        /// # of static columns
        /// </summary>
        protected const int STATICCOLUMNS = 3;

        /// <summary>
        /// Rerseved attributes
        /// </summary>
        static private List<string> RESERVEDATTRIBUTES = new List<string> { "onB4Clear", "onB4Search", "onChange", "xmlPostDelegate", "ctype", "controlType", "onKeyTab" };

        /// <summary>
        /// this will be the default display colum of the data table
        /// </summary>
        internal string _internalDisplayColumn = "c0";

        /// <summary>
        /// column overview
        /// </summary>
        private string[] _columnDisplayNames;
        /// <summary>
        /// column mappings
        /// </summary>
        private Dictionary<string, Tuple<int, string, string>> _columnMappings;
        /// <summary>
        /// control level attributes
        /// </summary>
        private Dictionary<string, string> _controlLevelAttributes = new Dictionary<string, string>();
        /// <summary>
        /// default css file
        /// </summary>
        private string _cssFile = string.Empty;
        /// <summary>
        /// is disabled
        /// </summary>
        private bool _disabled;
        /// <summary>
        /// which column to display in the textbox
        /// </summary>
        private int _displayColumn;
        /// <summary>
        /// internal storage of datatable
        /// </summary>
        private DataTable _dropdownListData;
        /// <summary>
        /// input parameters passed in from ASPX page
        /// </summary>
        private Dictionary<string, string> _inputParameters = new Dictionary<string, string>();
        /// <summary>
        /// javascript file
        /// </summary>
        private string _javaScriptFile = string.Empty;
        /// <summary>
        /// hover over
        /// </summary>
        private string _hoverOver;
        /// <summary>
        /// to resolve the sessionId
        /// </summary>
        private HttpRequest _httpRequest;
        /// <summary>
        /// determines if the control has more then one column
        /// </summary>
        private bool _isMultiColumn;
        /// <summary>
        /// if its a MultiSelect control or single select control
        /// </summary>
        private bool _isMultiSelect;
        /// <summary>
        /// is the control a UDF dual column control
        /// </summary>
        private bool _isUDFDualCol;
        /// <summary>
        /// max search result to be organized and returned to client
        /// </summary>
        private int _maxSearchResult = 500;
        /// <summary>
        /// is max search result exceeded
        /// </summary>
        private bool _maxExceeded;
        /// <summary>
        /// output parameters
        /// </summary>
        private Dictionary<string, string> _outputParameters = new Dictionary<string, string>();
        /// <summary>
        /// reference position
        /// </summary>
        private string _referencePosition = string.Empty;
        /// <summary>
        /// register object
        /// </summary>
        private string _register = string.Empty;
        /// <summary>
        /// rid
        /// </summary>
        private string _resourceId = string.Empty;
        /// <summary>
        /// list of attributes that is placed at row level
        /// </summary>
        private List<string> _rowLevelAttributesNames = new List<string>();
        /// <summary>
        /// sno
        /// </summary>
        private string _sessionId = string.Empty;
        /// <summary>
        /// source
        /// </summary>
        private string _source = "/Utility/SearchPostBack.aspx";
        /// <summary>
        /// search type
        /// </summary>
        private MultiPurposeDropDownListSearch.SearchType _searchType;
        /// <summary>
        /// default css file
        /// </summary>
        private string _strCssFile = string.Empty;
        /// <summary>
        /// StrDropDownImg
        /// </summary>
        private string _strDropDownImg = "/Images/UI/{0}ddSELECT{1}.gif";
        /// <summary>
        /// js files
        /// </summary>
        private string _strJsFile = string.Empty;
        /// <summary>
        /// text
        /// </summary>
        private string _text = string.Empty;
        /// <summary>
        /// total columns
        /// </summary>
        private int _totalColumns;
        /// <summary>
        /// total rows
        /// </summary>
        private int _totalRows;
        /// <summary>
        /// ui
        /// </summary>
        private string _ui = string.Empty;
        /// <summary>
        /// value
        /// </summary>
        private string _value = string.Empty;
        /// <summary>
        /// is visiable
        /// </summary>
        private bool _visible = true;

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="MultiPurposeDropDownListBase" /> class.
        /// </summary>
        /// <param name="columnDisplayNames">The column display names.</param>
        public MultiPurposeDropDownListBase(string[] columnDisplayNames)
        {
            CommonConstructor(columnDisplayNames);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MultiPurposeDropDownListBase" /> class.
        /// </summary>
        /// <param name="page">The page.</param>
        /// <param name="columnDisplayNames">The column display names.</param>
        public MultiPurposeDropDownListBase(Page page, string[] columnDisplayNames)
        {
            CommonConstructor(columnDisplayNames, page);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MultiPurposeDropDownListBase" /> class.
        /// </summary>
        public MultiPurposeDropDownListBase()
        {
            CommonConstructor();
        }
        #endregion

        #region Properties

        /// <summary>
        /// EN: Use to register a JavaScript user for the OnChange event.
        /// For example:
        ///  &lt;control . . . register="OnChange_Test"/&gt;<br/><br/>
        ///  function OnChange_Test() {
        ///      alert('Hey - register function was called: ' + arguments[1]); // Debug only
        ///  }<br/><br/>
        ///  It is up to the developer to manage any return values or global objects availability.
        /// </summary>
        public string ControlRegister
        {
            get
            {
                if (!string.IsNullOrEmpty(_register))
                {
                    return _register;
                }
                // Returns the literal text "null", not a null reference, when no register function
                // is set.
                return "null";
            }

            set { _register = (value).ConvToJs(true, false).ConvToHTML(true, false); }
        }

        /// <summary>
        /// To enable and disable the control or not
        /// </summary>
        public bool Disabled
        {
            get { return _disabled; }
            set { _disabled = value; }
        }

        /// <summary>
        /// if you specify this property, the the control will 
        /// automatically know which column to display inside the 
        /// textbox of the control when the user selects something. 
        /// If not passed it default to 0 (1st column)
        /// </summary>
        public int DisplayColumn
        {
            get { return _displayColumn; }
            set
            {
                _displayColumn = value;
                // Keeps the column name in step with the index. DisplayColumn 2 selects "c2", the
                // third user column, so the value must stay below the number of columns.
                _internalDisplayColumn = "c" + _displayColumn;
            }
        }

        /// <summary>
        /// returns true if the control real value is filled
        /// </summary>
        public bool HasValue
        {
            get { return Value.Length > 0; }
        }

        /// <summary>
        /// EN: Hover over text. Hover over text. For example: view all users in group
        /// </summary>
        public string HoverOver
        {
            protected get { return _hoverOver.ConvToJs(true, false).ConvToHTML(true, false); }
            set { _hoverOver = value; }
        }

        /// <summary>
        /// returns the http request
        /// </summary>
        public HttpRequest HttpRequest
        {
            get { return _httpRequest; }
            set { _httpRequest = value; }
        }

        /// <summary>
        /// Gets a value indicating whether this instance is multi column.
        /// </summary>
        /// <value><c>true</c> if this instance is multi column; otherwise, <c>false</c>.</value>
        public bool IsMultiColumn
        {
            get { return _isMultiColumn; }
        }

        /// <summary>
        /// returns true if the control is configured to be a multiselect dropdown list control
        /// </summary>
        public bool IsMultiSelect
        {
            get { return _isMultiSelect; }
            set { _isMultiSelect = value; }
        }

        /// <summary>
        /// was the UDF set
        /// </summary>
        public bool isUDFDualCol
        {
            get { return _isUDFDualCol; }
            set { _isUDFDualCol = value; }
        }

        /// <summary>
        /// EN:Name of a Javascript event/function to call before the OnClear event. Return TRUE or FALSE.
        /// </summary>
        /// <value>The on before clear.</value>
        public string OnBeforeClear
        {
            set
            {
                if (_controlLevelAttributes.ContainsKey("onB4Clear"))
                {
                    _controlLevelAttributes["onB4Clear"] = value;
                }
                else
                {
                    _controlLevelAttributes.Add("onB4Clear", value);
                }
            }
        }

        /// <summary>
        /// EN:Name of a Javascript event/function to call before the OnClick event. Return TRUE or FALSE.
        /// </summary>
        /// <value>The on before search.</value>
        public string OnBeforeSearch
        {
            set
            {
                if (_controlLevelAttributes.ContainsKey("onB4Search"))
                {
                    _controlLevelAttributes["onB4Search"] = value;
                }
                else
                {
                    _controlLevelAttributes.Add("onB4Search", value);
                }
            }
        }

        /// <summary>
        /// EN:Name of a Javascript event/function to call after an OnSelect event.
        /// </summary>
        /// <value>The on change.</value>
        public string OnChange
        {
            set
            {
                if (_controlLevelAttributes.ContainsKey("onChange"))
                {
                    _controlLevelAttributes["onChange"] = value;
                }
                else
                {
                    _controlLevelAttributes.Add("onChange", value);
                }
            }
        }

        /// <summary>
        /// EN:Name of a Javascript event/function to call on a Tab onKeyUp.
        /// </summary>
        /// <value>The on key tab.</value>
        public string OnKeyTab
        {
            // The indexer adds or replaces, the same effect as the ContainsKey branches in the
            // other setters.
            set { _controlLevelAttributes["onKeyTab"] = value; }
        }

        /// <summary>
        /// EN:Location of the context layer with respect to the page layout.
        /// </summary>
        public string ReferencePosition
        {
            get
            {
                if (_referencePosition == string.Empty)
                {
                    // Computed on first read and then cached, and "TABBED" is matched
                    // case-insensitively. Assigning an empty string makes the next read recompute
                    // it.
                    if (_httpRequest.QueryString["layout"] != null && _httpRequest.QueryString["layout"].Equals("TABBED", StringComparison.OrdinalIgnoreCase))
                    {
                        _referencePosition = "window";
                    }
                    else
                    {
                        _referencePosition = "divContent";
                    }
                }
                return _referencePosition;
            }
            set { _referencePosition = value; }
        }

        /// <summary>
        /// EN:Resource Identifier - Required for Tabular Data Layout Manager.
        /// </summary>
        /// <value>The rid.</value>
        public string rid
        {
            get
            {
                // An empty value is not cached, so the query string is read on every access until
                // rid is set.
                if (_resourceId == string.Empty)
                {
                    return _httpRequest.GetQueryStringValue<Guid>("rid").ToString();
                }
                return _resourceId;
            }
            set { _resourceId = value; }
        }

        /// <summary>
        /// search type
        /// </summary>
        [CLSCompliant(false)]
        public MultiPurposeDropDownListSearch.SearchType SearchTypeQuery
        {
            get { return _searchType; }
            set { _searchType = value; }
        }

        /// <summary>
        /// EN:returns current session id
        /// </summary>
        public string sno
        {
            get
            {
                // As with rid, the sno query value is read on each access until sno is set.
                if (_sessionId == string.Empty)
                {
                    return _httpRequest.GetQueryStringValue<Guid>("sno").ToString();
                }
                return _sessionId;
            }
            set { _sessionId = value; }
        }

        /// <summary>
        /// source
        /// </summary>
        public string Src
        {
            get { return _source; }
            set { _source = value; }
        }

        /// <summary>
        /// returns or set the user display value of the control
        /// </summary>
        public string Text
        {
            get { return _text; }
            set { _text = value; }
        }

        /// <summary>
        /// returns the current UI
        /// </summary>
        public string ui
        {
            get
            {
                // Read from the query string on each access until ui is set.
                if (_ui == string.Empty)
                {
                    return _httpRequest.GetQueryStringValue<char>("ui").ToString();
                }
                return _ui;
            }
            set
            {
                _ui = value;
            }
        }

        /// <summary>
        /// returns or set the RealValue of the control
        /// </summary>
        public string Value
        {
            get { return _value.ConvToHTML(true, false); }
            set { _value = value; }
        }

        /// <summary>
        /// returns true if the control is visible or not
        /// </summary>
        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; }
        }

        /// <summary>
        /// EN:Name of a Javascript event/function to call after an AJAX process completes, like OnChange or OnSearch, where attributes will be passed to the function for post processing.
        /// </summary>
        public string XmlForPostProducerDelegate
        {
            set
            {
                if (_controlLevelAttributes.ContainsKey("xmlPostDelegate"))
                {
                    _controlLevelAttributes["xmlPostDelegate"] = value;
                }
                else
                {
                    _controlLevelAttributes.Add("xmlPostDelegate", value);
                }
            }
        }

        /// <summary>
        /// returns the column display set with this control
        /// </summary>
        protected string[] ColumnDisplayNames
        {
            get { return _columnDisplayNames; }
            set { _columnDisplayNames = value; }
        }

        /// <summary>
        /// The column mappings
        /// </summary>
        /// <value>The column mappings.</value>
        protected Dictionary<string, Tuple<int, string, string>> ColumnMappings
        {
            get { return _columnMappings; }
            set { _columnMappings = value; }
        }

        /// <summary>
        /// stores control level attributes, those attributes will be added at the control element level
        /// </summary>
        protected Dictionary<string, string> ControlLevelAttributes
        {
            get { return _controlLevelAttributes; }
            set { _controlLevelAttributes = value; }
        }

        /// <summary>
        /// the control type of the control. it will be populated into view state
        /// </summary>
        protected string ControlType
        {
            set
            {
                // Both keys always carry the same value. Both are reserved, so AddAttribute cannot
                // change them.
                if (_controlLevelAttributes.ContainsKey("ctype"))
                {
                    _controlLevelAttributes["ctype"] = value;
                }
                else
                {
                    _controlLevelAttributes.Add("ctype", value);
                }
                if (_controlLevelAttributes.ContainsKey("controlType"))
                {
                    _controlLevelAttributes["controlType"] = value;
                }
                else
                {
                    _controlLevelAttributes.Add("controlType", value);
                }
            }
        }

        /// <summary>
        /// default css file
        /// </summary>
        protected string CSSFile
        {
            get { return _cssFile; }
            set { _cssFile = value; }
        }

        /// <summary>
        /// returns the image of the drop down arrow based on if the control is a multiselect image or not
        /// </summary>
        protected string DropDownImg
        {
            // Example: multiselect and enabled gives "/Images/UI/msddSELECT1.gif"; single select
            // and disabled gives "/Images/UI/ddSELECT0.gif".
            get { return string.Format(_strDropDownImg, (_isMultiSelect) ? "ms" : "", (_disabled) ? "0" : "1"); }
        }

        /// <summary>
        /// holds the xml data if the data is accessed outside of this conrol
        /// </summary>
        protected DataTable DropdownListData
        {
            get { return _dropdownListData; }
            set { _dropdownListData = value; }
        }

        /// <summary>
        /// javascript file
        /// </summary>
        protected string JavaScriptFile
        {
            get { return _javaScriptFile; }
            set { _javaScriptFile = value; }
        }

        /// <summary>
        /// Gets or sets the max search result.
        /// </summary>
        /// <value>The max search result.</value>
        protected int MaxSearchResult
        {
            get { return _maxSearchResult; }
            set { _maxSearchResult = value; }
        }

        /// <summary>
        /// list of attributes that should be placed at row level
        /// </summary>
        protected List<string> RowLevelAttributesNames
        {
            get { return _rowLevelAttributesNames; }
            set { _rowLevelAttributesNames = value; }
        }

        #endregion Properties

        #region Public Methods

        /// <summary>
        /// MultiPurposeDropDownList Control Search Method.
        /// </summary>
        /// <param name="searchParams">Parameters sent in the HttpRequest</param>
        public static void Search(Dictionary<string, string> searchParams)
        {
            try
            {
                MultiPurposeDropDownListSearchCriteria searchConfig = MultiPurposeDropDownListSearch.GetSearchCriteria(searchParams);

                if (searchConfig.UseCSLA)
                {
                    // On this path the items come from searchConfig.NameValueList rather than a
                    // DataSet. The final argument is true here and false on the database path.
                    IEnumerable<MultiPurposeDropDownListSearch.SearchItem> itemsList = MultiPurposeDropDownListSearch.GetSearchQuery(searchConfig.SearchType, searchConfig.NameValueList, searchParams, true);
                    using (MultiPurposeDropDownList dropdown = new MultiPurposeDropDownList(searchConfig.ColumnNames))
                    {
                        foreach (var item in itemsList)
                        {
                            dropdown.AddOption(item.Key, item.Value, false, item.Attributes);
                        }
                        // OutputSearchResultsToClient catches its own write errors, so they never
                        // reach the catch below.
                        dropdown.OutputSearchResultsToClient();
                    }
                }
                else
                {
                    using (DBAccess accessor = new DBAccess())
                    {
                        using (DataSet searchResults = accessor.ExecuteDataSet(searchConfig.Sql.ToString(), searchConfig.DbParams, searchConfig.CommandType, MissingSchemaAction.Add, 600))
                        {
                            using (MultiPurposeDropDownList dropdown = new MultiPurposeDropDownList(searchConfig.ColumnNames))
                            {
                                // If the query returns no table, nothing is written and the
                                // response body stays empty.
                                if (searchResults.Tables.Count > 0)
                                {
                                    IEnumerable<MultiPurposeDropDownListSearch.SearchItem> itemsList = MultiPurposeDropDownListSearch.GetSearchQuery(searchConfig.SearchType, searchResults.Tables[0].AsEnumerable(), searchParams, false);
                                    foreach (var item in itemsList)
                                    {
                                        dropdown.AddOption(item.Key, item.Value, false, item.Attributes);
                                    }
                                    dropdown.OutputSearchResultsToClient();
                                }
                            }
                        }
                    }
                }
                searchConfig = null;
            }
            catch (Exception ex)
            {
                // Any failure while building criteria, querying or adding options ends here.
                // ReturnError clears buffered output and sends errNum -1 instead.
                ReturnError(ex);
            }
        }

        /// <summary>
        /// Adds a key,value pair attribute to the control level attribute list that will be
        /// evaluted on the client.
        /// </summary>
        /// <param name="name">Name of the attribute.</param>
        /// <param name="sAttributeValue">The value of the attribute.</param>
        /// <exception cref="System.ArgumentException">The attribute '{0}' is a reserved attribute and cannot be set.</exception>
        /// <remarks>
        /// EN: 1. Note that all OnClick and OnChange events are already added into the control level Atrributes for you.
        /// 2. It will not add attribute that already exists and will fail silently, so developers need to check that 
        /// they are not attempting to change a pre-defined attribute that is already included.
        /// 3. It will not add attributes that are considered to be reserved from being added and will throw an exception if this is attempted.
        /// The pre-defined reserved attributes are:
        /// onB4Clear,onB4Search,onChange,xmlPostDelegate,ctype,controlType, onKeyTab
        /// </remarks>
        public void AddAttribute(string name, string sAttributeValue)
        {
            // Matching is case-sensitive, so only the exact reserved spellings are rejected.
            // Reserved names are set through their dedicated properties.
            if (RESERVEDATTRIBUTES.Contains(name))
            {
                throw new ArgumentException(string.Format("The attribute '{0}' is a reserved attribute and cannot be set.", name));
            }
            // An existing name keeps its first value.
            if (!ControlLevelAttributes.ContainsKey(name))
            {
                ControlLevelAttributes.Add(name, sAttributeValue);
            }
        }

        /// <summary>
        /// Allows for the dynamic adding of columns to an initialized MultiPurposeDropdown
        /// </summary>
        /// <param name="columns">The columns.</param>
        /// <exception cref="System.ArgumentNullException">MultiSelectionDropDown.AddColumns: columns cannot be null.</exception>
        /// <remarks>
        /// EN: You can use this to dynamically add columns to the MultiPurposeDropDownList 
        /// control which will be used when the options are added and also rendered on the client.
        /// </remarks>
        public void AddColumns(string[] columns)
        {
            if (columns == null)
            {
                throw new ArgumentNullException("MultiSelectionDropDown.AddColumns: columns cannot be null.");
            }
            else
            {
                InitializeTable(columns);
            }
        }

        /// <summary>
        /// use to add input parameters related to this selection list
        /// </summary>
        /// <param name="strName">Name of the parameter.</param>
        /// <param name="strValue">The value of the parameter.</param>
        /// <remarks>
        /// EN: Allows for the passing of input params to be associated with the MultiPurposeDropDownList 
        /// .AddInputParam('name','value') and can be retrieved through the .GetInputParamValue('value')
        /// </remarks>
        public void AddInputParam(string strName, string strValue)
        {
            // Dictionary.Add throws ArgumentException on a duplicate name.
            _inputParameters.Add(strName, strValue);
        }

        /// <summary>
        /// Adds the option.
        /// </summary>
        /// <param name="id">The id.</param>
        /// <param name="value">The value.</param>
        /// <param name="selected">if set to <c>true</c> [selected].</param>
        /// <param name="attributes">The attributes.</param>
        /// <exception cref="System.ArgumentNullException">MultiSelectionDropDown.AddOption: value cannot be null.</exception>
        /// <exception cref="System.ArgumentException">MultiSelectionDropDown.AddOption: value array length must match total columns.</exception>
        /// <remarks> IF A COLUMN WAS ADDED AFTER THE INITIAL PASSING COLUMN STRING, BE SURE TO ADD AN EMPTY COLUMN VALUE IN THE VALUE ARRAY
        /// ALSO, ADD HIDDEN COLUMNS ON THE END, IF THEY ARE HIDDEN AT INITIAL RUNTIME.
        ///  EN: You can use this to add options to the MultiPurposeDropDowns that are initialized. 
        ///  Note that you should have the same count of (columns and value).
        ///  NOTE that additional columns are not yet supported and should be only be hidden, untouched and unrendered columns.
        /// </remarks>
        public void AddOption(Guid id, string[] value, bool selected = false, Dictionary<string, string> attributes = null)
        {
            if (value == null)
            {
                throw new ArgumentNullException("MultiSelectionDropDown.AddOption: value cannot be null.");
            }

            // The array must cover every user column, hidden ones included. A control built
            // without columns has zero columns, so only an empty array passes.
            if (value.Length != _totalColumns)
            {
                throw new ArgumentException("MultiSelectionDropDown.AddOption: value array length must match total columns.");
            }

            bool isValid = false;

            // A row whose values are all null or empty is silently dropped rather than treated as
            // an error.
            for (int i = 0; i < value.Length; i++)
            {
                if (!string.IsNullOrEmpty(value[i]))
                {
                    isValid = true;
                    break;
                }
            }

            if (isValid)
            {
                DataRow insertRow = _dropdownListData.NewRow();
                try
                {
                    // No key constraint is defined on RowId, so repeating an id adds another row
                    // rather than replacing one.
                    insertRow["RowId"] = id; // primary key
                    insertRow["Selected"] = selected;
                    insertRow["Attributes"] = string.Empty;

                    int totalIndex = 0;
                    // User values start after the STATICCOLUMNS fixed columns, so value[0] lands
                    // in c0.
                    int startingIndex = STATICCOLUMNS;
                    while (totalIndex < value.Length)
                    {
                        insertRow[startingIndex] = value[totalIndex];
                        totalIndex++;
                        startingIndex++;
                    }
                    if (attributes != null)
                    {

                        StringBuilder attr = new StringBuilder(attributes.Count * 75);
                        foreach (var item in attributes)
                        {
                            string key = item.Key.ConvToJs(true, false);
                            // Each attribute becomes {"id":"key", "value":"val"}, comma-separated
                            // with no brackets. The brackets are added during serialization.
                            attr.Append(string.Format("{2}{{\"id\":\"{0}\", \"value\":\"{1}\"}}", key, item.Value.ConvToJs(true, false), (attr.Length > 0) ? "," : string.Empty));
                            // Keeps a distinct list of the attribute names seen across all rows.
                            if (!_rowLevelAttributesNames.Contains(key))
                            {
                                _rowLevelAttributesNames.Add(key);
                            }
                        }
                        insertRow["Attributes"] = attr.ToString();
                    }
                    _dropdownListData.Rows.Add(insertRow);
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// allows for the addition of output parameters to be returned when this control returns back to the 
        /// search results
        /// </summary>
        /// <param name="name">Name of the parameter.</param>
        /// <param name="value">value of the parameter.</param>
        /// <remarks>
        /// EN: use this if you have additional output params to be added to be passed back to the caller of the control 
        /// upon a successful search.
        /// </remarks>
        public void AddOutputParam(string name, string value)
        {
            if (value == null)
            {
                // A null value is sent as an empty string.
                value = "";
            }
            // Encoded here so OutputSearchResultsToClient can write names and values into the XML
            // as they are. A name that duplicates another after encoding throws ArgumentException.
            _outputParameters.Add(name.ConvToHTML(true, false), value.ConvToHTML(true, false));
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public override void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// allows for the dynamic recovery of an added input param
        /// </summary>
        /// <param name="strKey">The STR key.</param>
        /// <returns></returns>
        /// <remarks>
        /// EN: Use this if you need to retrieve input parameters that were defined using the .AddInputParam()
        /// </remarks>
        public string GetInputParamValue(string strKey)
        {
            // Throws KeyNotFoundException for a name that was never added.
            return _inputParameters[strKey];
        }

        /// <summary>
        /// returns the user search xml results back to the client
        /// </summary>
        public void OutputSearchResultsToClient()
        {
            StringBuilder sb = new StringBuilder();
            HttpResponse Response = HttpContext.Current.Response;
            StringBuilder sbOutput = new StringBuilder();

            // Set before writing so the browser parses the body as XML.
            Response.ContentType = "text/xml";

            try
            {
                sb.Append(@"<root>");
                sb.Append(@"<error><errNum>0</errNum><errDesc></errDesc></error>");
                Response.Write(sb.ToString());
                // The JSON is wrapped in CDATA so its quotes and brackets need no XML escaping.
                Response.Write(@"<data><![CDATA[");
                // SerializeDropdownListToJSON must run before the outputparams block. It sets
                // _maxExceeded when the search cap trims rows, and exceedMax is read only
                // afterwards.
                Response.Write(SerializeDropdownListToJSON(true));
                Response.Write(@"]]></data>");

                // Boolean.GetHashCode returns 1 for true and 0 for false, so exceedMax is written
                // as "1" or "0".
                sbOutput.AppendFormat("<outputparams><outputparam><name>exceedMax</name><value>{0}</value></outputparam>", _maxExceeded.GetHashCode().ToString());
                foreach (KeyValuePair<string, string> pair in _outputParameters)
                {
                    sbOutput.AppendFormat("<outputparam><name>{0}</name><value>{1}</value></outputparam>", pair.Key, pair.Value);
                }
                sbOutput.Append("</outputparams>");
                Response.Write(sbOutput.ToString());
                Response.Write(@"</root>");
            }
            catch (Exception ex)
            {
                ReturnError(ex);
            }
        }
        #endregion

        #region Protected Methods

        /// <summary>
        /// handles the disposing of the control
        /// </summary>
        /// <param name="disposing">if set to <c>true</c> [disposing].</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Nulling the table makes repeated Dispose calls harmless.
                if (_dropdownListData != null)
                {
                    _dropdownListData.Dispose();
                    _dropdownListData = null;
                }
            }
        }

        /// <summary>
        /// serializes the input params to JSON format to be rendered
        /// </summary>
        /// <returns></returns>
        protected string GenerateInputParam()
        {
            StringBuilder sb = new StringBuilder(100);
            foreach (KeyValuePair<string, string> pair in _inputParameters)
            {
                if (sb.Length > 0)
                {
                    sb.Append(",");
                }

                // Produces [{"id":"k","value":"v"},...]. With no parameters the result is "[]".
                sb.Append(string.Format("{{{0},{1}}}", ToJSONString("id", pair.Key), ToJSONString("value", pair.Value)));
            }

            return "[" + sb.ToString() + "]";
        }

        /// <summary>
        /// determines if a device is a mobile
        /// </summary>
        /// <returns>Returns true if the user device is a mobile</returns>
        /// <remarks>
        /// EN: pulled from the useragent provided in the http headers
        /// </remarks>
        protected bool IsMobile()
        {
            // The forceTablet cookie counts only when the _ui field was set to "W". The
            // query-string fallback of the ui property is not read here.
            return HttpRequest.UserAgent.IsTablet() || HttpRequest.UserAgent.IsMobile() || (_ui == "W" && HttpRequest.Cookies.Get("forceTablet") != null && HttpRequest.Cookies.Get("forceTablet").Value == "1");
        }

        /// <summary>
        /// loads the JavaScript and CSS code required to deal with this control
        /// </summary>
        protected void LoadJavaScript()
        {
            // A control created without a page registers nothing.
            if (this.Page != null)
            {
                // Need to load JavaScript scripts for select list to function.
                if (!this.Page.ClientScript.IsClientScriptBlockRegistered(this.Page.GetType(), "cth-Script"))
                {
                    StringBuilder sb = new StringBuilder(400);
                    sb.AppendLine("<link href='" + this.CSSFile + "' type='text/css' rel='stylesheet' />");
                    sb.AppendLine("<script language='javascript' src='" + this.JavaScriptFile + "'></script>");
                    sb.AppendLine("<script language='javascript' src='/JS/inXMLW3C.js'></script>");
                    sb.AppendLine("<script language='javascript' src='/JS/inW3CErrorHandling.js'></script>");
                    this.Page.ClientScript.RegisterClientScriptBlock(this.Page.GetType(), "cth-Script", sb.ToString());
                }
            }
        }

        /// <summary>
        /// Raises the <see cref="E:System.Web.UI.Control.PreRender" /> event.
        /// </summary>
        /// <param name="e">An <see cref="T:System.EventArgs" /> object that contains the event data.</param>
        protected override void OnPreRender(EventArgs e)
        {
            LoadJavaScript();
        }

        /// <summary>
        /// Serializes the dropdown list to JSON.
        /// </summary>
        /// <param name="search">if set to <c>true</c> [search].</param>
        /// <returns></returns>
        protected StringBuilder SerializeDropdownListToJSON(bool search = false)
        {
            StringBuilder jsonArray = new StringBuilder(2000);
            StringBuilder colArray = new StringBuilder(2000);
            StringBuilder value = new StringBuilder(100);
            StringBuilder text = new StringBuilder(100);

            jsonArray.Append("[");
            if (_dropdownListData != null)
            {
                // Output Serialized Array in JSON Format.
                _totalRows = _dropdownListData.Rows.Count;
                // Only search output is capped. Example: 750 rows with a cap of 500 serializes
                // rows 0 to 499 and flags exceedMax. Without the search flag, all 750 are written.
                if (search && _totalRows > _maxSearchResult)
                {
                    _maxExceeded = true;
                    _totalRows = _maxSearchResult;
                }
                for (int i = 0; i < _totalRows; i++)
                {
                    jsonArray.AppendFormat("{0}{{", (i > 0) ? "," : string.Empty);
                    jsonArray.Append(ToJSONString("id", _dropdownListData.Rows[i]["RowId"].ToString(), ","));
                    // The string argument picks the object overload, so sel is emitted as the
                    // quoted string "1" or "0", not a JSON boolean.
                    jsonArray.Append(ToJSONString("sel", ((bool)_dropdownListData.Rows[i]["Selected"]) ? "1" : "0", ","));
                    // Attributes already holds the comma-joined JSON objects built by AddOption.
                    // The brackets here turn them into an array.
                    jsonArray.AppendFormat("\"attrs\":[{0}],", _dropdownListData.Rows[i]["Attributes"].ToString(), ",");
                    for (int j = STATICCOLUMNS; j < _dropdownListData.Columns.Count; j++)
                    {
                        // Each user column becomes {"id":"cN","text":...}. colArray is reused
                        // across rows and cleared at the end of each iteration.
                        colArray.AppendFormat("{2}{{{0}{1}}}", ToJSONString("id", _dropdownListData.Columns[j].ColumnName, ","), ToJSONStringWithEncoding("text", _dropdownListData.Rows[i][j].ToString(), "", true), (colArray.Length > 0) ? "," : string.Empty);
                    }
                    jsonArray.AppendFormat(" \"cols\":[{0}]", colArray.ToString());
                    jsonArray.Append(@"}");
                    // Text and Value are rebuilt only from selected rows inside the cap. Two
                    // selected rows showing "North" and "South" give Text "North;South" and Value
                    // "<guid1>|<guid2>". Substring(1) drops the leading separator.
                    if ((bool)_dropdownListData.Rows[i]["Selected"])
                    {
                        // _internalDisplayColumn must name an existing cN column. An out-of-range
                        // DisplayColumn makes this lookup throw ArgumentException, but only once a
                        // selected row is reached.
                        text.Append(";" + _dropdownListData.Rows[i][_internalDisplayColumn].ToString());
                        value.Append("|" + _dropdownListData.Rows[i]["RowId"].ToString());
                    }
                    colArray.Clear();
                }
                // With no selected row, the existing Text and Value are left unchanged.
                if (text.Length > 0 && value.Length > 0)
                {
                    Text = text.ToString().Substring(1);
                    Value = value.ToString().Substring(1);
                }
            }
            jsonArray.Append(@"]");

            return jsonArray;
        }

        /// <summary>
        /// serilzed an object to json with specifying quotation
        /// </summary>
        /// <param name="name">name of the property</param>
        /// <param name="value">value of the object</param>
        /// <param name="postfix">post fix of the string</param>
        /// <returns>json string</returns>
        protected string ToJSONString(string name, object value, string postfix = "")
        {
            // value.ToString() is called without a guard, so a null value throws
            // NullReferenceException, while DBNull renders as an empty string. The name is
            // inserted without escaping, so callers pass fixed identifiers.
            return string.Format("\"{0}\":{1}{2}", name, new JavaScriptSerializer().Serialize(value.ToString()), postfix);
        }

        /// <summary>
        /// convert an object to json string
        /// </summary>
        /// <param name="name">name of the property</param>
        /// <param name="value">value of the object</param>
        /// <param name="postfix">post fix of the string</param>
        /// <returns>json string</returns>
        protected string ToJSONString(string name, bool value, string postfix = "")
        {
            // Writes true or false unquoted, as a JSON boolean.
            return string.Format("\"{0}\":{1}{2}", name, value.ToString().ToLower(), postfix);
        }

        /// <summary>
        /// serializes a sanitized and escaped value to json
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="value">The value.</param>
        /// <param name="postfix">The postfix.</param>
        /// <param name="htmlencode">if set to <c>true</c> the value is html encoded.</param>
        /// <returns></returns>
        protected string ToJSONStringWithEncoding(string name, object value, string postfix = "", bool htmlencode = true)
        {
            if (htmlencode)
            {
                // The order is Sanitize, HtmlEncode, escape, then JSON quoting, so the browser
                // must unescape before treating the text as HTML. Example: "a&b" becomes
                // "a&amp;b", then "a%26amp%3Bb".
                return string.Format("\"{0}\":{1}{2}", name, new JavaScriptSerializer().Serialize(Microsoft.JScript.GlobalObject.escape(HttpUtility.HtmlEncode(value.ToString().Sanitize(false)))), postfix);
            }
            return string.Format("\"{0}\":{1}{2}", name, new JavaScriptSerializer().Serialize(Microsoft.JScript.GlobalObject.escape(value.ToString().Sanitize(false))), postfix);
        }

        /// <summary>
        /// override the view state to keep track of Text and value
        /// </summary>
        protected override void TrackViewState()
        {
            // On postback, the hidden fields <ID>_hidVal and <ID>_hidTxt replace Value and Text. A
            // field missing from the form yields null.
            if (this.Parent.Page.IsPostBack)
            {
                _value = HttpContext.Current.Request.Form[this.ID + "_hidVal"];
                _text = HttpContext.Current.Request.Form[this.ID + "_hidTxt"];
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// returns an error response back to the client
        /// </summary>
        /// <param name="ex">The exception.</param>
        private static void ReturnError(Exception ex)
        {
            StringBuilder sb = new StringBuilder(100);
            HttpResponse response = HttpContext.Current.Response;

            response.ContentType = "text/xml";

            // errNum -1 marks failure, while success responses carry 0.
            sb.AppendFormat(@"<root><error><errNum>-1</errNum><errDesc>{0}</errDesc></error><columns></columns></root>", ex.Message);
            // Logged before the response is rewritten, so the event log entry exists even if
            // writing fails.
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Unspecified, EventLogEntryType.Error, ex);
            // Clearing drops any partial success XML already buffered, so the client receives a
            // single root element.
            response.Clear();
            response.Write(sb.ToString());
        }

        /// <summary>
        /// performs a common construct
        /// </summary>
        /// <param name="columnDisplayNames">The column display names.</param>
        /// <param name="page">The page.</param>
        private void CommonConstructor(string[] columnDisplayNames = null, Page page = null)
        {
            InitializeTable(columnDisplayNames);

            this.Page = page;
            // Requires a live HttpContext, so even the static Search path must run inside a
            // request.
            _httpRequest = HttpContext.Current.Request;
            // Runs on every construction. A numeric Fields.MaxSearchResult setting replaces the
            // 500 initializer; otherwise 500 is kept.
            int configuredMax;
            if (int.TryParse(ConfigurationManager.AppSettings["Fields.MaxSearchResult"], out configuredMax))
            {
                _maxSearchResult = configuredMax;
            }
            // Seeded with Add, so these keys exist before ControlType or AddAttribute run.
            // ControlType overwrites them in place.
            _controlLevelAttributes.Add("ctype", "cth");
            _controlLevelAttributes.Add("controlType", "cth");
        }

        /// <summary>
        /// performs the creation of a new datatable for storage
        /// </summary>
        private void CreateDataTable()
        {
            int cnt = 0;
            string strIndex = string.Empty;
            string displayname = string.Empty;

            _dropdownListData = new DataTable();
            // These three columns must stay first and in this order. AddOption writes user values
            // from index STATICCOLUMNS, and serialization reads them from there.
            _dropdownListData.Columns.Add("RowId", typeof(Guid));
            _dropdownListData.Columns.Add("Selected", typeof(bool));
            _dropdownListData.Columns.Add("Attributes", typeof(string));

            _columnMappings = new Dictionary<string, Tuple<int, string, string>>();

            // Columns are named c0, c1, ... in input order. Example: {"Name","Code"} yields RowId,
            // Selected, Attributes, c0, c1, with mappings c0 -> (0, Name, Name) and c1 -> (0,
            // Code, Code) after encoding.
            foreach (string col in this._columnDisplayNames)
            {
                strIndex = "c" + cnt;
                displayname = col.ConvToJs(true, false).ConvToHTML(true, false);

                _columnMappings.Add(
                    strIndex,
                    new Tuple<int, string, string>(0, displayname, displayname)
                );

                _dropdownListData.Columns.Add("c" + cnt, typeof(string));
                cnt++;
            }
        }

        /// <summary>
        /// inializes the control with the columns provided
        /// </summary>
        /// <param name="columns">The columns.</param>
        private void InitializeTable(string[] columns)
        {
            if (columns != null)
            {
                // This is only ever switched on. A later single-column call leaves IsMultiColumn
                // true.
                if (columns.Length > 1)
                {
                    _isMultiColumn = true;
                }
                _columnDisplayNames = columns;
                _totalColumns = _columnDisplayNames.Length;
                if (_hoverOver != null)
                {
                    _hoverOver = columns[0];
                }
                // CreateDataTable builds a new table, so AddColumns replaces the column set and
                // discards any rows already added.
                CreateDataTable();
            }
        }

        #endregion
    }
}

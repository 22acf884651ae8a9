/*
 * Provides the window that checks the versions of the components listed for one application type.
 * Pressing Read loads CheckList.xml and finds the apptype element whose value matches the combo
 * box text. Each child element becomes a CPReference, whose ReadKey resolves a path and version
 * from the registry. Rows from successful lookups fill a new DataTable bound to the grid, and the
 * progress bar advances once per child node. Main starts the form on a single-threaded apartment
 * thread.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace CPVersionChecker
{
    /// <summary>
    /// Description for CheckForm.
    /// </summary>
    public class CheckForm : Form
    {
        private System.Windows.Forms.DataGrid dataGrid1;
        private Button btnRead;
        private System.Windows.Forms.ProgressBar pBar;
        private ComboBox cobAppType;
        private Label label1;
        private Label label3;
        private Label lblFrameWork;
        private Container components=null;
        /// <summary>
        /// This is a relative name, so the file is resolved against the process's current working
        /// directory.
        /// </summary>
        private const string XMLTEMPFILE = "CheckList.xml";
        public CheckForm()
        {
            InitializeComponent();
        }

        #region Generated Code

        [STAThread]
        private static void Main()
        {
            Application.Run(new CheckForm());
        }

        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// cobAppType is disabled here with its text set to API, so that is the value btnRead_Click
        /// searches for unless code changes it.
        /// </summary>
        private void InitializeComponent()
        {
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(CheckForm));
            dataGrid1 = new System.Windows.Forms.DataGrid();
            btnRead = new Button();
            pBar = new System.Windows.Forms.ProgressBar();
            cobAppType = new ComboBox();
            label1 = new Label();
            label3 = new Label();
            lblFrameWork = new Label();
            
			((System.ComponentModel.ISupportInitialize)(this.dataGrid1)).BeginInit();
			this.SuspendLayout();
			// 
			// dataGrid1
			// 
			this.dataGrid1.AllowSorting = false;
			this.dataGrid1.CaptionFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.dataGrid1.CaptionVisible = false;
			this.dataGrid1.DataMember = "";
			this.dataGrid1.DataSource = new System.Data.DataTable();
			this.dataGrid1.HeaderFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.dataGrid1.HeaderForeColor = System.Drawing.SystemColors.ControlText;
			this.dataGrid1.Location = new System.Drawing.Point(16, 64);
			this.dataGrid1.Name = "dataGrid1";
			this.dataGrid1.ReadOnly = true;
			this.dataGrid1.RowHeadersVisible = false;
			this.dataGrid1.Size = new System.Drawing.Size(808, 360);
			this.dataGrid1.TabIndex = 0;
			// 
			// btnRead
			// 
			this.btnRead.Location = new System.Drawing.Point(712, 24);
			this.btnRead.Name = "btnRead";
			this.btnRead.Size = new System.Drawing.Size(112, 23);
			this.btnRead.TabIndex = 1;
			this.btnRead.Text = "Read";
            this.btnRead.Click += new EventHandler(btnRead_Click);
			// 
			// pBar
			// 
			this.pBar.Location = new System.Drawing.Point(16, 432);
			this.pBar.Name = "pBar";
			this.pBar.Size = new System.Drawing.Size(808, 23);
			this.pBar.TabIndex = 2;

            this.cobAppType.Enabled = false;
            this.cobAppType.Location = new System.Drawing.Point(120, 24);
            this.cobAppType.Name = "cobAppType";
            this.cobAppType.Size = new System.Drawing.Size(121, 21);
            this.cobAppType.TabIndex = 3;
            this.cobAppType.Text = "API";

            this.label1.Location = new System.Drawing.Point(24, 24);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(96, 23);
            this.label1.TabIndex = 5;
            this.label1.Text = "Application Type:";

            this.label3.Location = new System.Drawing.Point(280, 24);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(120, 16);
            this.label3.TabIndex = 8;
            this.label3.Text = ".Net Runtime Version:";
            
            this.lblFrameWork.Location = new System.Drawing.Point(400, 24);
            this.lblFrameWork.Name = "lblFrameWork";
            this.lblFrameWork.Size = new System.Drawing.Size(120, 16);
            this.lblFrameWork.TabIndex = 9;

			// 
			// CheckForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(840, 462);
            this.Controls.Add(this.lblFrameWork);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.cobAppType);
			this.Controls.Add(this.pBar);
			this.Controls.Add(this.btnRead);
			this.Controls.Add(this.dataGrid1);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.Name = "CheckForm";
			this.Text = "CPVersionChecker";
			((System.ComponentModel.ISupportInitialize)(this.dataGrid1)).EndInit();
			this.ResumeLayout(false);

        }
        #endregion

        private void btnRead_Click(object sender, EventArgs e)
        {
            try
            {
                this.Cursor = Cursors.WaitCursor;

                // Shows the CLR version that the checker itself runs on.
                this.lblFrameWork.Text = Environment.Version.ToString();

                string appType = cobAppType.Text;
                if (appType.Length == 0)
                {
                    throw new ApplicationException("Application/Version is not specified.");
                }
                // read from local xml lookup files
                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                // With no resolver set, external DTDs or entities referenced by the file are not
                // fetched.
                xmlDoc.XmlResolver = null;
                xmlDoc.Load(XMLTEMPFILE);
                if (xmlDoc == null || !xmlDoc.HasChildNodes)
                {
                    throw new ApplicationException("Read XML version file failed.");
                }
                // The XPath match on the value attribute is case-sensitive, and the combo text is
                // inserted between single quotes. The matched node must have child nodes to be
                // used.
                System.Xml.XmlNode categoryNode = xmlDoc.SelectSingleNode("//apptype[@value='" + appType + "']");
                if (categoryNode == null || !categoryNode.HasChildNodes)
                {
                    throw new ApplicationException("Application type is not found.");
                }
                else
                {
                    // Also rejects a matched node whose value attribute differs from the combo
                    // text after both are upper-cased.
                    if (categoryNode.Attributes["value"] != null
                        && categoryNode.Attributes["value"].Value != null
                        && categoryNode.Attributes["value"].Value.ToUpper() != appType.ToUpper())
                    {
                        throw new ApplicationException("Selected application type is not found.");
                    }
                }
                System.Xml.XmlNodeList compoments = categoryNode.ChildNodes;
                if (compoments != null && compoments.Count > 0)
                {
                    CPReference cpr = new CPReference("Default");
                    string _type;
                    string progId;

                    System.Data.DataTable dtResult = new System.Data.DataTable("CPReferences");
                    System.Data.DataRow dr;
                    System.Data.DataColumn Dtc = new System.Data.DataColumn("Name", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("Type", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("ProgId", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("ClsId", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("TypeLibId", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("Path", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("Version", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);
                    Dtc = new System.Data.DataColumn("Description", Type.GetType("System.String"));
                    dtResult.Columns.Add(Dtc);

                    // The bar is sized to every child node, including comment or text nodes the
                    // loop skips, because each iteration steps it once.
                    startProgressBar(compoments.Count);
                    for (int i = 0; i < compoments.Count; i++)
                    {
                        try
                        {
                            System.Xml.XmlNode curNode = compoments.Item(i);
                            // Only elements with a name attribute are read. A missing type or
                            // progid attribute throws, and the per-item catch below reports the
                            // index and moves on to the next node.
                            if (curNode != null && curNode.NodeType == System.Xml.XmlNodeType.Element && curNode.Attributes["name"] != null)
                            {
                                string _name = curNode.Attributes["name"].Value;
                                _type = curNode.Attributes["type"].Value;
                                progId = curNode.Attributes["progid"].Value;
                                cpr = new CPReference(_name, progId);
                                cpr.Type = _type;
                                if (curNode.Attributes["filename"] != null)
                                {
                                    cpr.FileName = curNode.Attributes["filename"].Value;
                                }
                                if (curNode.Attributes["typelibid"] != null)
                                {
                                    cpr.TypeLibId = curNode.Attributes["typelibid"].Value;
                                }
                                // Rows are added only for return code 0, so -7 and -1 results are
                                // dropped here without a message (ReadKey has already shown any
                                // exception).
                                if (cpr.ReadKey() == 0)
                                {
                                    dr = dtResult.NewRow();
                                    dr["Name"] = cpr.Name;
                                    dr["Type"] = cpr.Type;
                                    dr["ProgId"] = cpr.ProgId;
                                    dr["ClsId"] = cpr.ClsId;
                                    dr["TypeLibId"] = cpr.TypeLibId;
                                    dr["Version"] = cpr.Version;
                                    dr["Path"] = cpr.Path;
                                    dr["Description"] = cpr.Description;
                                    dtResult.Rows.Add(dr);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("Failed on item:" + i + "; Error=" + ex.Message);
                        }
                        this.pBar.PerformStep();
                    }
                    // Each click binds a fresh table, replacing the previous results.
                    this.dataGrid1.DataSource = dtResult;
                    this.dataGrid1.ReadOnly = true;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
            finally
            {
                // This runs even after an error, so the bar is always hidden and the cursor
                // restored; startProgressBar makes the bar visible again on the next read.
                pBar.Visible = false;
                this.Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// With Minimum 1, Value 1 and Step 1, n items give Maximum n. For example, with 4 nodes
        /// the value goes 2, 3, 4, and the fourth step stays clamped at 4.
        /// </summary>
        private void startProgressBar(int length)
        {
            this.pBar.Visible = true;
            this.pBar.Minimum = 1;
            this.pBar.Maximum = length;
            this.pBar.Value = 1;
            this.pBar.Step = 1;
        }
    }

}

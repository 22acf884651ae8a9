/*
 * Drives CheckForm through its private controls and checks that clicking Read fills the grid with
 * five references. A second test checks the codes CPReference.ReadKey returns.
 */
using System;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace CPVersionChecker.Tests
{
    public class CheckFormTests
    {
        [Fact]
        public void ReadFillsTheGridFromTheCheckList()
        {
            var dir = Path.GetDirectoryName(typeof(CheckForm).Assembly.Location);
            var old = Environment.CurrentDirectory;
            // The form runs with the assembly folder as current directory. The finally block
            // restores the old one for other tests.
            Environment.CurrentDirectory = dir;
            try
            {
                using (var form = new CheckForm())
                {
                    // The controls are private designer fields fetched by name; renaming them
                    // makes GetField return null.
                    var grid = (DataGrid)typeof(CheckForm).GetField("dataGrid1", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
                    var read = (Button)typeof(CheckForm).GetField("btnRead", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
                    // As a mouse click on Read: the grid has the focus, the focus moves to the button, then the click.
                    form.Show();
                    grid.Select();
                    read.Select();
                    read.PerformClick();
                    var table = Assert.IsType<DataTable>(grid.DataSource);
                    Assert.Equal(5, table.Rows.Count);
                    Assert.Equal("CPUtility.Main", table.Rows[0]["ProgId"]);
                    Assert.Equal("API", table.Rows[0]["Type"]);
                }
            }
            finally { Environment.CurrentDirectory = old; }
        }

        [Fact]
        public void ReadKeyNeedsANameAndAProgId()
        {
            // A reference with only a name returns -7. Adding a ProgId gives 0 and leaves Path
            // empty.
            Assert.Equal(-7, new CPReference("Default").ReadKey());
            var api = new CPReference("x", "CPUtility.Main") { Type = "API", TypeLibId = "{00000000-0000-0000-0000-000000000000}" };
            Assert.Equal(0, api.ReadKey());
            Assert.Equal(string.Empty, api.Path);
        }
    }
}

Imports Xunit

''' <summary>The example site (014_AlbezoControls/example) as the web host runs it: its pages compiled and served.</summary>
Public Class ExampleSiteTests

    <Fact>
    Public Sub ExamplePagePlacesEachControl()
        ' The page is requested from the example site and its response text is returned.
        Dim html As String = Fetch("/Default.aspx")

        ' No exception text may appear anywhere in the served page.
        Assert.DoesNotContain("Exception", html)
        ' 012
        Assert.Contains("<input type=""text"" id=""dpDate"" class=""date""", html)
        Assert.Contains("id='mpddCustomer_ddltxt'", html)
        Assert.Contains("<span id=""msddSkills_label"">Skills</span>", html)
        ' The address control joins its lines with <br />.
        Assert.Contains("Jane Smith<br />12 Rue de la Paix<br />75002 Paris", html)
        ' 014
        Assert.Contains("id=""calDateDate"" name=""calDateDate"" value=""3/5/2024""", html)
        Assert.Contains("title=""Acme &amp; Co"">Acme &amp; Co</option>", html)
        Assert.Contains("id='mcddCustomer_TblDropDown'", html)
        ' The typeahead on this page has value 2 selected.
        Assert.Contains("id='thCustomer_HidValue' value='2'", html)
        Assert.Contains("<td id=""menuOpen"" class=""menuOut""", html)
        ' A grid row shows an encoded name next to its number, 12.25.
        Assert.Matches("<td[^>]*>Brown &amp; Sons</td><td[^>]*>12.25</td>", html)
        Assert.Contains("id=""etblHours_tblMain""", html)
        Assert.Contains("id=""cptHours_tr_2""", html)
        Assert.Contains("<div id=""sDivs2""", html)
        Assert.Contains("<table id=""toolbarTable""", html)
        ' The formatted number and date follow en-US: group comma, two decimals, month/day/year.
        Assert.Contains("1,234.50 / 3/5/2024", html)
    End Sub

    <Fact>
    Public Sub ItemsPageAnswersTheMultiColumnDropdownWithItsRows()
        Dim xml As String = Fetch("/Data/MultiColumnItems.aspx")

        ' The items page answers in XML: an error block with errNum 0 first, then the column
        ' definitions.
        Assert.StartsWith("<root><error><errNum>0</errNum><errDesc /></error><columns><column><type>2</type><sorttype>0</sorttype><name>name</name><title>Name</title></column>", xml)
        ' Each row is an <item> with encoded text.
        Assert.Contains("<item><id>1</id><name>Acme &amp; Co</name><code>AC</code></item>", xml)
        ' The reply ends with the output parameters, where search is empty.
        Assert.Contains("<outputparams><outputparam><name>search</name><value></value></outputparam></outputparams></root>", xml)
    End Sub

End Class

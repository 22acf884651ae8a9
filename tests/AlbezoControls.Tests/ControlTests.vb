Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Albezo.Controls.DataFormat
Imports Xunit

''' <summary>The other controls of 014, each rendering from what it is given.</summary>
Public Class ControlTests

    <Fact>
    Public Sub CalendarShowsItsDateInTheUsersFormat()
        ' The markup rendered for the calendar case that has a date set.
        Dim html As String = Render("CalendarWithDate")

        ' Errors in rendering would show up as exception text in the page, so none may appear.
        Assert.DoesNotContain("Exception", html)
        ' The date box from the template: value in the culture's short date, the hidden field that carries it back.
        Assert.Matches("<input type=""text"" id=""calDateDate"" name=""calDateDate"" value=""3/5/2024""", html)
        ' The hidden field holds the same culture short-date text as the visible box.
        Assert.Contains("<input type=""hidden"" id=""calDateHidDate"" name=""calDateHidDate"" value=""3/5/2024"" />", html)
        ' The separator and mask follow the en-US short date pattern that the value itself uses.
        Assert.Contains("cal_sep='/' cal_idx1='2' cal_idx2='5' cal_mask='m/d/yyyy'", html)
        Assert.Contains("cal_disabled=""0""", html)
        ' The pop-up month (script, once): months of the culture, years 1900 to 2090.
        Assert.Contains("<option value='3'>Mar</option>", html)
        ' The year list runs up to 2090.
        Assert.Contains("<option value='2090'>2090</option>", html)
    End Sub

    <Fact>
    Public Sub DisabledCalendarHidesItsIconAndDropsAnInvalidDate()
        Dim html As String = Render("CalendarDisabled")

        ' The regex picks out just the date input tag, so the empty value is checked on that tag
        ' and not on some other field.
        Assert.Contains("value=""""", Regex.Match(html, "<input type=""text"" id=""calDateDate""[^>]*>").Value)
        Assert.Matches("id=""calDateDate""[^>]* disabled ", html)
        ' The calendar icon stays in the page but is hidden with display:none.
        Assert.Contains("style=""cursor:pointer;display:none""", html)
        Assert.Contains("cal_disabled=""1""", html)
    End Sub

    <Fact>
    Public Sub CustomerDropDownListWritesEachItemWithItsTitle()
        Dim html As String = Render("CustomerDropDown")

        ' The item text is HTML-encoded both in the title attribute and in the option body.
        Assert.Contains("<option value=""1"" title=""Acme &amp; Co"">Acme &amp; Co</option>", html)
        ' Only the selected item carries selected="selected", written before its value.
        Assert.Contains("<option selected=""selected"" value=""2"" title=""Globex"">Globex</option>", html)
    End Sub

    <Fact>
    Public Sub LayoutPanelDrawsTheShapesAndConnectionsOfItsXml()
        Dim html As String = Render("LayoutFromXml")

        Assert.DoesNotContain("Exception", html)
        ' Template filled: canvas height, the shapes at their positions, the legend, the on-load script.
        Assert.Contains("<div id=""divTmp1"" style=""position:relative;overflow:auto;width:100%;height:300px"">", html)
        ' Shape s1 is placed absolutely at the left and top given in its XML.
        Assert.Contains("<div id=""sDivs1"" style=""z-index:1100;display:block;left:20;top:40;position:absolute""", html)
        Assert.Matches("<img width=""32"" height=""32"" style=""border:2px solid red;"" id=""sImgs2"" src=""/img/state.gif"" shapeType=""State""[^>]* owner=""finance""", html)
        Assert.Contains("<div id=""sTexts2"">Approved</div>", html)
        Assert.Contains("<v:line id=""vc1"" from=""35,55"" to=""235,55""", html)
        ' One AddConnection call is made per connection, with its id, source and target shapes,
        ' label, image, type and link.
        Assert.Contains("AddConnection(""c1"", ""s1"", ""s2"", ""Approve"" , ""/img/link.gif"", ""Transition"", ""Link.aspx"");", html)
        Assert.Contains("iShape= 2;", html)
        Assert.Contains("<div id=""divLayoutLegend"">Legend of states</div>", html)
        Assert.Contains("layoutLoaded();", html)
        ' The layout's hidden field is written empty.
        Assert.Contains("<input type=""hidden"" id=""hidXMLLayout"" name=""hidXMLLayout"" value="""" />", html)
        ' The toolbar: its buttons without the print one, then the added shape.
        Assert.Contains("onclick=""javascript:ShowHideGrid()""", html)
        ' The print button is left out of the toolbar.
        Assert.DoesNotContain("CPPrintPanel", html)
        ' The added shape appears as a draggable image in the toolbar.
        Assert.Contains("<img src=""/img/task.gif""  ondragstart=""startDrag();""", html)
    End Sub

    <Fact>
    Public Sub MultiColumnDropdownSizesItsTextBoxFromTheControlWidth()
        ' With a pixel width the text box is the control width less the 21px button: 250 − 21 =
        ' 229.
        Dim pixels As String = Render("MultiColumnPixels")
        ' 250px less the 21px button; single-column shows its text.
        Assert.Contains("<input type='text' id='mcCustomer_TxtSearch' style='width:229px;' readonly ", pixels)
        Assert.Contains("value='Globex'", pixels)
        ' The single-column dropdown passes its shown text, Globex, into the client object.
        Assert.Contains("mcCustomer = new MultiColsDD('mcCustomer','','Globex','',", pixels)

        Dim percent As String = Render("MultiColumnPercent")
        ' With a percent width the box keeps 100% and leaves room for the button through
        ' padding-right.
        Assert.Contains("<input type='text' id='mcCustomer_TxtSearch' style='width:100%;' readonly ", percent)
        Assert.Contains("padding-right:24px", percent)
        ' Items come from the source page; disabled after the client object is made.
        Assert.Contains("new MultiColsDD('mcCustomer','Data/MultiColumnItems.aspx'", percent)
        ' The disabling call must come after the client object exists, because it is passed that
        ' object.
        Assert.Contains("MultiColsDD_Disabled(mcCustomer, true);", percent)
    End Sub

    <Fact>
    Public Sub PopupMenuListsItsItems()
        Dim html As String = Render("Menu")

        Assert.Contains("<td id=""head"" class=""sectionHead"" align=""right"" height=""18"">Hours</td>", html)
        ' Clicking an item runs its own script first and then closes the menu.
        Assert.Matches("<td id=""open"" class=""menuOut"" onclick=""[^""]*openRow\(\);Menu_OnMenuOut[^>]*><img align=""left"" src=""/img/open.gif""[^>]*/>Open</td>", html)
        ' A separator item is drawn as a short row holding an hr.
        Assert.Contains("<td style=""height:5px;""><hr /></td>", html)
        ' A hidden item stays in the menu, hidden with its row.
        Assert.Matches("<tr style=""display:none;"">\s*<td id=""delete""[^>]*style=""display:none;""", html)
        ' The client menu is set up by its id once the table is written.
        Assert.Contains("Menu_Init(""menu"");", html)
    End Sub

    <Fact>
    Public Sub TypeaheadDropdownKeepsItsValueAndText()
        Dim html As String = Render("Typeahead")

        ' Two hidden fields carry the selected value and its text, and the text is HTML-encoded.
        Assert.Contains("<input type='hidden' name='thCustomer_HidValue' id='thCustomer_HidValue' value='1' />", html)
        Assert.Contains("<input type='hidden' name='thCustomer_HidText' id='thCustomer_HidText' value='Acme &amp; Co'  />", html)
        Assert.Contains("value='Acme &amp; Co' title='Acme &amp; Co'", html)
        ' The disabled state and the region attribute go on the visible box.
        Assert.Contains("disabled='disabled' region=""west"" ", html)
        ' Each item row carries its id in Pid, and the text is encoded.
        Assert.Contains("<tr Pid='1'><td style='white-space: nowrap' title='Acme &amp; Co'>Acme &amp; Co</td></tr>", html)
        ' The shared script block with the localized strings.
        Assert.Contains("var sMsgNoItemFound='X-92191';", html)
    End Sub

    <Fact>
    Public Sub DataFormatsFormatByTheirCulture()
        Dim french As CultureInfo = CultureInfo.GetCultureInfo("fr-FR")

        ' en-US gives a comma group separator and two decimals.
        Assert.Equal("1,234.50", New NumericFormat("N2", "True", CultureInfo.GetCultureInfo("en-US")).Format(1234.5D))
        ' French groups with a no-break space whose exact character depends on the culture data.
        ' The Replace makes both forms compare equal.
        Assert.Equal("1" & ChrW(&H202F) & "234,50", New NumericFormat("N2", "True", french).Format(1234.5R).Replace(ChrW(&HA0), ChrW(&H202F)))
        ' A string is returned as it came, not parsed and reformatted.
        Assert.Equal("42", New NumericFormat("N2", "True", french).Format("42"))
        ' DBNull gives an empty string.
        Assert.Equal(String.Empty, New NumericFormat("N2", "True").Format(DBNull.Value))
        ' French short dates are day/month/year: 5 March gives 05/03/2024.
        Assert.Equal("05/03/2024", New DatetimeFormat("d", "True", french).Format(New DateTime(2024, 3, 5)))
        ' An empty string gives an empty string.
        Assert.Equal(String.Empty, New DatetimeFormat("d", "True").Format(String.Empty))
    End Sub

End Class

''' <summary>
''' Drives the running report over HTTP, against the seed in src/App_Data/orders.sql.
''' </summary>
Public Class CrossTabTests
    ''' <summary>
    ''' The report URL comes from REPORT_URL when that variable is set and otherwise falls back to
    ''' the local address; the script and style sheet links in the last test are resolved against it
    ''' too.
    ''' </summary>
    Private Shared ReadOnly ReportUrl As String = If(Environment.GetEnvironmentVariable("REPORT_URL"), "http://127.0.0.1:8080/Reports/CrossTab.aspx")
    Private Shared ReadOnly Client As New HttpClient()

    Private Shared Function GetPage() As String
        Return Client.GetStringAsync(ReportUrl).Result
    End Function

    ''' <summary>
    ''' Posts the form back as the browser does, with the view state and event validation that the page gave.
    ''' </summary>
    Private Shared Function PostBack(page As String, ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each name In {"__VIEWSTATE", "__EVENTVALIDATION"}
            ' Each hidden field's value is read from the page markup with a regex that expects id
            ' before value, then HTML-decoded back to the text the server wrote.
            form(name) = WebUtility.HtmlDecode(Regex.Match(page, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value)
        Next
        ' The fields come as name/value pairs, so ("__EVENTTARGET", "YearDropDownList",
        ' "YearDropDownList", "1997") adds two form entries; an odd count runs past the array's
        ' end.
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Client.PostAsync(ReportUrl, New FormUrlEncodedContent(form)).Result
    End Function

    ''' <summary>
    ''' Each quarter's grid as rows of cell texts, the header first and the footer last.
    ''' </summary>
    Private Shared Function Grids(page As String) As List(Of List(Of String()))
        ' Grids are found by an id containing DataGrid1, since each quarter's repeated grid gets a
        ' prefixed id; the lazy match ends at the first closing table tag, and only td cells are
        ' read.
        Return (From grid As Match In Regex.Matches(page, "<table[^>]*id=""[^""]*DataGrid1[^""]*""[^>]*>(.*?)</table>", RegexOptions.Singleline)
                Select (From row As Match In Regex.Matches(grid.Groups(1).Value, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
                        Select (From cell As Match In Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline)
                                Select cell.Groups(1).Value.Trim()).ToArray()).ToList()).ToList()
    End Function

    <Fact>
    Public Sub OpeningShowsTheFirstYearByQuarterAndMonth()
        Dim page = GetPage()
        Assert.Contains("<option selected=""selected"" value=""1996"">", page)
        Assert.Equal({"1", "2", "3", "4"}, From m As Match In Regex.Matches(page, "Quarter\s+(\d)") Select m.Groups(1).Value)
        Dim quarters = Grids(page)
        Assert.Equal({"Month", "Eastern", "Western", "Southern", "Northern", "Totals"}, quarters(0)(0))
        ' The Totals cell is the SQL sum over all regions: 150.00 + 200.00 = 350.00.
        Assert.Equal({"January", "150.00", "200.00", "0.00", "0.00", "350.00"}, quarters(0)(1))
        Assert.Equal({"February", "0.00", "0.00", "300.00", "0.00", "300.00"}, quarters(0)(2))
        Assert.Equal({"August", "0.00", "0.00", "125.50", "0.00", "125.50"}, quarters(2)(1))
        ' Months without orders form no group in the query, so quarter 4 shows only November and
        ' December between its header and footer.
        Assert.Equal({"Month", "November", "December", "Total"}, From row In quarters(3) Select row(0))
    End Sub

    <Fact>
    Public Sub ChoosingAYearPostsBackAndShowsThatYear()
        ' Naming the drop-down in __EVENTTARGET makes the server raise SelectedIndexChanged, which
        ' rebinds all four quarters for 1997.
        Dim response = PostBack(GetPage(), "__EVENTTARGET", "YearDropDownList", "YearDropDownList", "1997")
        Dim page = response.Content.ReadAsStringAsync().Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains("<option selected=""selected"" value=""1997"">", page)
        Dim quarters = Grids(page)
        Assert.Equal({"Month", "February", "March", "Total"}, From row In quarters(0) Select row(0))
        Assert.Equal({"February", "0.00", "520.00", "0.00", "0.00", "520.00"}, quarters(0)(1))
        Assert.Equal({"October", "0.00", "0.00", "55.00", "45.00", "100.00"}, quarters(3)(1))
    End Sub

    <Fact>
    Public Sub EachQuarterFooterTotalsOnlyItsOwnRows()
        Dim quarters = Grids(GetPage())
        ' Quarter 1 sums its two rows: 350.00 + 300.00 = 650.00, with each region's column added
        ' the same way.
        Assert.Equal({"Total", "150.00", "200.00", "300.00", "0.00", "650.00"}, quarters(0).Last())
        ' This footer shows 800.00 and not 1450.00 because the header row resets the shared sums
        ' before each quarter's items.
        Assert.Equal({"Total", "150.00", "250.00", "0.00", "400.00", "800.00"}, quarters(1).Last())
    End Sub

    <Fact>
    Public Sub MarkupInAPostedFieldIsRefused()
        ' ASP.NET request validation rejects the markup in the posted value, answering 500 with
        ' the exception name in the body.
        Dim response = PostBack(GetPage(), "YearDropDownList", "<b>1997</b>")
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("HttpRequestValidationException", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub PrintLinkCallsPrintFromTheScriptAndTheStyleSheetIsServed()
        Dim page = GetPage()
        Assert.Matches("<a id=""PrintButton"" class=""printbutton"" href=""javascript:Print\(\)"">Print</a>", page)
        Dim base As New Uri(ReportUrl)
        Assert.Contains("function Print()", Client.GetStringAsync(New Uri(base, Regex.Match(page, "<script src=""([^""]+)""").Groups(1).Value)).Result)
        Assert.Contains(".ItemStyleRight", Client.GetStringAsync(New Uri(base, Regex.Match(page, "<link href=""([^""]+)""").Groups(1).Value)).Result)
    End Sub
End Class

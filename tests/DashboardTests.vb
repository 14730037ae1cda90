''' <summary>
''' The dashboard's jobs through the running site: the page, its sign-in check and its page methods.
''' </summary>
Public Class DashboardTests

    ''' <summary>The "name=value" of each set of chart XML, or "series:values" of each dataset (it must parse).</summary>
    Private Shared Function Sets(ByVal xml As String) As String
        ' Parsing comes first, so a quote in a name such as MR'1 that is not escaped fails the
        ' test.
        Dim graph = XElement.Parse(xml)
        If graph.<dataset>.Any() Then
            Return String.Join("|", From d In graph.<dataset> Select d.@seriesName & ":" & String.Join(" ", From v In d.<set> Select v.@value))
        End If
        Return String.Join(" ", From m In graph.<set> Select m.@name & "=" & m.@value)
    End Function

    ''' <summary>This week, today, last week and the change shown in the right panel's box with that header.</summary>
    Private Shared Function Figures(ByVal html As String, ByVal header As String) As String
        ' The box runs from its header to the first </table> after it; . does not cross line
        ' breaks, so both must lie on one line of HTML.
        Dim box = Regex.Match(html, "spnHeader'>" & header & "</div>.*?</table>").Value
        ' Group 1 is Pos or Neg on a change cell and empty on a count cell, so a rise of 200%
        ' reads "Pos200%".
        Return String.Join(" ", From m In Regex.Matches(box, "(?:changeCount(Pos|Neg)|Count)'[^>]*>([^<]*)<") Select m.Groups(1).Value & m.Groups(2).Value)
    End Function

    Private Shared Function Loaders(ByVal html As String) As String
        Return String.Concat(From m In Regex.Matches(html, "Load\w+\(\);") Select m.Value)
    End Function

    <Fact>
    Public Sub SignedInPageShowsTheGroupsChartsAndTheRightPanel()
        Dim s As New Site
        s.Charts("MachinewiseChart", "CatwiseTest", "TopRadiologists", "TopOrdertest")
        s.Machine("CT1", "CT") : s.Machine("MR1", "MR")
        ' The order seven days ago always falls in last week, since weeks start on Monday.
        s.Orders(3, 0, "CT1", 200) : s.Orders(1, 7, "MR1", 500)
        Dim html = s.SignIn()
        For Each id In {"MachinewiseChart", "CatwiseTest", "TopRadiologists", "TopOrdertest"}
            Assert.Contains("id='div" & id & "' data-dim='3D' data-type='Column'", html)
        Next
        Assert.Equal("LoadMachinewiseChart();LoadCatwiseTest();LoadTopRadiologists();LoadTopOrders();", Loaders(html))
        ' With four charts the paging buttons stay hidden.
        Assert.Matches("divButtons"" class=""DivButtonClass"" style=""display: ?none;?""", html)
        ' This week 3, today 3, last week 1; |3 - 1| * 100 / 1 = 200, up.
        Assert.Equal("3 3 1 Pos200%", Figures(html, "Orders"))
        ' Cost: 600 this week and today, 500 last week; 100 * 100 / 500 = 20.
        Assert.Equal("600.00 600.00 500.00 Pos20%", Figures(html, "Cost"))
        ' CT had nothing last week, so its box shows no change at all.
        Assert.Equal("3 3 0", Figures(html, s.Ho & " CT"))
        Assert.Equal("0 0 1 Neg100%", Figures(html, s.Ho & " MR"))
    End Sub

    <Fact>
    Public Sub WithoutSessionThePageSendsToSignIn()
        Dim client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
        ' A client without the session cookie that does not follow redirects sees the 302 itself.
        Dim answer = client.GetAsync(Site.Dashboard).Result
        Assert.Equal(Net.HttpStatusCode.Found, answer.StatusCode)
        Assert.Equal("/Login.aspx", answer.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub MachineWiseCountsOrSumsTheCostOfThisPeriodsOrders()
        Dim s As New Site
        s.Machine("CT1", "CT") : s.Machine("MR'1", "MR")
        ' The four orders of seven days ago are last week, outside type W.
        s.Orders(2, 0, "CT1", 150) : s.Orders(1, 0, "MR'1", 1000) : s.Orders(4, 7, "CT1", 150)
        s.SignIn()
        Dim count = s.Method("MachineWiseTestDashboard", "{""Type"":""W"",""CostCnt"":""Count""}")
        Assert.Equal("CT1=2 MR'1=1", Sets(count))
        ' Set names are the machine aliases; the tool text is the full name, with the hospital
        ' code first.
        Assert.Contains("toolText='" & s.Ho & " CT1'", count)
        Assert.DoesNotContain("Rs.", count)
        Dim cost = s.Method("MachineWiseTestDashboard", "{""Type"":""W"",""CostCnt"":""Cost""}")
        Assert.Equal("CT1=300.00 MR'1=1000.00", Sets(cost))
        Assert.Contains("yAxisName='Cost' numberPrefix='Rs.'", cost)
        ' An unknown type makes the period NULL in SQL, so no row matches and the method answers
        ' with an empty string.
        Assert.Equal("", s.Method("MachineWiseTestDashboard", "{""Type"":""X"",""CostCnt"":""Count""}"))
    End Sub

    <Fact>
    Public Sub CategoryWiseCountsTheOrdersOfEachRadiologyType()
        Dim s As New Site
        s.Machine("CT1", "CT") : s.Machine("CT2", "CT") : s.Machine("MR1", "M'R") : s.Machine("AN1", "LAB", "L")
        ' CT counts both its machines, 2 + 1; the LAB type is in department L and is left out.
        s.Orders(2, 0, "CT1") : s.Orders(1, 0, "CT2") : s.Orders(1, 0, "MR1") : s.Orders(5, 0, "AN1")
        s.SignIn()
        Dim xml = s.Method("CategoryWiseTestDashboard", "{""Type"":""D""}")
        Assert.Equal("CT=3 M'R=1", Sets(xml))
        Assert.Contains("toolText='" & s.Ho & " CT'", xml)
    End Sub

    <Fact>
    Public Sub TopRadiologistsAreTheFiveWithTheMostOrdersOrCost()
        Dim s As New Site
        s.Machine("CT1", "CT")
        For i = 1 To 5
            s.Orders(7 - i, 0, "CT1", 100, "D" & i)
        Next
        ' D'6 has the fewest orders but by far the largest cost.
        s.Orders(1, 0, "CT1", 10000, "D'6")
        s.SignIn()
        Assert.Equal("Dr D1=6 Dr D2=5 Dr D3=4 Dr D4=3 Dr D5=2",
                     Sets(s.Method("Top5RadiologistsDashboard", "{""Type"":""M"",""CostCnt"":""Count""}")))
        Dim cost = s.Method("Top5RadiologistsDashboard", "{""Type"":""M"",""CostCnt"":""Cost""}")
        ' By cost D'6 leads, and D5, at 200, is sixth and is cut by the limit of five.
        Assert.Equal("Dr D'6=10000.00 Dr D1=600.00 Dr D2=500.00 Dr D3=400.00 Dr D4=300.00", Sets(cost))
        Assert.Contains("numberPrefix='Rs.'", cost)
    End Sub

    <Fact>
    Public Sub TopOrdersPlotsTheLastFivePeriodsWithZeroForNone()
        Dim s As New Site
        s.Machine("CT1", "CT")
        ' P1 has 2 orders today and 1 fourteen days ago, which lies in the week two before the
        ' current one.
        s.Orders(2, 0, "CT1", 150, , "P1") : s.Orders(1, 14, "CT1", 150, , "P1") : s.Orders(1, 0, "CT1", 700, , "P'2")
        s.SignIn()
        Dim count = s.Method("Top5OrdersDashBoard", "{""Type"":""W"",""CostCnt"":""Count""}")
        Assert.Equal(5, Regex.Matches(count, "<category name='\d\d/\d\d' />").Count)
        ' Periods run oldest first, so the third of the five weeks holds P1's older order and the
        ' last holds today's; a week without orders shows 0.
        Assert.Equal("P1:0 0 1 0 2|P'2:0 0 0 0 1", Sets(count))
        Assert.Equal("P1:0 0 150.00 0 300.00|P'2:0 0 0 0 700.00",
                     Sets(s.Method("Top5OrdersDashBoard", "{""Type"":""W"",""CostCnt"":""Cost""}")))
    End Sub

    <Fact>
    Public Sub EachChartGetsItsPickersAndOnlyKnownChartsALoader()
        Dim s As New Site
        ' This adds a catalog chart keyed by the hospital code, which gets no loader on the page.
        s.Sql("INSERT INTO DASHBOARDCATALOG (DBC_UNIQUEID, DBC_DISPLAYNAME, DBC_MODULE) VALUES ($1, 'Other', 'RD')", s.Ho)
        s.Charts("CatwiseTest", s.Ho, "TopOrdertest")
        Dim html = s.SignIn()
        ' The category chart gets no Count/Cost picker, while the top-orders chart gets a period
        ' picker with Weekly selected.
        Assert.DoesNotContain("cmbcCatwiseTest", html)
        Assert.Contains("id='cmbTopOrdertest'><option value='W' selected='selected'>Weekly</option><option value='M'>Monthly</option></select>", html)
        ' The unknown chart still gets its box.
        Assert.Contains("id='div" & s.Ho & "'", html)
        Assert.Equal("LoadCatwiseTest();LoadTopOrders();", Loaders(html))
    End Sub

    <Fact>
    Public Sub AUserWithNoGroupGetsNoCharts()
        Dim s As New Site
        ' Without Charts the user has no USERGROUPS row.
        Dim html = s.SignIn()
        Assert.DoesNotContain("class='LGBorder LGShadow LabDashBoard'", html)
        Assert.Equal("", Loaders(html))
        ' With no orders at the hospital the box shows zeros and, with last week at 0, no change.
        Assert.Equal("0 0 0", Figures(html, "Orders"))
    End Sub

    <Fact>
    Public Sub TheRightPanelShowsTheChangeFromLastWeek()
        Dim s As New Site
        s.Machine("A1", "A") : s.Machine("B1", "B") : s.Machine("C1", "C") : s.Machine("D1", "D")
        s.Orders(2, 0, "A1") : s.Orders(1, 7, "A1")
        s.Orders(1, 0, "B1") : s.Orders(2, 7, "B1")
        s.Orders(1, 0, "C1")
        s.Orders(1, 0, "D1") : s.Orders(1, 7, "D1")
        Dim html = s.SignIn()
        ' A: 2 against 1, |2 - 1| * 100 / 1 = 100, up.
        Assert.Equal("2 2 1 Pos100%", Figures(html, s.Ho & " A"))
        ' B: 1 against 2, 1 * 100 / 2 = 50, down.
        Assert.Equal("1 1 2 Neg50%", Figures(html, s.Ho & " B"))
        ' C: a last week of 0 gives no percentage and no sign.
        Assert.Equal("1 1 0", Figures(html, s.Ho & " C"))
        ' D: equal weeks give 0, marked Pos because TCNT >= LCNT.
        Assert.Equal("1 1 1 Pos0%", Figures(html, s.Ho & " D"))
    End Sub

    <Fact>
    Public Sub TheBrowserDrawsEachChartAndRedrawsItWhenAPickerChanges()
        Dim s As New Site
        s.Charts("MachinewiseChart", "CatwiseTest", "TopRadiologists", "TopOrdertest")
        s.Machine("CT1", "CT") : s.Machine("MR1", "MR")
        s.Orders(2, 0, "CT1", 1500) : s.Orders(1, 0, "MR1", 4000)
        ' The sign-in query string gives the browser its own session before it lands on the
        ' dashboard.
        Using b As New Browser(Site.Url & "/Login.aspx?UserCode=user&HoCode=" & s.Ho)
            Assert.True(b.WaitFor("['MachinewiseChart', 'CatwiseTest', 'TopRadiologists', 'TopOrdertest'].every(function (id) { return document.querySelector('#div' + id + ' svg'); })"))
            Assert.True(b.WaitFor("document.querySelector('#divMachinewiseChart text') != null"))
            Assert.DoesNotContain("Rs.", b.Eval("document.getElementById('divMachinewiseChart').textContent"))
            ' Eval answers in JSON, so the string keeps its quotes.
            Assert.Equal("""Dashboards""", b.Eval("document.querySelector('#RadiologyMenu a.active').textContent"))
            ' This sets the picker to Cost and fires a bubbling change event, as a pick by hand
            ' would.
            b.Eval("var c = document.getElementById('cmbcMachinewiseChart'); c.value = 'Cost'; c.dispatchEvent(new Event('change', { bubbles: true }));")
            ' The redrawn chart carries the Rs. prefix that count mode lacks.
            Assert.True(b.WaitFor("document.getElementById('divMachinewiseChart').textContent.indexOf('Rs.') >= 0"))
        End Using
    End Sub

    ''' <summary>Posts the page's form back as a click on the button does.</summary>
    Private Shared Function PostBack(ByVal s As Site, ByVal html As String, ByVal button As String) As String
        ' Every hidden field, such as __VIEWSTATE, is sent back HTML-decoded, and the page's own
        ' __EVENTTARGET is dropped.
        Dim fields = (From input In Regex.Matches(html, "<input[^>]*type=""hidden""[^>]*>") Let name = Regex.Match(input.Value, "name=""([^""]*)""")
                      Where name.Success AndAlso name.Groups(1).Value <> "__EVENTTARGET"
                      Select New KeyValuePair(Of String, String)(name.Groups(1).Value, Net.WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value))).ToList()
        ' The target names the button by its unique id under ContentPlaceHolder1 of the master
        ' page.
        fields.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", "ctl00$ContentPlaceHolder1$" & button))
        ' The same cookie client keeps the signed-in session across the postback.
        Return s.Client.PostAsync(Site.Dashboard, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Boxes(ByVal html As String) As String
        Return String.Join(" ", From m In Regex.Matches(html, "class='DashBoardDiv' id='div(\w+)'") Select m.Groups(1).Value)
    End Function

    <Fact>
    Public Sub NextAndPrevPageThroughMoreThanSixCharts()
        Dim s As New Site
        For i = 1 To 4
            ' Four extra catalog charts, with unique ids X1 to X4 followed by the hospital code,
            ' make eight charts in all.
            s.Sql("INSERT INTO DASHBOARDCATALOG (DBC_UNIQUEID, DBC_DISPLAYNAME, DBC_MODULE) VALUES ($1, 'Other', 'RD')", "X" & i & s.Ho)
        Next
        s.Charts("MachinewiseChart", "CatwiseTest", "TopRadiologists", "TopOrdertest", "X1" & s.Ho, "X2" & s.Ho, "X3" & s.Ho, "X4" & s.Ho)
        Dim first = s.SignIn()
        Dim six = String.Format("MachinewiseChart CatwiseTest TopRadiologists TopOrdertest X1{0} X2{0}", s.Ho)
        ' Six boxes fit one page, and the rest wait for Next.
        Assert.Equal(six, Boxes(first))
        ' With more than six charts the button bar has no hiding style.
        Assert.Contains("id=""ctl00_ContentPlaceHolder1_divButtons"" class=""DivButtonClass"">", first)
        Assert.Contains("btnNext", first)
        Assert.DoesNotContain("btnPrev", first)
        Dim second = PostBack(s, first, "btnNext")
        Assert.Equal(String.Format("X3{0} X4{0}", s.Ho), Boxes(second))
        Assert.Contains("btnPrev", second)
        Assert.DoesNotContain("btnNext", second)
        Dim back = PostBack(s, second, "btnPrev")
        Assert.Equal(six, Boxes(back))
        ' Back on the first page, the loaders of the four known charts are written out again.
        Assert.Equal("LoadMachinewiseChart();LoadCatwiseTest();LoadTopRadiologists();LoadTopOrders();", Loaders(back))
    End Sub

End Class

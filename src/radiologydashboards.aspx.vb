' Builds the radiology dashboard page. On first load it renders up to six chart panels configured
' for the user's first group. On every request it rebuilds a right-hand column of weekly count
' cards. The panel markup holds only empty containers plus a chain of client loader calls. Four
' shared page methods return chart XML from RadiologyBLL queries scoped to the session's HoCode,
' and take the time-range and cost/count choices that the panel header pickers offer.
' btnPaging_ServerClick depends on hidCurpage holding the page number set by Page_Load or by an
' earlier click.
Imports System.Text
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.UI

Partial Class Radiology_Dashboards
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Helper used for the session check and for running client script on the page.
    ''' </summary>
    Dim _genFun As New GenFunction
    ''' <summary>
    ''' Current panel page, counting from 1. Each request gets a new page instance that starts at 1,
    ''' so the paging handler restores the real value from hidCurpage before using it.
    ''' </summary>
    Dim nDashPgCount As Integer = 1

#Region "PageLoad"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '--------------------Check Session-----------------------'
        _genFun.CheckSession()

        ' Runs on every request, postbacks included.
        _genFun.RunScript(Me, "ChanegActive();", True)
        If Not Me.IsPostBack Then
            Dim grps As DataTable
            Dim blObj As New LabResultBLL
            ' Only the first group row returned for this user and HoCode drives the panels.
            grps = blObj.GetGroupCodeForUser(CType(Session("UserCode"), String), CType(Session("HoCode"), String))

            ' With no group rows nothing is drawn, but hidCurpage is still set to 1, so paging
            ' always starts from a known page.
            If Not IsNothing(grps) AndAlso grps.Rows.Count > 0 Then
                DrawDashboard(grps.Rows.Item(0)("GRP_KEY"), "RD", nDashPgCount)
            End If
            hidCurpage.Value = CStr(nDashPgCount)
        End If
        ' The right-hand column is rebuilt on every request, postbacks included.
        DrawDashboard_Right()
    End Sub

    ''' <summary>
    ''' Next and Prev draw the next or the previous page of the user's first group's charts. The page
    ''' number is kept in hidCurpage.
    ''' </summary>
    Protected Sub btnPaging_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.ServerClick, btnPrev.ServerClick
        ' IIf returns an Object, so it goes through CInt before the addition. With hidCurpage "2",
        ' Next gives 3 and Prev gives 1.
        nDashPgCount = CInt(hidCurpage.Value) + CInt(IIf(sender Is btnNext, 1, -1))
        hidCurpage.Value = CStr(nDashPgCount)
        ' Nothing from Page_Load survives to this request, so the group is looked up again. It is
        ' the same first row used on first load.
        Dim grps As DataTable = New LabResultBLL().GetGroupCodeForUser(CType(Session("UserCode"), String), CType(Session("HoCode"), String))
        DrawDashboard(grps.Rows.Item(0)("GRP_KEY"), "RD", nDashPgCount)
    End Sub

    ''' <summary>
    ''' Renders one page of the group's panels into divDash and collects each panel's client loader
    ''' call into one script, which runs afterwards. Panels are taken six per page in settings-table
    ''' order. Page 1 covers rows 0 to 5, and every later page starts at row 6 and runs to the last
    ''' row.
    ''' </summary>
    Private Sub DrawDashboard(ByVal GrpCode As Object, ByVal ModuleName As String, ByVal nDashpgCount As Integer)

        Dim tbl As DataTable
        Dim _sb As New Text.StringBuilder
        Dim strstartscript As String = ""

        Dim blObj As New LabResultBLL
        tbl = blObj.GetDashboardSettings(CType(GrpCode, String), ModuleName)

        ' Panels per page. It is also the row count above which the paging button block is shown.
        Dim nColCount As Integer = 6
        Dim nStart As Integer = 0
        Dim nEnd As Integer = 0
        Dim r As Integer
        If Not IsNothing(tbl) AndAlso tbl.Rows.Count > 0 Then
            r = (tbl.Rows.Count)
            If r > nColCount Then
                divButtons.Style.Remove("display")
            Else
                divButtons.Style.Add("display", "none")
            End If
            ' Prev is offered only after page 1.
            If nDashpgCount > 1 Then
                btnPrev.Visible = True
            Else
                btnPrev.Visible = False
            End If
            ' Page 1 ends at six rows, later pages at the last row, and the end is then clamped to
            ' the row count. With r = 10, page 1 gives nEnd 6 and page 2 gives 10. With r = 4,
            ' page 1 gives 6, clamped to 4.
            nEnd = CType(IIf(nDashpgCount = 1, nColCount, r), Integer)
            If r < nEnd Then
                nEnd = r
            End If
            ' nStart is still 0 at this point, so every page after the first starts at 0 + 6 = 6.
            ' With r = 10, page 2 draws rows 6 to 9.
            nStart = CType(IIf(nDashpgCount = 1, 0, nStart + nColCount), Integer)
            ' Next is hidden once this page reaches the last row. With r = 4 it is hidden on page
            ' 1. With r = 10 it shows on page 1 and is hidden on page 2.
            If nEnd = r Then
                btnNext.Visible = False
            Else
                btnNext.Visible = True
            End If
            Do Until nStart >= nEnd

                ' Each panel's outer div takes DB_CODE as its id. Settings values go into the
                ' markup as stored.
                _sb.AppendLine("<div  class='LGBorder LGShadow LabDashBoard' id='" & tbl.Rows(nStart)("DB_CODE") & "'>")


                ' Header pickers get ids "cmbc" or "cmb" plus DBC_UNIQUEID, which ties them to the
                ' panel's "div" container. Weekly is preselected in all three header variants.
                Select Case tbl.Rows(nStart)("DBC_UNIQUEID")

                    Case "MachinewiseChart", "TopRadiologists"
                        _sb.AppendLine("<h1 title='" & tbl.Rows(nStart)("DBC_DASHBOARDNOTE") & "'>" & tbl.Rows(nStart)("DBC_DISPLAYNAME") & "<select class='Costpicker' id='cmbc" & _
                                       tbl.Rows(nStart)("DBC_UNIQUEID") & "'><option value='Count'>Count wise</option><option value='Cost'>Cost wise</option></select> <select class='Timepicker' id='cmb" & tbl.Rows(nStart)("DBC_UNIQUEID") & "'><option value='D'>Daily</option><option value='W' selected='selected'>Weekly</option><option value='M'>Monthly</option></select></h1>")

                    ' Same as the two charts above, but the time picker has no Daily option.
                    Case "TopOrdertest"
                        _sb.AppendLine("<h1 title='" & tbl.Rows(nStart)("DBC_DASHBOARDNOTE") & "'>" & tbl.Rows(nStart)("DBC_DISPLAYNAME") & "<select class='Costpicker' id='cmbc" & _
                                       tbl.Rows(nStart)("DBC_UNIQUEID") & "'><option value='Count'>Count wise</option><option value='Cost'>Cost wise</option></select> <select class='Timepicker' id='cmb" & _
                                                      tbl.Rows(nStart)("DBC_UNIQUEID") & "'><option value='W' selected='selected'>Weekly</option><option value='M'>Monthly</option></select></h1>")
                    Case Else
                        _sb.AppendLine("<h1 title='" & tbl.Rows(nStart)("DBC_DASHBOARDNOTE") & "'>" & tbl.Rows(nStart)("DBC_DISPLAYNAME") & "<select class='Timepicker' id='cmb" & tbl.Rows(nStart)("DBC_UNIQUEID") & _
                                       "'><option value='D'>Daily</option><option value='W' selected='selected'>Weekly</option><option value='M'>Monthly</option></select></h1>")
                End Select


                ' Empty chart container for the client to fill. Dimension and graph type travel as
                ' data attributes.
                _sb.AppendLine(" <div class='DashBoardDiv' id='div" & tbl.Rows(nStart)("DBC_UNIQUEID") & "' data-dim='" & tbl.Rows(nStart)("GRAPHDIMENSION") & "' data-type='" & _
                               tbl.Rows(nStart)("GRAPHTYPE") & "'>")

                _sb.AppendLine("</div>")
                _sb.AppendLine("</div>")

                ' Only these four unique ids queue a loader call. Any other panel is drawn with an
                ' empty container and queues nothing. Calls are concatenated in panel order.
                Select Case tbl.Rows(nStart)("DBC_UNIQUEID")
                    Case "MachinewiseChart"
                        strstartscript &= "LoadMachinewiseChart();"
                    Case "CatwiseTest"
                        strstartscript &= "LoadCatwiseTest();"
                    Case "TopRadiologists"
                        strstartscript &= "LoadTopRadiologists();"
                    Case "TopOrdertest"
                        strstartscript &= "LoadTopOrders();"

                End Select


                nStart = nStart + 1
            Loop

        End If

        ' Replaces the whole panel area, leaving it empty when the group has no settings rows.
        Me.divDash.InnerHtml = _sb.ToString

        ' The script string is empty when none of the drawn panels has a known loader.
        _genFun.RunScript(Me, strstartscript, True)
    End Sub

    ''' <summary>
    ''' Page method returning chart XML of tests per machine for the session's HoCode. Type and
    ''' CostCnt go straight to the query. The result is an empty string when the query returns no
    ''' rows.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function MachineWiseTestDashboard(ByVal Type As String, ByVal CostCnt As String) As String
        Dim tbl As New DataTable
        Dim _sb As New Text.StringBuilder


        Dim blObj As New RadiologyBLL
        tbl = blObj.GetMachineWiseTestDashboard(CType(HttpContext.Current.Session("HoCode"), String), Type, CostCnt)


        If Not IsNothing(tbl) AndAlso tbl.Rows.Count > 0 Then



            ' Cost mode adds the Rs. prefix and a thousand-separator position. The same TESTCNT
            ' column is charted in both modes; only labels and formatting change here.
            Select Case CostCnt

                Case "Cost"
                    _sb.Append("<graph xAxisName='Machines' yAxisName='Cost' numberPrefix='Rs.' thousandSeparatorPosition='4' pieSliceDepth='30' formatNumber='1' formatNumberScale='1'  sFormatNumber='1'  sFormatNumberScale='1' >")
                Case "Count"
                    _sb.Append("<graph xAxisName='Machines' yAxisName='Count' pieSliceDepth='30' formatNumber='1' formatNumberScale='1'  sFormatNumber='1'  sFormatNumberScale='1' >")
            End Select

            Dim drow As DataRow
            ' One point per row. Machine alias and name are XML-escaped and the value is written
            ' as trimmed text.
            For Each drow In tbl.Rows


                ' Values are written into single-quoted XML attributes as stored, trimmed, with the
                ' names escaped.
                _sb.Append("<set name='" & SecurityElement.Escape(drow("EQALIAS").ToString.Trim) & "'  value='" & drow("TESTCNT").ToString.Trim & "' toolText='" & SecurityElement.Escape(drow("EQ_NAME").ToString.Trim) & "' showName='0' />")
            Next
            _sb.Append("</graph>")

        End If




        Return _sb.ToString

    End Function
    ''' <summary>
    ''' Page method returning chart XML of tests per category. There is no cost mode. EQALIAS labels
    ''' each point, EQ_TYPE gives its tooltip, and no rows yield an empty string.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function CategoryWiseTestDashboard(ByVal Type As String) As String
        Dim tbl As New DataTable
        Dim _sb As New Text.StringBuilder

        Dim blObj As New RadiologyBLL
        tbl = blObj.GetCategoryWiseTestDashboard(CType(HttpContext.Current.Session("HoCode"), String), Type)


        If Not IsNothing(tbl) AndAlso tbl.Rows.Count > 0 Then



            _sb.Append("<graph xAxisName='Category' yAxisName='Count' pieSliceDepth='30'>")
            Dim drow As DataRow
            For Each drow In tbl.Rows


                _sb.Append("<set name='" & SecurityElement.Escape(drow("EQALIAS").ToString.Trim) & "'  value='" & drow("TESTCNT").ToString.Trim & "' toolText='" & SecurityElement.Escape(drow("EQ_TYPE").ToString.Trim) & "' showName='0' />")
            Next
            _sb.Append("</graph>")

        End If




        Return _sb.ToString

    End Function
    ''' <summary>
    ''' Page method returning chart XML per radiologist, with the same cost/count handling as the
    ''' machine chart. DOC_NAME serves as both label and tooltip, and no rows yield an empty string.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function Top5RadiologistsDashboard(ByVal Type As String, ByVal CostCnt As String) As String
        Dim tbl As New DataTable
        Dim _sb As New Text.StringBuilder

        Dim blObj As New RadiologyBLL
        tbl = blObj.GetTopRadiologistsDashboard(CType(HttpContext.Current.Session("HoCode"), String), Type, CostCnt)


        If Not IsNothing(tbl) AndAlso tbl.Rows.Count > 0 Then

            Select Case (CostCnt)
                Case "Cost"
                    _sb.Append("<graph xAxisName='Radiologist' yAxisName='Cost' numberPrefix='Rs.' thousandSeparatorPosition='4' pieSliceDepth='30' formatNumber='1' formatNumberScale='1'  sFormatNumber='1'  sFormatNumberScale='1' >")
                Case "Count"
                    _sb.Append("<graph xAxisName='Radiologist' yAxisName='Count' pieSliceDepth='30' formatNumber='1' formatNumberScale='1'  sFormatNumber='1'  sFormatNumberScale='1' >")
            End Select

            Dim drow As DataRow
            For Each drow In tbl.Rows


                _sb.Append("<set name='" & SecurityElement.Escape(drow("DOC_NAME").ToString.Trim) & "'  value='" & drow("TESTCNT").ToString.Trim & "' toolText='" & SecurityElement.Escape(drow("DOC_NAME").ToString.Trim) & "' showName='0' />")
            Next
            _sb.Append("</graph>")

        End If

        Return _sb.ToString

    End Function

    ''' <summary>
    ''' Multi-series chart. GetTimeForData supplies one category per period, GetTopProcedures
    ''' supplies one dataset per procedure, and each dataset holds one point per period. Unlike the
    ''' other page methods, it always returns at least the graph element, which stays empty when
    ''' there are no periods.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Shared Function Top5OrdersDashBoard(ByVal Type As String, ByVal CostCnt As String) As String
        Dim tbl As New DataTable
        Dim tblrange As DataTable
        Dim _sb As New Text.StringBuilder
        Dim _fun As New GenFunction
        Dim blobj As New RadiologyBLL
        tblrange = blobj.GetTimeForData(Type)

        ' The axis reads Count even when CostCnt is "Cost", because CostCnt only reaches
        ' GetProcedureCount.
        _sb.Append("<graph xAxisName='Date' yAxisName='Count' pieSliceDepth='30' >")

        If Not IsNothing(tblrange) AndAlso tblrange.Rows.Count > 0 Then


            _sb.Append("<categories>")

            Dim row As DataRow
            For Each row In tblrange.Rows
                _sb.Append("<category name='" & row("DispDate").ToString() & "' />")
            Next

            _sb.Append("</categories>")
            ' A DateTime set to Nothing is DateTime.MinValue, and that is the date
            ' GetTopProcedures receives.
            Dim _date As DateTime = Nothing
            Dim _dtnew As DataTable
            _dtnew = New RadiologyBLL().GetTopProcedures(CType(HttpContext.Current.Session("HoCode"), String), _date, Type)

            Dim proname As DataRow

            ' Every procedure triggers one GetProcedureCount call per period. For example, 5
            ' procedures over 4 periods means 20 calls, plus the two setup queries.
            For Each proname In _dtnew.Rows

                _sb.Append("<dataset seriesName='" & SecurityElement.Escape(proname("EQALIAS").ToString.Trim) & "' toolText='" & SecurityElement.Escape(proname("PRONAME").ToString.Trim) & "'>")

                Dim weekRow As DataRow
                ' Walks the same tblrange rows in the same order as the categories, so the nth
                ' point lines up with the nth category.
                For Each weekRow In tblrange.Rows
                    ' WEEKSTARTDATE is formatted as dd/MM/yyyy and passed with _date to
                    ' ConvertToDate using the same pattern. _date is then the date sent to
                    ' GetProcedureCount for this period.
                    _fun.ConvertToDate(_fun.GetDateString(CType(weekRow("WEEKSTARTDATE"), Date), "dd/MM/yyyy"), _date, "dd/MM/yyyy")
                    tbl = New RadiologyBLL().GetProcedureCount(HttpContext.Current.Session("HoCode"), _date, Type, proname("PD_CODE").ToString.Trim, CostCnt)

                    ' An empty result writes an explicit 0 so the series stays aligned. A Nothing
                    ' result writes no point for that period.
                    If Not IsNothing(tbl) Then
                        If tbl.Rows.Count > 0 Then
                            _sb.Append("<set value='" & tbl.Rows(0)("CNT").ToString.Trim & "' toolText='" & SecurityElement.Escape(proname("PRONAME").ToString.Trim) & "' />")

                        Else
                            _sb.Append("<set value='0' toolText='" & SecurityElement.Escape(proname("PRONAME").ToString.Trim) & "' />")
                        End If
                    End If

                Next
                _sb.Append("</dataset>")
            Next

        End If

        _sb.Append("</graph>")

        Return (_sb.ToString())

    End Function

    ''' <summary>
    ''' Builds one summary card per row of GetDataForRightDashboard for the session's HoCode. It
    ''' then appends the machine-type cards and writes the whole result into divRightInner.
    ''' </summary>
    Private Sub DrawDashboard_Right()
        Dim tbl As DataTable
        Dim _sb As New Text.StringBuilder
        Dim blObj As New RadiologyBLL
        tbl = blObj.GetDataForRightDashboard(CType(Session("HoCode"), String))
        If Not IsNothing(tbl) AndAlso tbl.Rows.Count > 0 Then
            Dim dr As DataRow
            For Each dr In tbl.Rows
                _sb.Append("<div id='divOrders' class='OrderDiv'>")
                _sb.Append("<div class='spnHeader'>")
                _sb.Append(dr("WEEKNAME").ToString.Trim)
                _sb.Append("</div>")

                _sb.Append("<table style='width:100%'>")
                _sb.Append("<tr>")
                _sb.Append("<td>")
                ' The left cell shows this week's TCNT. The right cell spans all three rows and
                ' holds the TODAYS label above TOCNT.
                _sb.Append("<div class='ThisWeekCount'>" & dr("TCNT").ToString.Trim & "</div>")
                _sb.Append("<div class='Thistextclass'>This Week</div>")
                _sb.Append("</td>")

                _sb.Append("<td rowspan='3' valign='top' style='text-align: right;'>")
                _sb.Append("<div class='spnHeader' style='position:relative;top:-20px;'>")
                _sb.Append(dr("TODAYS").ToString.Trim)
                _sb.Append("</div>")
                _sb.Append(" <div class='ThisWeekCount' style='border: 1px solid rgb(228, 231, 203);padding: 8px;text-align: center;background-color: rgb(156, 150, 145);width: 38%;border-radius: 8px;margin-left: 50%;margin-top: -10px;color: white;'>" & dr("TOCNT").ToString.Trim & "</div>")

                _sb.Append("</td>")
                _sb.Append("</tr>")
                _sb.Append("<tr>")
                _sb.Append("<td>")
                ' Last week's count sits in the second row, under this week's.
                _sb.Append("<div class='LastWeekCount'>" & dr("LCNT").ToString.Trim & "</div>")
                _sb.Append("<span class='Lasttextclass'>Last week</span>")
                _sb.Append("</td>")

                _sb.Append("</tr>")
                _sb.Append("<tr>")
                _sb.Append("<td>")
                ' SIGNVALUE picks the style for the change percentage. Any value other than NEG or
                ' POS leaves out the figure and shows only the label.
                Select Case dr("SIGNVALUE")
                    Case "NEG"
                        _sb.Append("<div class='changeCountNeg'>" & dr("ACTVALUE").ToString.Trim & "%</div>")
                    Case "POS"
                        _sb.Append("<div class='changeCountPos'>" & dr("ACTVALUE").ToString.Trim & "%</div>")
                End Select

                _sb.Append("<span class='Changetextclass'>Change</span>")
                _sb.Append("</td>")

                _sb.Append("</tr>")
                _sb.Append("</table>")
                _sb.Append("</div>")

            Next




        End If

        ' Machine-type cards follow the summary cards in the same builder.
        _sb = DrawTypesDashBoardInRight(_sb)

        Me.divRightInner.InnerHtml = _sb.ToString

    End Sub

    ''' <summary>
    ''' Appends one card per machine type returned for "R" to the given builder and returns that
    ''' same builder.
    ''' </summary>
    Private Function DrawTypesDashBoardInRight(ByVal _sb As Text.StringBuilder) As Text.StringBuilder
        Dim tbl As DataTable
        Dim tblend As DataTable
        tbl = New RadiologyBLL().GetMachineTypes("R")


        For Each dr As DataRow In tbl.Rows
            _sb.Append("<div id='divOrders' class='OrderDiv'>")
            _sb.Append("<div class='spnHeader'>")
            _sb.Append(dr("EQ_TYPE").ToString.Trim)
            _sb.Append("</div>")
            ' One query per machine type, scoped to the session's HoCode. Only the first row of
            ' its result is used.
            tblend = New RadiologyBLL().GetDataForMachineType((dr("EQ_TYPE_CODE").ToString), Session("HoCode").ToString)
            If Not IsNothing(tblend) Then
                _sb.Append("<table style='width:100%'>")
                _sb.Append("<tr>")
                _sb.Append("<td>")
                _sb.Append("<div class='ThisWeekCount'>" & tblend.Rows(0)("TCNT").ToString.Trim & "</div>")
                _sb.Append("<div class='Thistextclass'>This Week</div>")
                _sb.Append("</td>")

                _sb.Append("<td rowspan='3' valign='top' style='text-align: right;'>")
                _sb.Append("<div class='spnHeader' style='position:relative;top:-20px;'>")
                ' ORDNAME fills the right-hand header where the summary cards show TODAYS.
                _sb.Append(tblend.Rows(0)("ORDNAME").ToString.Trim)
                _sb.Append("</div>")
                _sb.Append(" <div class='ThisWeekCount' style='border: 1px solid rgb(228, 231, 203);padding: 8px;text-align: center;background-color: rgb(156, 150, 145);width: 38%;border-radius: 8px;margin-left: 50%;margin-top: -10px;color: white;'>" & tblend.Rows(0)("TOCNT").ToString.Trim & "</div>")

                _sb.Append("</td>")
                _sb.Append("</tr>")
                _sb.Append("<tr>")
                _sb.Append("<td>")
                _sb.Append("<div class='LastWeekCount'>" & tblend.Rows(0)("LCNT").ToString.Trim & "</div>")
                _sb.Append("<span class='Lasttextclass'>Last week</span>")
                _sb.Append("</td>")

                _sb.Append("</tr>")
                _sb.Append("<tr>")
                _sb.Append("<td>")
                ' Same sign rule as the summary cards: only NEG or POS shows the percentage.
                Select Case tblend.Rows(0)("SIGNVALUE")
                    Case "NEG"
                        _sb.Append("<div class='changeCountNeg'>" & tblend.Rows(0)("ACTVALUE").ToString.Trim & "%</div>")
                    Case "POS"
                        _sb.Append("<div class='changeCountPos'>" & tblend.Rows(0)("ACTVALUE").ToString.Trim & "%</div>")
                End Select

                _sb.Append("<span class='Changetextclass'>Change</span>")

            End If
            _sb.Append("</td>")
            _sb.Append("</tr>")
            _sb.Append("</table>")
            _sb.Append("</div>")

        Next
        Return _sb
    End Function
#End Region

#Region "Methods"

#End Region

End Class

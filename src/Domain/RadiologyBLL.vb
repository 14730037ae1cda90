Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Figures of the radiology orders (RADORDER) for the dashboard. Type is D (today), W (this week,
    ''' from Monday) or M (this calendar month); costCnt "Cost" sums ORD_COST, anything else counts.
    ''' </summary>
    Public Class RadiologyBLL

        Private Const Unit As String = "(CASE @type WHEN 'D' THEN 'day' WHEN 'W' THEN 'week' WHEN 'M' THEN 'month' END)"
        Private Const PeriodStart As String = "date_trunc(" & Unit & ", current_date::timestamp)"
        Private Const InPeriod As String = "o.ORD_DATE >= " & PeriodStart & " AND o.ORD_DATE < " & PeriodStart & " + ('1 ' || " & Unit & ")::interval"
        Private Const CountOrCost As String = "CASE WHEN @costCnt = 'Cost' THEN sum(o.ORD_COST) ELSE count(*) END"
        Private Const Week As String = "date_trunc('week', current_date::timestamp)"
        Private Const Change As String = "round(abs(f.TCNT - f.LCNT) * 100.0 / nullif(f.LCNT, 0)) AS ACTVALUE, " &
            "CASE WHEN f.LCNT = 0 THEN '' WHEN f.TCNT >= f.LCNT THEN 'POS' ELSE 'NEG' END AS SIGNVALUE"

        ''' <summary>
        ''' This week's, last week's and today's sum of value over the orders o (1 counts them).
        ''' </summary>
        Private Function Figures(ByVal value As String) As String
            Return "coalesce(sum(" & value & ") FILTER (WHERE o.ORD_DATE >= " & Week & " AND o.ORD_DATE < " & Week & " + interval '1 week'), 0) AS TCNT, " &
                   "coalesce(sum(" & value & ") FILTER (WHERE o.ORD_DATE >= " & Week & " - interval '1 week' AND o.ORD_DATE < " & Week & "), 0) AS LCNT, " &
                   "coalesce(sum(" & value & ") FILTER (WHERE o.ORD_DATE = current_date), 0) AS TOCNT"
        End Function

        Public Function GetMachineWiseTestDashboard(ByVal hoCode As String, ByVal type As String, ByVal costCnt As String) As DataTable
            Return Db.GetTable("SELECT e.EQALIAS, e.EQ_NAME, " & CountOrCost & " AS TESTCNT FROM RADORDER o JOIN EQUIPMENT e ON e.EQ_CODE = o.EQ_CODE " &
                               "WHERE o.HOCODE = @ho AND " & InPeriod & " GROUP BY e.EQ_CODE, e.EQALIAS, e.EQ_NAME ORDER BY e.EQ_NAME",
                               "ho", hoCode, "type", type, "costCnt", costCnt)
        End Function

        Public Function GetCategoryWiseTestDashboard(ByVal hoCode As String, ByVal type As String) As DataTable
            Return Db.GetTable("SELECT t.EQ_TYPEALIAS AS EQALIAS, t.EQ_TYPE, count(*) AS TESTCNT FROM RADORDER o " &
                               "JOIN EQUIPMENT e ON e.EQ_CODE = o.EQ_CODE JOIN EQUIPMENTTYPE t ON t.EQ_TYPE_CODE = e.EQ_TYPE_CODE " &
                               "WHERE o.HOCODE = @ho AND t.EQ_DEPT = 'R' AND " & InPeriod &
                               " GROUP BY t.EQ_TYPE_CODE, t.EQ_TYPEALIAS, t.EQ_TYPE ORDER BY t.EQ_TYPE",
                               "ho", hoCode, "type", type)
        End Function

        Public Function GetTopRadiologistsDashboard(ByVal hoCode As String, ByVal type As String, ByVal costCnt As String) As DataTable
            Return Db.GetTable("SELECT d.DOC_NAME, " & CountOrCost & " AS TESTCNT FROM RADORDER o JOIN DOCTOR d ON d.DOC_CODE = o.DOC_CODE " &
                               "WHERE o.HOCODE = @ho AND " & InPeriod & " GROUP BY d.DOC_CODE, d.DOC_NAME ORDER BY 2 DESC, d.DOC_NAME LIMIT 5",
                               "ho", hoCode, "type", type, "costCnt", costCnt)
        End Function

        ''' <summary>
        ''' The last five periods up to the current one, oldest first: WEEKSTARTDATE and its label DispDate.
        ''' </summary>
        Public Function GetTimeForData(ByVal type As String) As DataTable
            Return Db.GetTable("SELECT s.d::date AS WEEKSTARTDATE, to_char(s.d, CASE @type WHEN 'M' THEN 'Mon YYYY' ELSE 'DD/MM' END) AS DispDate " &
                               "FROM generate_series(" & PeriodStart & " - ('4 ' || " & Unit & ")::interval, " & PeriodStart & ", ('1 ' || " & Unit & ")::interval) AS s(d) ORDER BY s.d",
                               "type", type)
        End Function

        ''' <summary>
        ''' The five procedures with the most orders since the first of the five periods of GetTimeForData
        ''' and not before fromDate.
        ''' </summary>
        Public Function GetTopProcedures(ByVal hoCode As String, ByVal fromDate As Date, ByVal type As String) As DataTable
            Return Db.GetTable("SELECT p.PD_CODE, p.PRONAME, p.PD_ALIAS AS EQALIAS FROM RADORDER o JOIN PROCEDURES p ON p.PD_CODE = o.PD_CODE " &
                               "WHERE o.HOCODE = @ho AND o.ORD_DATE >= @fromDate AND o.ORD_DATE >= " & PeriodStart & " - ('4 ' || " & Unit & ")::interval " &
                               "GROUP BY p.PD_CODE, p.PRONAME, p.PD_ALIAS ORDER BY count(*) DESC, p.PRONAME LIMIT 5",
                               "ho", hoCode, "fromDate", fromDate, "type", type)
        End Function

        ''' <summary>
        ''' CNT: the count (or cost) of the procedure's orders in the day, week or month that starts on periodStart.
        ''' </summary>
        Public Function GetProcedureCount(ByVal hoCode As String, ByVal periodStart As Date, ByVal type As String, ByVal pdCode As String, ByVal costCnt As String) As DataTable
            Return Db.GetTable("SELECT CASE WHEN @costCnt = 'Cost' THEN coalesce(sum(o.ORD_COST), 0) ELSE count(*) END AS CNT FROM RADORDER o " &
                               "WHERE o.HOCODE = @ho AND o.PD_CODE = @pd AND o.ORD_DATE >= @start AND o.ORD_DATE < @start + ('1 ' || " & Unit & ")::interval",
                               "ho", hoCode, "start", periodStart, "type", type, "pd", pdCode, "costCnt", costCnt)
        End Function

        ''' <summary>
        ''' Two rows, Orders (counts) and Cost (sums): this week, last week, today and the change.
        ''' </summary>
        Public Function GetDataForRightDashboard(ByVal hoCode As String) As DataTable
            Return Db.GetTable("SELECT f.WEEKNAME, f.TCNT, f.LCNT, f.TOCNT, 'Today' AS TODAYS, " & Change & " FROM (" &
                               "SELECT 1 AS N, 'Orders' AS WEEKNAME, " & Figures("1") & " FROM RADORDER o WHERE o.HOCODE = @ho UNION ALL " &
                               "SELECT 2, 'Cost', " & Figures("o.ORD_COST") & " FROM RADORDER o WHERE o.HOCODE = @ho) f ORDER BY f.N",
                               "ho", hoCode)
        End Function

        Public Function GetMachineTypes(ByVal dept As String) As DataTable
            Return Db.GetTable("SELECT EQ_TYPE_CODE, EQ_TYPE FROM EQUIPMENTTYPE WHERE EQ_DEPT = @dept ORDER BY EQ_TYPE", "dept", dept)
        End Function

        ''' <summary>
        ''' One row: the figures of the orders on the type's machines at the hospital.
        ''' </summary>
        Public Function GetDataForMachineType(ByVal typeCode As String, ByVal hoCode As String) As DataTable
            Return Db.GetTable("SELECT f.TCNT, f.LCNT, f.TOCNT, 'Today' AS ORDNAME, " & Change & " FROM (SELECT " & Figures("1") &
                               " FROM RADORDER o JOIN EQUIPMENT e ON e.EQ_CODE = o.EQ_CODE WHERE e.EQ_TYPE_CODE = @typeCode AND o.HOCODE = @ho) f",
                               "typeCode", typeCode, "ho", hoCode)
        End Function

    End Class

End Namespace

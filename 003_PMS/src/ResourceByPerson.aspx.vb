Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports DS.Solution.Common
Imports SmarTeam.Std.SystemConfiguration

Partial Public Class ResourceByPerson
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from SessionUtility in Page_Load before any drawing. DrawBarHeader and DrawBarGraph both
    ''' build and run their queries through it, so neither may be called before Page_Load has
    ''' assigned it.
    ''' </summary>
    Protected SmSession As ISmSession
    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Holds the translated report title. DrawBarHeader writes it into both the subject label and
    ''' the end of the navigation trail.
    ''' </summary>
    Private NLSString As String
    ''' <summary>
    ''' Total pixel width of all month columns: the per-month column width times the number of
    ''' months. DrawBarHeader sets it. DrawBarGraph uses it for the width of each bar cell, and the
    ''' totals rows divide it back into per-month widths.
    ''' </summary>
    Protected ScreenWidth As Integer
    ''' <summary>
    ''' Requested chart size from the query string. If either value is zero, Page_Load replaces both
    ''' with 800 by 600. Only the width feeds the column layout in DrawBarHeader.
    ''' </summary>
    Protected ImageWidth As Integer
    Protected ImageHeight As Integer

    ''' <summary>
    ''' Per-month effort totals, indexed by month offset from the first chart month: planned here,
    ''' actual in ResultMMbyMonth. DrawBarHeader allocates them, DrawBarGraph adds each task's share
    ''' into them, and DrawBarHeader then prints their sums. That order must hold, because the
    ''' totals rows read what DrawBarGraph wrote.
    ''' </summary>
    Private PlanMMbyMonth As System.Array
    Private ResultMMbyMonth As System.Array
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Reads the query parameters, runs the check against the session, fixes the date range and
    ''' renders the report through DrawBarHeader. Any exception in these steps, including a failed
    ''' check or a bad date, is reported through SmShowAlert and EndFailedPostBack instead of
    ''' escaping the page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            ' Reset before parsing, so the zero test below applies the default size when the
            ' parameters come back as zero.
            ImageWidth = 0
            ImageHeight = 0

            Dim UserID As Int16 = 0
            ' The uid parameter is converted to a 16-bit integer. Text that is not numeric, or a
            ' value outside the Int16 range, throws and lands in the Catch block.
            UserID = CType(Request.QueryString("uid"), Int16)

            ImageWidth = CInt(Request.QueryString("Width"))
            ImageHeight = CInt(Request.QueryString("Height"))

            ' Optional navigation prefix. It is HTML-encoded wherever it is written into the
            ' breadcrumb label.
            Dim nb As String = Request.QueryString("nb")

            MyNlsUtility = New NlsUtility

            Dim obj As New LC
            SmSession = SessionUtility.SmSession
            ' The returned string must equal one fixed token. Any other result stops the page with
            ' a translated message that has the returned text appended, so the caller sees the
            ' reason.
            Dim tmpress As String = obj.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If Not tmpress = "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & tmpress)
            End If

            ' Provisional breadcrumb. DrawBarHeader overwrites lblPageNav with the translated
            ' title, so this text remains only if a later step throws first.
            lblPageNav.Text = lblPageSubject.Text
            If Not nb = "" Then
                lblPageNav.Text = Server.HtmlEncode(nb) & ">" & lblPageNav.Text
            End If

            ' If either dimension is missing or zero, both are replaced. A request that supplies
            ' only a width therefore still gets 800 by 600.
            If ImageWidth = 0 Or ImageHeight = 0 Then
                ImageWidth = 800
                ImageHeight = 600
            End If

            ' On the first request only, the range defaults to five months before today through
            ' five months after today. On postbacks the values the user typed are kept.
            If Not IsPostBack Then
                txtStartDate.Value = CStr(DateAdd("m", -5, Date.Today))
                txtEndDate.Value = CStr(DateAdd("m", 5, Date.Today))
            End If

            Dim StartDateBound As Date
            Dim EndDateBound As Date

            ' Both text fields must parse as dates before anything is drawn. Either one failing
            ' raises the same exception, which the Catch below shows to the user.
            If IsDate(txtStartDate.Value) Then
                StartDateBound = CType(txtStartDate.Value, Date)
                If IsDate(txtEndDate.Value) Then
                    EndDateBound = CType(txtEndDate.Value, Date)
                    ' UserID is an Int16 here and widens to the Integer parameter of
                    ' DrawBarHeader.
                    DrawBarHeader(UserID, StartDateBound, EndDateBound, nb)
                Else
                    Throw New Exception("Date type is not correct.")
                End If
            Else
                Throw New Exception("Date type is not correct.")
            End If
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
            EndFailedPostBack(Me.Page)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the overall date span of the user's tasks, lays out a year row and a month row across
    ''' that span, has DrawBarGraph append one bar table per task, then appends planned and actual
    ''' per-month totals. The finished HTML goes to Literal2. If the query returns no rows, Literal2
    ''' is set to an empty string.
    ''' </summary>
    Protected Sub DrawBarHeader(ByVal UserID As Integer, ByVal StartDateBound As Date, ByVal EndDateBound As Date, ByVal nb As String)
        Dim sb As New System.Text.StringBuilder(3000)
        NLSString = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLRESOURCEBYPERSON", "Individual Resource Report")
        lblPageSubject.Text = NLSString
        ' Here the separator is written as the entity &gt;. This replaces the breadcrumb built in
        ' Page_Load.
        lblPageNav.Text = Server.HtmlEncode(nb) & "&gt;" & NLSString
        Dim sq As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        ' The project table name comes from the class metadata, so the join below targets the
        ' table actually registered for the Projects class.
        Dim ClassTable As Object = SmSession.MetaInfo.SmClassByName("Projects").TableName

        Dim StartDateToBound As String = Nothing
        Dim EndDateToBound As String = Nothing
        ' The bounds become a date expression in the server's own dialect. Both forms carry the
        ' date as eight digits in year-month-day order, for example a bound in year Y, month M,
        ' day D becomes YYYYMMDD.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            StartDateToBound = "convert(datetime, '" & StartDateBound.ToString("yyyyMMdd") & "', 120)"
            EndDateToBound = "convert(datetime, '" & EndDateBound.ToString("yyyyMMdd") & "', 120)"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            StartDateToBound = "to_date('" & StartDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
            EndDateToBound = "to_date('" & EndDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
        End If

        ' The inner query keeps, for each user, task id and rate group, the highest revision whose
        ' planned start falls strictly after the start bound and whose planned end falls strictly
        ' before the end bound. The outer query joins that revision back to tn_pms and to the
        ' project table. It then reduces all matching tasks to one row: earliest starts and latest
        ' ends for plan and result. The same selection is repeated row by row in DrawBarGraph, so
        ' the two must stay in step.
        Dim tempsql As String = "select min(b.CN_PLAN_START) as CN_PLAN_START, max(b.CN_PLAN_END) as CN_PLAN_END, min(b.CN_RESULT_START) as CN_RESULT_START, max(b.CN_RESULT_END) as CN_RESULT_END "
        tempsql += " from (select a.cn_reluser_id as cn_reluser_id, c." & GetRealName(SmSession, "PMS_ID") & " as " & GetRealName(SmSession, "PMS_ID") & ", a.cn_prate as cn_prate, max(c.Revision) As Revision from PMS_TASKUSER A, tn_pms c"
        tempsql += " Where(A.CN_RELUSER_ID = " & CStr(UserID) & " And A.cn_task_id = c.OBJECT_ID and c.CN_PLAN_START > " & StartDateToBound & " and c.CN_PLAN_END < " & EndDateToBound
        tempsql += ") group by a.cn_reluser_id, c." & GetRealName(SmSession, "PMS_ID") & ", a.cn_prate) a, tn_pms B, " & ClassTable & " p"
        tempsql += " Where(A." & GetRealName(SmSession, "PMS_ID") & " = b." & GetRealName(SmSession, "PMS_ID") & ") and   a.revision = b.revision and p.object_id = b.cn_project_id "

        sq.SelectStatement = tempsql
        sq.RunQueryMode = RunQueryModeEnum.QueryDatabase
        sq.Run()


        If sq.QueryResult.RecordCount > 0 Then
            Dim StartDateMin As Date
            ' Takes the earlier of planned start and actual start, but a zero value counts as
            ' absent and the other date is used. For example, a task with no actual start yet
            ' starts the chart at its planned start.
            If sq.QueryResult.ValueAsDate("CN_PLAN_START", 0) < sq.QueryResult.ValueAsDate("CN_RESULT_START", 0) Then
                If sq.QueryResult.ValueAsDate("CN_PLAN_START", 0) = 0 Then
                    StartDateMin = CDate(sq.QueryResult.Value("CN_RESULT_START", 0))
                Else
                    StartDateMin = CDate(sq.QueryResult.Value("CN_PLAN_START", 0))
                End If
            Else
                If sq.QueryResult.ValueAsDouble("CN_RESULT_START", 0) = 0 Then
                    StartDateMin = CDate(sq.QueryResult.Value("CN_PLAN_START", 0))
                Else
                    StartDateMin = CDate(sq.QueryResult.Value("CN_RESULT_START", 0))
                End If
            End If
            Dim EndDateMax As Date
            ' Mirror of the start logic: takes the later of planned end and actual end, and a zero
            ' value defers to the other date.
            If sq.QueryResult.ValueAsDate("CN_PLAN_END", 0) > sq.QueryResult.ValueAsDate("CN_RESULT_END", 0) Then
                If sq.QueryResult.ValueAsDouble("CN_PLAN_END", 0) = 0 Then
                    EndDateMax = CDate(sq.QueryResult.Value("CN_RESULT_END", 0))
                Else
                    EndDateMax = CDate(sq.QueryResult.Value("CN_PLAN_END", 0))
                End If
            Else
                If sq.QueryResult.ValueAsDouble("CN_RESULT_END", 0) = 0 Then
                    EndDateMax = CDate(sq.QueryResult.Value("CN_PLAN_END", 0))
                Else
                    EndDateMax = CDate(sq.QueryResult.Value("CN_RESULT_END", 0))
                End If
            End If

            ' DateDiff counts calendar boundaries crossed, not elapsed time. A start in November
            ' and an end in February of the next year give yeardiff 1 and MonthDiff 3, so there
            ' are four month columns.
            Dim yeardiff As Integer = CInt(DateDiff(DateInterval.Year, StartDateMin, EndDateMax))
            Dim MonthDiff As Integer = CInt(DateDiff(DateInterval.Month, StartDateMin, EndDateMax))
            ' Snaps the chart start to day 1 of its month, and sets enddatemonth to day 1 of the
            ' month after the last one. The chart therefore spans whole months.
            StartDateMin = DateAdd(DateInterval.Day, -StartDateMin.Day + 1, StartDateMin)
            Dim enddatemonth As Date = DateAdd(DateInterval.Day, -EndDateMax.Day + 1, EndDateMax)
            enddatemonth = DateAdd(DateInterval.Month, 1, enddatemonth)

            ' Leaves 600 px for the label and sum columns and shares the rest among the months,
            ' with a minimum of 30 px. Width 800 over 4 months gives 200/4 = 50 px. Over 11 months
            ' 200/11 rounds to 18, which is raised to 30, so ScreenWidth becomes 330.
            Dim width As Integer = CInt((ImageWidth - 600) / (MonthDiff + 1))
            If width < 30 Then
                width = 30
            End If
            ScreenWidth = width * (MonthDiff + 1)
            ' Pixels per day. For November through February, 30+31+31+28 = 120 days; at
            ' ScreenWidth 200 this gives about 1.667 px per day. DrawBarGraph multiplies day
            ' offsets by this value to place its bars.
            Dim Ratio As Double = ScreenWidth / DateDiff("d", StartDateMin, enddatemonth)

            ' MonthDiff + 10 slots. DrawBarGraph writes at month offsets k + j counted from the
            ' first chart month, and this size gives those offsets their room.
            PlanMMbyMonth = Array.CreateInstance(GetType(Double), MonthDiff + 10)
            ResultMMbyMonth = Array.CreateInstance(GetType(Double), MonthDiff + 10)

            sb.Append("<table cellSpacing='0' cellPadding='0' border='1' ID='Table3' bgcolor='#D5E0E6' style='FONT-SIZE:8pt;FONT-FAMILY:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'>" &
                "<tr>" &
                            "<td width='40%' rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLPROJECT", "Project") & "</td>" &
                            "<td width='60%' rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLWBS", "WBS") & "</td>")
            Dim i, j As Integer
            ' Year cells span their months. The first year covers from the start month through
            ' December (13 minus the month), or every column if the range ends in that same year.
            ' Middle years take 12. The last year takes what remains. For November to February: 13
            ' - 11 = 2 for the first year, then 4 - 0 - 2 = 2 for the second. For a range from
            ' March covering 5 months, 10 > 4, so one cell spans all 5.
            For i = 0 To yeardiff
                If i = 0 Then
                    If 13 - StartDateMin.Month > MonthDiff Then
                        j = MonthDiff
                        sb.Append("<td colspan='" & CStr(j + 1) & "'>" & CStr(StartDateMin.Year) & "</td>")
                    Else
                        j = 13 - StartDateMin.Month
                        sb.Append("<td colspan='" & CStr(j) & "'>" & CStr(StartDateMin.Year) & "</td>")
                    End If
                ElseIf i = yeardiff Then
                    sb.Append("<td colspan='" & CStr(MonthDiff + 1 - 12 * (yeardiff - 1) - j) & "'>" & CStr(EndDateMax.Year) & "</td>")
                Else
                    sb.Append("<td colspan='" & CStr(12) & "'>" & CStr(i + StartDateMin.Year) & "</td>")
                End If
            Next
            sb.Append("<td width='50' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSUM", "Sum") & "</td>")
            sb.Append("</tr>" &
                        "<tr>")
            ' Month numbers run from the start month and wrap from 12 back to 1, for example 11,
            ' 12, 1, 2.
            j = StartDateMin.Month
            For i = 0 To MonthDiff
                sb.Append("<td width='" & CStr(width) & "' nowrap>" & CStr(j) & "</td>")
                If j = 12 Then
                    j = 1
                Else
                    j = j + 1
                End If
            Next
            sb.Append("</tr></table>")

            ' Receives the month count (MonthDiff + 1), not the difference. It must run before the
            ' totals rows below, because it fills PlanMMbyMonth and ResultMMbyMonth.
            DrawBarGraph(sb, UserID, StartDateMin, MonthDiff + 1, Ratio, 0, StartDateBound, EndDateBound)
            ' Totals table. The two blank leading cells line up with the project and WBS columns
            ' above. The first row holds planned effort per month, the second actual effort, each
            ' followed by its sum.
            sb.Append("<table cellSpacing='0' cellPadding='0' border='1' ID='Table3' bgcolor='#D5E0E6' style='FONT-SIZE:8pt;FONT-FAMILY:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'>" &
                "<tr>" &
                            "<td width='40%' rowspan='2'></td>" &
                            "<td width='60%' rowspan='2'></td>")

            Dim tempValue As Double = 0
            For i = 0 To MonthDiff
                tempValue = CDbl(tempValue + PlanMMbyMonth.GetValue(i))
                ' ScreenWidth / (MonthDiff + 1) gives back the per-month width used in the header.
                ' "#0.#" shows at most one decimal, so 1.0 prints as "1" and 0.5 as "0.5".
                sb.Append("<td  width='" & CStr(CInt(ScreenWidth / (MonthDiff + 1))) & "' nowrap >" & Format(PlanMMbyMonth.GetValue(i), "#0.#") & "</td>")
            Next
            sb.Append("<td width='50' >" & Format(tempValue, "#0.#") & "</td>")

            sb.Append("</tr><tr>")
            tempValue = 0
            For i = 0 To MonthDiff
                tempValue = CDbl(tempValue + ResultMMbyMonth.GetValue(i))
                sb.Append("<td  width='" & CStr(CInt(ScreenWidth / (MonthDiff + 1))) & "'>" & Format(ResultMMbyMonth.GetValue(i), "#0.#") & "</td>")
            Next
            sb.Append("<td width='50' nowrap >" & Format(tempValue, "#0.#") & "</td>")
            sb.Append("</tr></table>")
        End If
        ' Assigned even when no rows matched, which leaves the report area empty.
        Literal2.Text = sb.ToString()

    End Sub
    ''' <summary>
    ''' Runs the task selection from DrawBarHeader again, without aggregation. For each task it
    ''' spreads the planned effort over the months of its plan dates and the actual effort over the
    ''' months of its result dates, adding each month's share into the shared arrays. It appends a
    ''' two-row table per task: a planned bar and an actual bar whose image reflects completion and
    ''' lateness. StartDate is day 1 of the first chart month, and every bar offset and month index
    ''' is measured from it.
    ''' </summary>
    Protected Sub DrawBarGraph(ByRef sb As System.Text.StringBuilder, ByVal UserID As Integer, ByVal StartDate As Date, ByVal MonthDiff As Integer, _
                            ByVal Ratio As Double, ByVal WBSLevel As Integer, ByVal StartDateBound As Date, ByVal EndDateBound As Date)

        Dim sql As ISmSimpleQuery
        sql = SmSession.ObjectStore.NewSimpleQuery
        Dim ClassTable As Object = SmSession.MetaInfo.SmClassByName("Projects").TableName

        Dim StartDateToBound As String = Nothing
        Dim EndDateToBound As String = Nothing
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            StartDateToBound = "convert(datetime, '" & StartDateBound.ToString("yyyyMMdd") & "', 120)"
            EndDateToBound = "convert(datetime, '" & EndDateBound.ToString("yyyyMMdd") & "', 120)"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            StartDateToBound = "to_date('" & StartDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
            EndDateToBound = "to_date('" & EndDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
        End If

        Dim tempsql As String
        ' Same filter and latest-revision join as the header query, but it returns each task's
        ' project name, task name, dates, progress and rate, so the rows fit inside the span the
        ' header computed.
        tempsql = "select " & "p." & GetRealName(SmSession, "PRJ_NAME") & ", b.object_id, b.CN_WBS_CODE, b." & GetRealName(SmSession, "PMS_NAME") & ", b.revision, b.CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END " & _
        ", b.cn_progress,a.cn_prate from (select a.cn_reluser_id as cn_reluser_id, c." & GetRealName(SmSession, "PMS_ID") & " as " & GetRealName(SmSession, "PMS_ID") & ", a.cn_prate as cn_prate, max(c.Revision) As Revision from PMS_TASKUSER A, tn_pms c "
        tempsql += "Where(A.CN_RELUSER_ID = " & CStr(UserID) & " And A.cn_task_id = c.OBJECT_ID and c.CN_PLAN_START > " & StartDateToBound & " and c.CN_PLAN_END < " & EndDateToBound
        tempsql += ")group by a.cn_reluser_id, c." & GetRealName(SmSession, "PMS_ID") & ", a.cn_prate) a, tn_pms B, " & ClassTable & " p"
        tempsql += " Where(A." & GetRealName(SmSession, "PMS_ID") & " = b." & GetRealName(SmSession, "PMS_ID") & ") and   a.revision = b.revision and p.object_id = b.cn_project_id"
        sql.SelectStatement = tempsql
        sql.RunQueryMode = RunQueryModeEnum.QueryDatabase
        sql.Run()

        Dim StartDateMinTemp, EndDateMaxTemp As Date
        Dim i, j, k As Integer
        Dim MonthMM As Double

        For i = 0 To sql.QueryResult.RecordCount - 1

            ' A missing plan or result date falls back to the chart start. A missing end date
            ' therefore gives a bar that starts and ends at the left edge.
            If sql.QueryResult.ValueAsString("CN_PLAN_START", i) Is Nothing Then
                StartDateMinTemp = StartDate
            Else
                StartDateMinTemp = CDate(sql.QueryResult.ValueAsString("CN_PLAN_START", i))
            End If
            If sql.QueryResult.ValueAsString("CN_PLAN_END", i) Is Nothing Then
                EndDateMaxTemp = StartDate
            Else
                EndDateMaxTemp = CDate(sql.QueryResult.ValueAsString("CN_PLAN_END", i))
            End If

            Dim StartDateMinTempZ, EndDateMaxTempZ As Date
            If sql.QueryResult.ValueAsString("CN_RESULT_START", i) Is Nothing Then
                StartDateMinTempZ = StartDate
            Else
                StartDateMinTempZ = CDate(sql.QueryResult.ValueAsString("CN_RESULT_START", i))
            End If
            If sql.QueryResult.ValueAsString("CN_RESULT_END", i) Is Nothing Then
                EndDateMaxTempZ = StartDate
            Else
                EndDateMaxTempZ = CDate(sql.QueryResult.ValueAsString("CN_RESULT_END", i))
            End If
            j = 0
            ' Month offset of the planned start from the chart start. For example, a chart
            ' starting in November and a task planned from January gives k = 2, so its first share
            ' lands in slot 2.
            k = CInt(DateDiff("m", StartDate, StartDateMinTemp))
            Dim SumMMByMonth As Double = 0
            Dim SumMMByMonthZ As Double = 0
            Dim SumProgress As Double = 0
            ' Number of month boundaries between plan start and plan end. The loop visits each
            ' calendar month the plan touches: the first month is j = 0 and the last is the upper
            ' bound.
            For j = 0 To EndDateMaxTemp.Year * 12 + EndDateMaxTemp.Month - StartDateMinTemp.Year * 12 - StartDateMinTemp.Month
                If j = 0 Then
                    ' A plan that starts and ends in the same month counts inclusive days times
                    ' rate over days in the month. Days 11 to 20 of a 30-day month at rate 50 give
                    ' 10 * 50 / 3000 ≈ 0.167.
                    If EndDateMaxTemp.Year * 12 + EndDateMaxTemp.Month = StartDateMinTemp.Year * 12 + StartDateMinTemp.Month Then
                        MonthMM = DateDiff(DateInterval.Day, StartDateMinTemp, EndDateMaxTemp) + 1
                        MonthMM = CDbl(MonthMM * sql.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(StartDateMinTemp.Year, StartDateMinTemp.Month)))
                        SumMMByMonth += MonthMM
                        PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                    Else
                        ' First month of a multi-month plan: days from the start up to day 1 of
                        ' the next month. A start on day 21 of a 30-day month gives 10 days, so
                        ' 10/30 ≈ 0.333 at rate 100.
                        MonthMM = CDbl((DateDiff(DateInterval.Day, StartDateMinTemp, DateAdd(DateInterval.Month, 1, CDate(CStr(StartDateMinTemp.Year) & "-" & CStr(StartDateMinTemp.Month) & "-1")))) * sql.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(DateAdd(DateInterval.Month, j, StartDateMinTemp).Year, DateAdd(DateInterval.Month, j, StartDateMinTemp).Month)))
                        SumMMByMonth += MonthMM
                        PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                    End If
                ElseIf j = EndDateMaxTemp.Year * 12 + EndDateMaxTemp.Month - StartDateMinTemp.Year * 12 - StartDateMinTemp.Month Then
                    ' Last month: days from day 1 through the end date inclusive. An end on day 10
                    ' of a 31-day month at rate 100 gives 10/31 ≈ 0.323.
                    MonthMM = CDbl((1 + DateDiff(DateInterval.Day, CDate(CStr(EndDateMaxTemp.Year) & "-" & CStr(EndDateMaxTemp.Month) & "-1"), EndDateMaxTemp)) * sql.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(EndDateMaxTemp.Year, EndDateMaxTemp.Month)))
                    SumMMByMonth += MonthMM
                    PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                Else
                    ' Every month between the first and last counts as a full month at the task's
                    ' rate, for example rate 50 gives 0.5.
                    MonthMM = CDbl(sql.QueryResult.Value("CN_PRATE", i) / 100)
                    SumMMByMonth += MonthMM
                    PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                End If
            Next

            Dim tempToday As Date
            Dim EndDateMaxTempZTodayMonth As Date
            EndDateMaxTempZTodayMonth = (Date.Today)
            tempToday = Date.Today
            If Date.Compare(tempToday, StartDateMinTemp) > 0 Then
                tempToday = StartDateMinTemp
            End If
            If Date.Compare(EndDateMaxTempZTodayMonth, EndDateMaxTemp) > 0 Then
                EndDateMaxTempZTodayMonth = EndDateMaxTemp
            End If
            For j = 0 To EndDateMaxTempZTodayMonth.Year * 12 + EndDateMaxTempZTodayMonth.Month - tempToday.Year * 12 - tempToday.Month
                If j = 0 Then
                    If EndDateMaxTempZTodayMonth.Year * 12 + EndDateMaxTempZTodayMonth.Month = tempToday.Year * 12 + tempToday.Month Then
                        MonthMM = DateDiff(DateInterval.Day, tempToday, EndDateMaxTempZTodayMonth) + 1
                        MonthMM = CDbl(MonthMM * sql.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(tempToday.Year, tempToday.Month)))
                        SumMMByMonthZ += MonthMM
                    Else
                        MonthMM = CDbl((1 + DateDiff(DateInterval.Day, tempToday, DateAdd(DateInterval.Month, 1, CDate(CStr(tempToday.Year) & "-" & CStr(tempToday.Month) & "-1")))) * sql.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(DateAdd(DateInterval.Month, j, tempToday).Year, DateAdd(DateInterval.Month, j, tempToday).Month)))
                        SumMMByMonthZ += MonthMM
                    End If
                ElseIf j = EndDateMaxTempZTodayMonth.Year * 12 + EndDateMaxTempZTodayMonth.Month - tempToday.Year * 12 - tempToday.Month Then
                    MonthMM = CDbl((1 + DateDiff(DateInterval.Day, CDate(CStr(EndDateMaxTempZTodayMonth.Year) & "-" & CStr(EndDateMaxTempZTodayMonth.Month) & "-1"), EndDateMaxTempZTodayMonth)) * sql.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(EndDateMaxTempZTodayMonth.Year, EndDateMaxTempZTodayMonth.Month)))
                    SumMMByMonthZ += MonthMM
                Else
                    MonthMM = CDbl(sql.QueryResult.Value("CN_PRATE", i) / 100)
                    SumMMByMonthZ += MonthMM
                End If
            Next

            ' Month offset of the actual start, so the actual shares line up with the same month
            ' columns as the planned ones.
            k = CInt(DateDiff("m", StartDate, StartDateMinTempZ))
            ' Same month splitting as the plan, but weighted by rate times progress over 10000. A
            ' full month at rate 50 and progress 40 gives 50 * 40 / 10000 = 0.2.
            For j = 0 To EndDateMaxTempZ.Year * 12 + EndDateMaxTempZ.Month - StartDateMinTempZ.Year * 12 - StartDateMinTempZ.Month
                If j = 0 Then
                    If EndDateMaxTempZ.Year * 12 + EndDateMaxTempZ.Month = StartDateMinTempZ.Year * 12 + StartDateMinTempZ.Month Then
                        MonthMM = DateDiff(DateInterval.Day, StartDateMinTempZ, EndDateMaxTempZ) + 1
                        MonthMM = CDbl(MonthMM * sql.QueryResult.Value("CN_PRATE", i) * sql.QueryResult.Value("CN_PROGRESS", i) / (10000 * DateTime.DaysInMonth(EndDateMaxTempZ.Year, EndDateMaxTempZ.Month)))
                        SumProgress += MonthMM
                        ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                    Else
                        MonthMM = CDbl((DateDiff(DateInterval.Day, StartDateMinTempZ, DateAdd(DateInterval.Month, 1, CDate(CStr(StartDateMinTempZ.Year) & "-" & CStr(StartDateMinTempZ.Month) & "-1")))) * sql.QueryResult.Value("CN_PRATE", i) * sql.QueryResult.Value("CN_PROGRESS", i) / (10000 * DateTime.DaysInMonth(DateAdd(DateInterval.Month, j, StartDateMinTempZ).Year, DateAdd(DateInterval.Month, j, StartDateMinTempZ).Month)))
                        SumProgress += MonthMM
                        ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                    End If
                ElseIf j = EndDateMaxTempZ.Year * 12 + EndDateMaxTempZ.Month - StartDateMinTempZ.Year * 12 - StartDateMinTempZ.Month Then
                    MonthMM = CDbl((1 + DateDiff(DateInterval.Day, CDate(CStr(EndDateMaxTempZ.Year) & "-" & CStr(EndDateMaxTempZ.Month) & "-1"), EndDateMaxTempZ)) * sql.QueryResult.Value("CN_PRATE", i) * sql.QueryResult.Value("CN_PROGRESS", i) / (10000 * DateTime.DaysInMonth(EndDateMaxTempZ.Year, EndDateMaxTempZ.Month)))
                    SumProgress += MonthMM
                    ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                Else
                    MonthMM = CDbl(sql.QueryResult.Value("CN_PRATE", i) * sql.QueryResult.Value("CN_PROGRESS", i) / 10000)
                    SumProgress += MonthMM
                    ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(k + j) + MonthMM, k + j)
                End If
            Next
            ' One table per task. The first row holds the HTML-encoded project and task names and
            ' the planned bar. A white spacer as wide as the days from the chart start to the
            ' planned start, times Ratio, comes first. The planned image covers the planned span.
            ' At 1.667 px per day, a start 30 days in gives a 50 px spacer.
            sb.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'><tr>")
            sb.Append("<td width='40%' rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & Server.HtmlEncode(sql.QueryResult.ValueAsString(GetRealName(SmSession, "PRJ_NAME"), i)) & "</td>")
            sb.Append("<td width='60%' rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & Server.HtmlEncode(sql.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i)) & "</td>")
            sb.Append("<td width='" & CStr(ScreenWidth) & "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" &
                        "<IMG height='8' src='/images/spacer_white.gif' width='" & CStr(DateDiff("d", StartDate, StartDateMinTemp) * Ratio) & "' border='0'>")
            sb.Append("<IMG height='8' src='./images/planned.gif' width='" & CStr(DateDiff("d", StartDate, EndDateMaxTemp) * Ratio - DateDiff("d", StartDate, StartDateMinTemp) * Ratio) & "' border='0'>")
            sb.Append("</td>")
            ' Sum cell: the planned total in "#0.#", a carriage return, then the actual total in
            ' fixed-point "f", which pads to the culture's default decimals, for example 0.2
            ' becomes "0.20".
            sb.Append("<td width='50' nowrap rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & Format(SumMMByMonth, "#0.#") & Chr(13) & Format(SumProgress, "f") & "</td>")
            sb.Append("</tr>")

            sb.Append("<tr>")
            ' Second row: the actual bar, offset from the chart start by the actual start date.
            sb.Append("<td nowrap vAlign='top' style='BORDER-TOP:medium none;'><IMG height='8' src='/images/spacer_white.gif' width='" & CStr(DateDiff("d", StartDate, StartDateMinTempZ) * Ratio) & "' border='0'>")

            ' At exactly 100 percent progress, the image is chosen by comparing the actual end
            ' with the planned end: later uses the delayed image, equal uses the on-time image and
            ' earlier uses the early image. Date.Compare also compares time of day, so equal means
            ' the same instant.
            If CDbl(sql.QueryResult.ValueAsString("CN_PROGRESS", i)) = 100 Then
                If Date.Compare(EndDateMaxTempZ, EndDateMaxTemp) > 0 Then
                    sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & CStr(DateDiff("d", StartDate, EndDateMaxTempZ) * Ratio - DateDiff("d", StartDate, StartDateMinTempZ) * Ratio) & "' border='0'>")
                Else
                    If Date.Compare(EndDateMaxTempZ, EndDateMaxTemp) = 0 Then
                        sb.Append("<IMG height='8' src='./images/finishedontime.gif' width='" & CStr(DateDiff("d", StartDate, EndDateMaxTempZ) * Ratio - DateDiff("d", StartDate, StartDateMinTempZ) * Ratio) & "' border='0'>")
                    Else
                        sb.Append("<IMG height='8' src='./images/earlyfinished.gif' width='" & CStr(DateDiff("d", StartDate, EndDateMaxTempZ) * Ratio - DateDiff("d", StartDate, StartDateMinTempZ) * Ratio) & "' border='0'>")
                    End If
                End If
            Else
                ' Unfinished tasks whose actual end is already past, or later than the planned
                ' end, get a split bar. The progress share uses one image and the rest another. A
                ' 100 px bar at 30 percent gives 30 and 70 px. Negative progress is treated as 0.
                If Date.Compare(EndDateMaxTempZ, Date.Today) < 0 Or Date.Compare(EndDateMaxTempZ, EndDateMaxTemp) > 0 Then
                    Dim Progress As Integer
                    If sql.QueryResult.ValueAsInteger("CN_PROGRESS", i) < 0 Then
                        Progress = 0
                    Else
                        Progress = sql.QueryResult.ValueAsInteger("CN_PROGRESS", i)
                    End If
                    Dim length As Integer
                    length = CInt(DateDiff("d", StartDate, EndDateMaxTempZ) * Ratio - DateDiff("d", StartDate, StartDateMinTempZ) * Ratio)
                    sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & CStr((length * Progress) / 100) & "' border='0'>")
                    sb.Append("<IMG height='8' src='./images/delayed2.gif' width='" & CStr(length - ((length * Progress) / 100)) & "' border='0'>")
                Else
                    ' Unfinished tasks still within both today and the plan get a single
                    ' in-progress bar across the actual span.
                    sb.Append("<IMG height='8' src='./images/inprogress.gif' width='" & CStr(DateDiff("d", StartDate, EndDateMaxTempZ) * Ratio - DateDiff("d", StartDate, StartDateMinTempZ) * Ratio) & "' border='0'>")
                End If
            End If
            sb.Append("</td>")

            sb.Append("</tr>")
            sb.Append("</Table>")
        Next

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' The handler is empty. The click still posts back, and Page_Load then redraws the report with
    ''' the dates now in txtStartDate and txtEndDate.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click

    End Sub
End Class

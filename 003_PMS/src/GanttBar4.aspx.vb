Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports DS.Solution.Common.Utility
Imports DS.Solution.Common
Imports SmarTeam.Std.Foundation

Partial Class GanttBar4
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session assigned near the start of Page_Load and read again by DrawBarGraph for its SQL,
    ''' queries and object lookups, so DrawBarGraph depends on Page_Load having set it first.
    ''' </summary>
    Protected SmSession As ISmSession
    Dim MyNlsUtility As NlsUtility
    Dim NLSString As String
    ''' <summary>
    ''' Pixel width of the month area, computed in Page_Load as MonthWidth times the number of month
    ''' columns; DrawBarGraph uses it as the width of each row's chart cell, so the bars line up
    ''' under the header months.
    ''' </summary>
    Protected ScreenWidth As Integer

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here

        Try
            ' These three headers together keep browsers and proxies from reusing an earlier copy,
            ' so each request redraws the chart from current data.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim licenseStr As String
            Dim TotalYearBar As Integer
            Dim TotalMonthBar As Integer
            Dim Width As Integer = 0
            Dim Height As Integer = 0
            Dim projectScheduleClassId As Short = 0
            Dim projectScheduleObjectId As Integer = 0
            Dim NavBar As String
            Dim objProjectSchedule As ISmObject

            Dim objLicense As LC
            objLicense = New LC
            SmSession = SessionUtility.SmSession
            ' IsItOK returns a status string. Anything other than the exact expected token stops
            ' the page, and the returned string is appended to the translated message so the alert
            ' shows the reason.
            licenseStr = objLicense.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If licenseStr <> "iTiSoK" Then
                Throw (New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & licenseStr))
            End If

            'Read Query string

            projectScheduleClassId = CShort(Request.QueryString("cid"))
            ' The ids come straight from the query string. Text that cannot be converted to a
            ' number throws here, and the Catch at the end turns that into an alert.
            projectScheduleObjectId = CInt(Request.QueryString("oid"))

            Width = CInt(Request.QueryString("Width"))
            Height = CInt(Request.QueryString("Height"))
            ' nb is the breadcrumb text shown before the page title; it is HTML-encoded only where
            ' it is written into lblPageNav.
            NavBar = Request.QueryString("nb")

            objProjectSchedule = SmSession.ObjectStore.RetrieveObject(projectScheduleClassId, projectScheduleObjectId)

            If objProjectSchedule Is Nothing Then
                Throw (New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object.")))
            End If

            ' The View check comes before any dates are read or markup is built, so a user without
            ' that right sees only the alert.
            If Not MyPMSModule.CheckAuthorization(SmSession, objProjectSchedule, "View") Then
                Throw (New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator.")))
            End If

            'Set screen size default
            If Width = 0 Or Height = 0 Then
                ' Both sizes fall back together when either one is missing or zero, so a request
                ' that passes only a width is still drawn at 800 by 600.
                Width = 800
                Height = 600
            End If

            'Duration을 구하기 위해서 최대 날짜와 최소 날짜를 구한다.
            Dim objClassAttributes As ISmClassAttributes
            objClassAttributes = objProjectSchedule.SmClass.Attributes

            Dim SmRevisions As ISmObjects
            ' Every revision of the schedule is scanned, so the time axis also covers dates held
            ' only by older revisions, not just the latest one.
            SmRevisions = objProjectSchedule.RetrieveAllRevisions(objClassAttributes)
            If SmRevisions Is Nothing Then
                Throw (New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object.")))
            End If

            ' StartDate starts at the largest possible date and FinishDate at the default,
            ' smallest DateTime, so real values replace them. After the loop they hold the
            ' earliest start and the latest end across all plan and result dates.
            Dim StartDate As DateTime = DateTime.MaxValue
            Dim FinishDate As DateTime
            Dim Durations As Double
            Dim SmrevObj As ISmObject
            Dim i As Integer
            For i = 0 To SmRevisions.Count - 1
                SmrevObj = SmRevisions.Item(i)
                ' A numeric value of 0 is treated as an unset date and skipped, so empty fields
                ' neither pull StartDate earlier nor push FinishDate later.
                If SmrevObj.Data.ValueAsDouble("CN_PLAN_START") <> 0 Then
                    If SmrevObj.Data.Value("CN_PLAN_START") < StartDate Then
                        StartDate = CDate(SmrevObj.Data.Value("CN_PLAN_START"))
                    End If
                End If
                If SmrevObj.Data.ValueAsDouble("CN_RESULT_START") <> 0 Then
                    If SmrevObj.Data.Value("CN_RESULT_START") < StartDate Then
                        StartDate = CDate(SmrevObj.Data.Value("CN_RESULT_START"))
                    End If
                End If
                If SmrevObj.Data.ValueAsDouble("CN_PLAN_END") <> 0 Then
                    If SmrevObj.Data.Value("CN_PLAN_END") > FinishDate Then
                        FinishDate = CDate(SmrevObj.Data.Value("CN_PLAN_END"))
                    End If
                End If
                If SmrevObj.Data.ValueAsDouble("CN_RESULT_END") <> 0 Then
                    If SmrevObj.Data.Value("CN_RESULT_END") > FinishDate Then
                        FinishDate = CDate(SmrevObj.Data.Value("CN_RESULT_END"))
                    End If
                End If
            Next


            'OBJECT_LAST_VERSION 속성 값을 지정
            Dim intPROPERTY_VALUE As Integer
            intPROPERTY_VALUE = 2

            ' From here on, objProjectSchedule is the object returned for the latest revision, and
            ' that is what DrawBarGraph receives. SmRevisions still holds the revisions read
            ' above, and only its Count is passed on.
            objProjectSchedule = objProjectSchedule.RetrieveLastRevisionObject(intPROPERTY_VALUE)
            'object 를 값을 못 읽어온 경우
            If objProjectSchedule Is Nothing Then
                Throw (New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object.")))
            End If

            ' If no revision had a usable start date, StartDate is still the maximum date and lies
            ' after FinishDate. Clamping it makes the month and year differences below come out
            ' non-negative.
            If StartDate > FinishDate Then
                StartDate = FinishDate
            End If

            '날짜를 구한다.
            TotalYearBar = DateDiff("yyyy", StartDate, FinishDate)
            ' DateDiff counts calendar boundaries crossed, not elapsed time. A start in November
            ' and a finish in February of the next year give TotalYearBar 1 and TotalMonthBar 3,
            ' and the chart shows TotalMonthBar + 1 = 4 month columns.
            TotalMonthBar = DateDiff("m", StartDate, FinishDate)
            '날짜를 앞에 앞에 뒤에 뒤에 조정
            StartDate = DateAdd("d", -1 * (Day(StartDate)) + 1, StartDate)
            Dim Count As Integer
            Dim FinishDate2 As DateTime
            FinishDate2 = DateAdd("d", -1 * (Day(FinishDate)) + 1, FinishDate)
            ' FinishDate2 is the first day of the month after the finish month, which is the right
            ' edge of the last column; FinishDate itself stays unchanged for the last year label.
            FinishDate2 = DateAdd("m", 1, FinishDate2)

            'Width를 계산
            Dim MonthWidth As Integer
            ' The width left after subtracting 680 pixels is shared evenly among the month
            ' columns, with a floor of 15. At the default 800 pixels, four months get (800 - 680)
            ' / 4 = 30 each, while twelve months would get 10 each and are raised to 15, which
            ' makes the chart wider than requested.
            MonthWidth = CInt((Width - 680) / (TotalMonthBar + 1))
            If MonthWidth < 15 Then
                MonthWidth = 15
            End If
            ScreenWidth = (MonthWidth * (TotalMonthBar + 1))
            Dim Ratio As Double
            ' Ratio is pixels per day across the whole axis. FinishDate2 is at least one month
            ' after StartDate, so the day count is never zero. For November to February in a
            ' non-leap year, 120 days over 4 × 30 = 120 pixels gives 1.0 pixel per day.
            Ratio = ScreenWidth / DateDiff(DateInterval.Day, StartDate, FinishDate2)


            '차트의 Header Bar 를 출력
            Dim sb As New System.Text.StringBuilder(3000)
            Dim span As Integer

            '''''localization gantt chart, Page_Load
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLGANTTCHART", "Project Schedule Report")
            ' Only the caller-supplied breadcrumb is encoded; the translated title and the literal
            ' &gt; separator are written as markup.
            lblPageNav.Text = HttpUtility.HtmlEncode(NavBar) & "&gt;" & lblPageSubject.Text


            ' Header row one holds the WBS label, one cell per calendar year spanning that year's
            ' months, and the four date labels. The WBS and date cells span two rows, so row two
            ' carries only the month numbers.
            sb.Append("<tr><td width='100%' rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLWBS", "WBS") & "</td>")
            For Count = 0 To TotalYearBar
                If Count = 0 Then
                    ' First year: when the range ends inside the start year, all TotalMonthBar + 1
                    ' months go to this one cell. Otherwise the cell gets the months left in the
                    ' start year, 13 - Month, which is 2 for a November start.
                    If (13 - Month(StartDate)) > TotalMonthBar Then
                        span = TotalMonthBar
                        sb.Append("<td colspan='" & span + 1 & "'>" & CStr(Year(StartDate)) & "</td>")
                    Else
                        span = 13 - Month(StartDate)
                        sb.Append("<td colspan='" & span & "'>" & CStr(Year(StartDate)) & "</td>")
                    End If
                ElseIf Count = TotalYearBar Then
                    ' The last year takes the columns left after the first year's span and 12 per
                    ' middle year; in the November-to-February example that is 3 + 1 - 0 - 2 = 2.
                    ' This branch is not reached when TotalYearBar is 0, because Count 0 is
                    ' handled first.
                    sb.Append("<td colspan='" & TotalMonthBar + 1 - 12 * (TotalYearBar - 1) - span & "'>" & CStr(Year(FinishDate)) & "</td>")
                Else
                    ' Middle years always span 12 columns and are labelled by counting up from the
                    ' start year.
                    sb.Append("<td colspan='12'>" & CStr(Count + Year(StartDate)) & "</td>")
                End If
            Next

            sb.Append("<td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSTARTPLAN", "Start Plan") & "</td><td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLENDPLAN", "End Plan") & "</td><td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSTARTRESULT", "Start Result") & "</td><td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLENDRESULT", "End Result") & "</td></tr><tr>")


            Dim Month1 As Integer
            Month1 = Month(StartDate)

            ' Writes one cell per month column, numbered from the start month and wrapping from 12
            ' back to 1. Each cell is MonthWidth pixels wide, so together they add up to
            ' ScreenWidth.
            For Count = 0 To TotalMonthBar
                sb.Append("<td width='" & MonthWidth & "' nowrap >" & Month1 & "</td>")
                If Month1 = 12 Then
                    Month1 = 1
                Else
                    Month1 = Month1 + 1
                End If
            Next

            sb.Append("</tr>")



            LiteralHeader.Text = sb.ToString

            ' DrawBarGraph receives the month-aligned StartDate and Ratio, so every bar is
            ' measured from the same left edge and scale as the header; the schedule's revision
            ' count sets how many lines each row reserves.
            Dim sbBar As New System.Text.StringBuilder(1000)

            'Actual
            Call DrawBarGraph(sbBar, objProjectSchedule, StartDate, Ratio, SmRevisions.Count)
            LiteralBar.Text = sbBar.ToString

        Catch ex As Exception
            ' Any failure above, including the license, lookup and permission checks, ends here as
            ' an alert; the literals assigned after the failing step are not set by this method.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the body of the chart. Each WBS row is its own small table, nested inside collapsible
    ''' spans by depth, with a name cell, plan lines per revision, an actual-progress line and four
    ''' date cells. NORevision is the top schedule's revision count and sets every row's rowspan.
    ''' </summary>
    Protected Sub DrawBarGraph(ByRef sb As Text.StringBuilder, ByVal ProjectSchedule As ISmObject, ByVal StartDate As DateTime, ByVal Ratio As Double, ByVal NORevision As Integer)

        Dim sqlchild As String
        Dim qryChild As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim nResult As Integer

        ' Both dialects pass the same three arguments: the schedule's object id, the user id, and
        ' the session name with single quotes doubled. They differ only in exec versus call
        ' syntax.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            sqlchild = "exec get_expand_pms "

            sqlchild = sqlchild & ProjectSchedule.ObjectId & ","
            sqlchild = sqlchild & SmSession.UserMetaInfo.UserId & ","
            sqlchild = sqlchild & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            sqlchild = "call get_expand_pms ("

            sqlchild = sqlchild & ProjectSchedule.ObjectId & ","
            sqlchild = sqlchild & SmSession.UserMetaInfo.UserId & ","
            sqlchild = sqlchild & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If

        nResult = SmSession.DatabaseConnection.ExecSQL3(sqlchild)
        ' The commit follows the procedure call, before the select is built; the select below
        ' filters pms_expand by the same user id and session name passed here.
        SmSession.DatabaseConnection.TransactionCommit()

        sqlchild = ""

        ' Both branches select the same columns from pms_expand joined to tn_pms, outer-joined to
        ' the task class table so every pms row is kept whether or not a task row matches. SQL
        ' Server uses LEFT OUTER JOIN and Oracle uses the (+) form. Rows are ordered by WBS code,
        ' and the nesting below relies on that order putting each parent directly before its
        ' deeper children.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            sqlchild = sqlchild & " select pms.depth, "
            sqlchild = sqlchild & " pms.cn_wbs_code, "
            sqlchild = sqlchild & " pms.class_id, "
            sqlchild = sqlchild & " pms.object_id, "
            sqlchild = sqlchild & " pms.revision, "
            sqlchild = sqlchild & " " & GetRealName(SmSession, "PMS_NAME") & ","
            sqlchild = sqlchild & "pms.cn_plan_start,"
            sqlchild = sqlchild & "pms.cn_plan_end,"
            sqlchild = sqlchild & "pms.cn_result_start,"
            sqlchild = sqlchild & "pms.cn_result_end"
            sqlchild = sqlchild & " from (select DISTINCT a.ilevel as depth,"
            sqlchild = sqlchild & "a.par_object_id,"
            sqlchild = sqlchild & "a.son_object_id as object_id,"
            sqlchild = sqlchild & "b.class_id,"
            sqlchild = sqlchild & "b.revision,"
            sqlchild = sqlchild & "b.cn_wbs_code,"
            sqlchild = sqlchild & "b." & GetRealName(SmSession, "PMS_NAME") & ","
            sqlchild = sqlchild & "b.cn_plan_start,"
            sqlchild = sqlchild & "b.cn_plan_end,"
            sqlchild = sqlchild & "b.cn_result_start,"
            sqlchild = sqlchild & "b.cn_result_end,"
            sqlchild = sqlchild & "b.cn_term,"
            sqlchild = sqlchild & "b.cn_progress"
            sqlchild = sqlchild & " from pms_expand a, tn_pms b"
            sqlchild = sqlchild & " where a.current_id = " & SmSession.UserMetaInfo.UserId
            sqlchild = sqlchild & " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sqlchild = sqlchild & " and b.object_id = a.son_object_id) pms left outer join "
            ' The task table name is looked up from class metadata at run time rather than written
            ' into the SQL.
            sqlchild = sqlchild & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " task on pms.object_id = task.object_id"
            sqlchild = sqlchild & " order by pms.cn_wbs_code"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            sqlchild = sqlchild & " select pms.depth,"
            sqlchild = sqlchild & " pms.cn_wbs_code,"
            sqlchild = sqlchild & " pms.class_id,"
            sqlchild = sqlchild & " pms.object_id,"
            sqlchild = sqlchild & " pms.revision,"
            sqlchild = sqlchild & " pms." & GetRealName(SmSession, "PMS_NAME") & ","
            sqlchild = sqlchild & "pms.cn_plan_start,"
            sqlchild = sqlchild & "pms.cn_plan_end,"
            sqlchild = sqlchild & "pms.cn_result_start,"
            sqlchild = sqlchild & "pms.cn_result_end"
            sqlchild = sqlchild & " from (select DISTINCT a.ilevel as depth,"
            sqlchild = sqlchild & "a.par_object_id,"
            sqlchild = sqlchild & "a.son_object_id as object_id,"
            sqlchild = sqlchild & "b.class_id,"
            sqlchild = sqlchild & "b.revision,"
            sqlchild = sqlchild & "b.cn_wbs_code,"
            sqlchild = sqlchild & "b." & GetRealName(SmSession, "PMS_NAME") & ","
            sqlchild = sqlchild & "b.cn_plan_start,"
            sqlchild = sqlchild & "b.cn_plan_end,"
            sqlchild = sqlchild & "b.cn_result_start,"
            sqlchild = sqlchild & "b.cn_result_end,"
            sqlchild = sqlchild & "b.cn_term,"
            sqlchild = sqlchild & "b.cn_progress"
            sqlchild = sqlchild & " from pms_expand a, tn_pms b"
            sqlchild = sqlchild & " where a.current_id = " & SmSession.UserMetaInfo.UserId
            sqlchild = sqlchild & " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            sqlchild = sqlchild & " and b.object_id = a.son_object_id) pms, "
            sqlchild = sqlchild & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " itask where pms.object_id = itask.object_id(+)"
            sqlchild = sqlchild & " order by pms.cn_wbs_code"
        End If
        qryChild.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
        qryChild.SelectStatement = sqlchild
        qryChild.Run()
        ' With no rows nothing is appended to sb, so the caller sets LiteralBar to an empty
        ' string.
        If qryChild.QueryResult.RecordCount < 1 Then
            RegisterStartupScript("SmScript", "There is no child.")
            Exit Sub
        End If


        Dim rsQueryChild As ISmSimpleQuery
        rsQueryChild = SmSession.ObjectStore.NewSimpleQuery

        Dim Count As Integer
        Dim CountMinus As Integer
        Dim FinishDate, StartDate2 As DateTime
        Dim MProjectSchedule As ISmObject
        Dim MClassAttribute As ISmClassAttributes
        Dim MSmRevision As ISmObjects
        Dim rstart, rfinish As DateTime
        Dim pstart, pfinish As DateTime
        For Count = 0 To qryChild.QueryResult.RecordCount - 1
            If Count <> 0 Then
                ' Closes one branch span for each level the depth has dropped since the previous
                ' row: depth 3 followed by depth 1 closes 2 spans. An equal or greater depth makes
                ' this loop run zero times.
                For CountMinus = 0 To qryChild.QueryResult.ValueAsInteger("depth", Count - 1) - qryChild.QueryResult.ValueAsInteger("depth", Count) - 1
                    sb.Append("</span>")
                Next
            End If
            If Count <> qryChild.QueryResult.RecordCount - 1 Then
                ' A non-root row whose next row is deeper becomes a clickable trigger. The WBS
                ' code is JavaScript-string-encoded and then HTML-encoded because it sits in a
                ' JavaScript string inside an HTML attribute. It also forms the B and folder ids
                ' used by the span and the icon written later.
                If qryChild.QueryResult.ValueAsInteger("depth", Count) < qryChild.QueryResult.ValueAsInteger("depth", Count + 1) And qryChild.QueryResult.ValueAsInteger("depth", Count) <> 0 Then
                    sb.Append("<div class='trigger' onClick='showBranch(""B" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count))) & """);swapFolder(""folder" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count))) & """)'>")
                End If
            End If


            sb.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'><tr>")

            ' The name cell spans NORevision + 1 lines: one per revision of the top schedule, plus
            ' the actual-progress line.
            sb.Append("<td width='100%' nowrap rowspan='" & NORevision + 1 & "' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>")

            If Count <> qryChild.QueryResult.RecordCount - 1 Then
                If qryChild.QueryResult.ValueAsInteger("depth", Count) < qryChild.QueryResult.ValueAsInteger("depth", Count + 1) Then
                    ' Indentation is 14 pixels per depth level, so depth 2 gives 28. A row with a
                    ' deeper successor gets the closed-folder icon whose id swapFolder targets;
                    ' other rows and the last row get the document icon.
                    sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & CDbl(qryChild.QueryResult.ValueAsString("DEPTH", Count)) * 14 & "' border='0'>")
                    sb.Append("<img src='./images/closed.gif' border='0' id='folder" & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count)) & "'>" & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count)) & " " & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), Count)))
                Else
                    sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & CDbl(qryChild.QueryResult.ValueAsString("DEPTH", Count)) * 14 & "' border='0'>")
                    sb.Append("<img src='./images/doc.gif' border='0'>" & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count)) & " " & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), Count)))
                End If
            Else
                sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & CDbl(qryChild.QueryResult.ValueAsString("DEPTH", Count)) * 14 & "' border='0'>")
                sb.Append("<img src='./images/doc.gif' border='0'>" & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count)) & " " & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), Count)))
            End If
            sb.Append("</td>")

            ' Each row's object is loaded with all its revisions; its revision count decides below
            ' whether a plan bar goes on the first line and how many padding lines follow.
            MProjectSchedule = SmSession.ObjectStore.RetrieveObject(CShort(qryChild.QueryResult.ValueAsString("CLASS_ID", Count)), CInt(qryChild.QueryResult.ValueAsString("OBJECT_ID", Count)))
            MClassAttribute = MProjectSchedule.SmClass.Attributes
            MSmRevision = MProjectSchedule.RetrieveAllRevisions(MClassAttribute)

            ' When a date comes back as Nothing, the chart's StartDate is used, so that date
            ' column shows the chart start rather than a blank. Otherwise the string is converted
            ' implicitly to DateTime and printed in short date format.
            If qryChild.QueryResult.ValueAsString("CN_PLAN_START", Count) Is Nothing Then
                pstart = StartDate
            Else
                pstart = qryChild.QueryResult.ValueAsString("CN_PLAN_START", Count)
            End If
            If qryChild.QueryResult.ValueAsString("CN_PLAN_END", Count) Is Nothing Then
                pfinish = StartDate
            Else
                pfinish = qryChild.QueryResult.ValueAsString("CN_PLAN_END", Count)
            End If
            If qryChild.QueryResult.ValueAsString("CN_RESULT_START", Count) Is Nothing Then
                rstart = StartDate
            Else
                rstart = qryChild.QueryResult.ValueAsString("CN_RESULT_START", Count)
            End If

            If qryChild.QueryResult.ValueAsString("CN_RESULT_END", Count) Is Nothing Then
                rfinish = StartDate
            Else
                rfinish = qryChild.QueryResult.ValueAsString("CN_RESULT_END", Count)
            End If


            ' Only when the row has exactly as many revisions as the schedule does its first line
            ' carry a plan bar, drawn from its highest-index revision. Otherwise that line is an
            ' empty 8-pixel spacer and the revisions go on the lines below.
            If NORevision = MSmRevision.Count Then
                sb.Append("<td width='" & ScreenWidth & "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>")
                Call DrawLinePlan(sb, MSmRevision.Item(MSmRevision.Count - 1), StartDate, Ratio)
            Else
                sb.Append("<td width='" & ScreenWidth & "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'><IMG height='8' src='./images/spacer_white.gif' width='1' border='0'></td>")
            End If

            ' The four date cells span the same NORevision + 1 lines as the name cell.
            sb.Append("<td width='70' nowrap rowspan='" & NORevision + 1 & "' style='BORDER-TOP:medium none;'>" & pstart.ToString("d") & "</td>")
            sb.Append("<td width='70' nowrap rowspan='" & NORevision + 1 & "' style='BORDER-TOP:medium none;'>" & pfinish.ToString("d") & "</td>")
            sb.Append("<td width='70' nowrap rowspan='" & NORevision + 1 & "' style='BORDER-TOP:medium none;'>" & rstart.ToString("d") & "</td>")
            sb.Append("<td width='70' nowrap rowspan='" & NORevision + 1 & "' style='BORDER-TOP:medium none;'>" & rfinish.ToString("d") & "</td>")
            Dim CountRevision As Integer
            sb.Append("</tr>")
            ' A row with fewer revisions than the schedule pads above them, the first row included,
            ' and then draws all of its revisions.
            For CountRevision = 1 To NORevision - MSmRevision.Count() - 1
                sb.Append("<tr>")
                sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;BORDER-BOTTOM : medium none;'><IMG height='8' src='./images/spacer_white.gif' width='1' border='0'>")
                sb.Append("</td>")
                sb.Append("</tr>")
            Next
            ' Plan lines are drawn from the highest index down, each from Item(CountRevision - 1),
            ' and index 0 ends the row with the actual bar from Item(0). With NORevision 3 and a
            ' one-revision row: a blank first line, one padding line, the plan of Item(0), then
            ' the actual line. With three revisions: Item(2) on the first line, then Item(1),
            ' Item(0) and the actual line.
            For CountRevision = MSmRevision.Count - If(NORevision > MSmRevision.Count, 0, 1) To 0 Step -1
                If CountRevision > 0 Then
                    sb.Append("<tr>")
                    sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;BORDER-BOTTOM : medium none;'>")
                    Call DrawLinePlan(sb, MSmRevision.Item(CountRevision - 1), StartDate, Ratio)
                    sb.Append("</tr>")
                Else
                    sb.Append("<tr>")
                    ' The rows' statement selects no CN_PROGRESS: the row's own object (MProjectSchedule) holds it.
                    Call DrawLineActual(sb, MSmRevision.Item(0), StartDate, MProjectSchedule.Data.ValueAsInteger("CN_PROGRESS"), Ratio)
                    sb.Append("</tr>")
                End If
            Next
            sb.Append("</Table>")
            If Count <> qryChild.QueryResult.RecordCount - 1 Then
                If qryChild.QueryResult.ValueAsInteger("depth", Count) < qryChild.QueryResult.ValueAsInteger("depth", Count + 1) Then
                    ' After a parent's table, the trigger div is closed and a span with id B plus
                    ' the WBS code opens to hold its descendants; a later row closes it when the
                    ' depth drops.
                    sb.Append("</div><span class='branch' id='B" & HttpUtility.HtmlEncode(qryChild.QueryResult.ValueAsString("CN_WBS_CODE", Count)) & "'>")
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Draws one plan bar in the cell the caller opened, then closes that cell. A white spacer
    ''' covers the days from the chart start to the plan start, and the planned image covers the
    ''' plan's own days. With Ratio 1.0, a plan that starts 10 days and ends 40 days after StartDate
    ''' gives a 10-pixel gap and a 30-pixel bar.
    ''' </summary>
    Protected Sub DrawLinePlan(ByRef sb As Text.StringBuilder, ByVal SmObject As ISmObject, ByVal StartDate As DateTime, ByVal Ratio As Double)

        Dim CN_PLAN_START As DateTime
        Dim CN_PLAN_END As DateTime

        ' A missing date collapses to StartDate, so a task with no plan dates draws a zero-width
        ' spacer and bar, and one with only an end date draws its bar from the left edge.
        If SmObject.Data.ValueAsString("CN_PLAN_START") Is Nothing Then
            CN_PLAN_START = StartDate
        Else
            CN_PLAN_START = SmObject.Data.ValueAsString("CN_PLAN_START")
        End If
        If SmObject.Data.ValueAsString("CN_PLAN_END") Is Nothing Then
            CN_PLAN_END = StartDate
        Else
            CN_PLAN_END = SmObject.Data.ValueAsString("CN_PLAN_END")
        End If
        sb.Append("<IMG height='8' src='./images/spacer_white.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_PLAN_START) * Ratio) & "' border='0'>")
        sb.Append("<IMG height='8' src='./images/planned.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_PLAN_END) * Ratio - DateDiff(DateInterval.Day, StartDate, CN_PLAN_START) * Ratio) & "' border='0'>")
        sb.Append("</td>")

    End Sub
    ''' <summary>
    ''' Draws the actual-progress line and, unlike DrawLinePlan, opens its own cell. The bar starts
    ''' at the result start date, and its image depends on Progress and on how the result end
    ''' compares with the plan end and today.
    ''' </summary>
    Protected Sub DrawLineActual(ByRef sb As Text.StringBuilder, ByVal SmObject As ISmObject, ByVal StartDate As DateTime, ByVal Progress As Integer, ByVal Ratio As Double)

        Dim CN_PLAN_START As DateTime
        Dim CN_PLAN_END As DateTime
        Dim CN_RESULT_START As DateTime
        Dim CN_RESULT_END As DateTime
        Dim Progress2, CN_PREDEF_DUE As Integer


        '''missing date column
        If SmObject.Data.ValueAsString("CN_PLAN_START") Is Nothing Then
            CN_PLAN_START = StartDate
        Else
            CN_PLAN_START = SmObject.Data.ValueAsString("CN_PLAN_START")
        End If
        If SmObject.Data.ValueAsString("CN_PLAN_END") Is Nothing Then
            CN_PLAN_END = StartDate
        Else
            CN_PLAN_END = SmObject.Data.ValueAsString("CN_PLAN_END")
        End If
        If SmObject.Data.ValueAsString("CN_RESULT_START") Is Nothing Then
            CN_RESULT_START = StartDate
        Else
            CN_RESULT_START = SmObject.Data.ValueAsString("CN_RESULT_START")
        End If
        If SmObject.Data.ValueAsString("CN_RESULT_END") Is Nothing Then
            CN_RESULT_END = StartDate
        Else
            CN_RESULT_END = SmObject.Data.ValueAsString("CN_RESULT_END")
        End If

        sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;'>")
        sb.Append("<IMG height='8' src='./images/spacer_white.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_RESULT_START) * Ratio) & "' border='0'>")
        ' At 100 percent the whole result span is drawn as one image, chosen by whether the work
        ' finished later than, exactly on, or earlier than the plan end.
        If Progress = 100 Then
            If CN_RESULT_END > CN_PLAN_END Then
                sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_RESULT_END) * Ratio - DateDiff(DateInterval.Day, StartDate, CN_RESULT_START) * Ratio) & "' border='0'>")
            ElseIf CN_RESULT_END = CN_PLAN_END Then
                sb.Append("<IMG height='8' src='./images/finishedontime.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_RESULT_END) * Ratio - DateDiff(DateInterval.Day, StartDate, CN_RESULT_START) * Ratio) & "' border='0'>")
            Else
                sb.Append("<IMG height='8' src='./images/earlyfinished.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_RESULT_END) * Ratio - DateDiff(DateInterval.Day, StartDate, CN_RESULT_START) * Ratio) & "' border='0'>")
            End If

        Else
            ' Unfinished work counts as late when its result end is already past or lies beyond
            ' the plan end. The bar is then split by progress, with negative progress counted as
            ' 0: a 50-pixel span at Progress 40 gives 20 pixels delayed and 30 delayed2.
            If CN_RESULT_END < Today Or CN_RESULT_END > CN_PLAN_END Then
                If Progress < 0 Then
                    Progress2 = 0
                Else
                    Progress2 = Progress
                End If
                ' sum is an Integer, so the fractional pixel width coming from Ratio is rounded
                ' before the split.
                Dim sum As Integer = DateDiff(DateInterval.Day, StartDate, CN_RESULT_END) * Ratio - DateDiff(DateInterval.Day, StartDate, CN_RESULT_START) * Ratio
                sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & CStr((sum * Progress2) / 100) & "' border='0'>")
                sb.Append("<IMG height='8' src='./images/delayed2.gif' width='" & CStr(sum - ((sum * Progress2) / 100)) & "' border='0'>")
            Else
                ' Unfinished work that is neither past due nor beyond the plan end gets a single
                ' in-progress image over the full result span.
                sb.Append("<IMG height='8' src='./images/inprogress.gif' width='" & CStr(DateDiff(DateInterval.Day, StartDate, CN_RESULT_END) * Ratio - DateDiff(DateInterval.Day, StartDate, CN_RESULT_START) * Ratio) & "' border='0'>")
            End If
        End If
        sb.Append("</td>")

    End Sub
End Class

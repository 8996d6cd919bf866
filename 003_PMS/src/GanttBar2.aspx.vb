Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Collections.Generic
imports System.IO
Imports System.Text

Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation.Specialized

Imports CAPICOM


''' <summary>
''' This file is an example of the WBS out puts in Gantt chart like form.
''' </summary>
''' <remarks>
''' It displays WBS tree with planned, in-process, and delayed images.
''' It stores drawing information to buffer in HTML code then displays  information with literal control.
''' </remarks>
Public Class GanttBar2 
    Inherits System.Web.UI.Page

    Protected SmSession as ISmSession
    Dim MyNlsUtility As NlsUtility

    Dim NLSString As String
    protected ScreenWidth As integer

    Dim ImageWidth As Integer
    Dim ImageHeight As Integer
    Dim ObjectID As Integer
    Dim nb as String
    Dim ClassID As Short

    dim ProjectSchedule As ISmObject

    Dim RequestedSDate As DateTime
    Dim RequestedEDate As DateTime

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents LabelWBS As System.Web.UI.WebControls.Label
    Protected WithEvents LabelCharger As System.Web.UI.WebControls.Label
    Protected WithEvents LabelSPlan As System.Web.UI.WebControls.Label
    Protected WithEvents LabelEPlan As System.Web.UI.WebControls.Label
    Protected WithEvents LabelSResult As System.Web.UI.WebControls.Label
    Protected WithEvents LabelEResult As System.Web.UI.WebControls.Label
    Protected WithEvents LiteralHeader As System.Web.UI.WebControls.Literal
    Protected WithEvents LiteralBar As System.Web.UI.WebControls.Literal
    Protected WithEvents txtStartDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEndDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btAll As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btMonth As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btWeek As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibBack As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibForward As System.Web.UI.WebControls.ImageButton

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
    ''' Initialize menu, image size, session object and parameter of chart.
    ''' </summary>
    ''' <remarks>
    ''' Check license.
    ''' Get width and height of image from query string.
    ''' Get startdate and enddate of graph from query string on post back mode.
    ''' </remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ImageWidth = 0
            ImageHeight = 0
            ClassID = 0
            ObjectID = 0

            MyNlsUtility = New NlsUtility

            dim OK As LC = New LC
            SmSession = SessionUtility.smSession
            dim Res As string = OK.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            If Res <> "iTiSoK" then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & Res)
            end if

            'Default value of parameters
            ClassID = CShort(Request.QueryString("cid"))
            ObjectID = CInt(Request.QueryString("oid"))
            ImageWidth = CInt(Request.QueryString("Width"))
            ImageHeight = CInt(Request.QueryString("Height"))
            nb = Request.QueryString("nb")

            ProjectSchedule = SmSession.ObjectStore.RetrieveObject(classID, objectID)

            'Check user authorization
            if not CheckAuthorization(SmSession, ProjectSchedule, "View") then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            end if

            If ImageWidth = 0 Or ImageHeight = 0 Then
                ImageWidth = 800
                ImageHeight = 600
            End If

            If ClassID = 0 Or ObjectID = 0 Then
                ClassID = 827
                ObjectID = 4203
            End If

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLGANTTCHART", "Project Schedule Report")
            lblPageNav.Text = HttpUtility.HtmlEncode(nb) + "&gt;" + lblPageSubject.Text

            If Not IsPostBack Then
                'Retrieving start date from query string
                Dim querySDate As String = Request.QueryString("sdate")
                If querySDate <> "" Then
                    txtStartDate.Value = querySDate
                End If

                'Retrieving end date from query string
                Dim queryEDate As String = Request.QueryString("edate")
                If queryEDate <> "" Then
                    txtEndDate.Value = queryEDate
                End If


                If txtStartDate.Value = "" Then
                    txtStartDate.Value = Dateadd("m", -5, Today())
                End If

                If txtEndDate.Value = "" Then
                    txtEndDate.Value = Dateadd("m", 5, Today())
                End If

                'Start/End date validation
                If IsDate(txtStartDate.Value) Then
                    'Set start date to first day of month
                    Dim sDate As Date
                    sDate = Dateadd("d", (-Day(txtStartDate.Value) + 1), txtStartDate.Value)

                    If IsDate(txtEndDate.Value) Then
                        'Set end date to last day of month
                        Dim eDate As Date
                        eDate = Dateadd("d", (-Day(txtEndDate.Value) + 1), txtEndDate.Value)
                        eDate = Dateadd("m", 1, eDate)
                        eDate = Dateadd("d", -1, eDate)

                        'Draw graph
                        Dim monthDiff As Integer
                        Dim ratio As Double
                        DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, monthDiff, ratio)

                        Dim sb As New StringBuilder(1000)
                        DrawBarGraph(sb, ProjectSchedule, sDate, eDate, monthDiff + 1, ratio, 0)

                        LiteralBar.Text = sb.ToString()
                    Else
                        Throw New Exception("Date type is not correct.")
                    End If
                Else
                    Throw New Exception("Date type is not correct.")
                End If
            End If
        Catch ex As Exception
            SmShowAlert(Page, ex, false)
            EndFailedPostBack(Page)
        End Try
    End Sub

    ''' <summary>
    ''' Draw header of Gantt chart on LiteralHeader control.
    ''' </summary>
    ''' <param name="ProjectSchedule">Root object of project schedule.</param>
    ''' <param name="sDate">[Input] Start date of Gantt chart.  [Output] First day of the start month.</param>
    ''' <param name="eDate">[Input] End date of Gantt chart.  [Output] First day of the month after the last month on this chart. </param>
    ''' <param name="ImageWidth">[Input] Image width.</param>
    ''' <param name="MonthDiff">[Output] Month difference between start month and end month of Gantt chart</param>
    ''' <param name="Ratio">[Output] Pixels per day.</param>
    ''' <remarks>
    ''' - Draw year and month header on chart with Literal HTML codes.
    ''' - Draw main header of WBS.
    ''' </remarks>
    Protected Sub DrawHeader(ByVal ProjectSchedule As ISmObject, ByRef sDate As DateTime, ByRef eDate As DateTime, ByRef ImageWidth As Integer, ByRef MonthDiff As Integer, ByRef Ratio As Double)
        Dim LastDay As Integer
        Dim I As Integer
        Dim sb As StringBuilder
        Dim StartDate As DateTime
        Dim EndDate As DateTime
        Dim RangeEndDate As DateTime
        Dim yearDif As Integer
        Dim ScreenMonthWidth As Integer

        StartDate = sDate
        EndDate = eDate

        'Get difference of two dates.
        yearDif = DateDiff("yyyy", StartDate, EndDate)
        MonthDiff = DateDiff("m", StartDate, EndDate)

        'Adjust day of start and end.
        StartDate = Dateadd("d", (-Day(StartDate) + 1), StartDate)
        RangeEndDate = Dateadd("d", (-Day(EndDate) + 1), EndDate)
        RangeEndDate = DateAdd("m", 1, RangeEndDate)

        'Need to return changed value to cause of changing start/end date.
        sDate = StartDate
        eDate = RangeEndDate

        'Change the width of each month image.
        ScreenMonthWidth = (ImageWidth - 680) / (MonthDiff + 1)
        If ScreenMonthWidth < 15 Then
            ScreenMonthWidth = 15
        End If
        ScreenWidth = ScreenMonthWidth * (MonthDiff + 1)

        'Set Ratio for computing bar length of Schedule table.
        Ratio = CDbl(ScreenWidth) / DateDiff("d", StartDate, RangeEndDate)

        'Draw HTML code for header (yeard and month header.)
        sb = New StringBuilder(3000)
        sb.Append("<tr><td width='100%' rowspan='2'>" + NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLWBS", "WBS") + "</td>")

        'Display year and month before main header.
        For i = 0 To yearDif
            If i = 0 Then
                If 13 - Month(StartDate) > MonthDiff Then
                    LastDay = MonthDiff
                    sb.Append("<td colspan='" & LastDay + 1 & "'>" & Year(StartDate) & "</td>")
                Else
                    LastDay = 13 - Month(StartDate)
                    sb.Append("<td colspan='" & LastDay & "'>" & Year(StartDate) & "</td>")
                End If
            ElseIf i = yearDif Then
                sb.Append("<td colspan='" & MonthDiff - 12 * (yearDif - 1) - LastDay + 1 & "'>" & Year(EndDate) & "</td>")
            Else
                sb.Append("<td colspan='12'>" & i + Year(StartDate) & "</td>")
            End If
        Next

        'Draw main header.
        sb.Append("<td width='60' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.MENUCHARGER", "Charger") & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSTARTPLAN", "Start Plan") & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLENDPLAN", "End Plan") & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLSTARTRESULT", "Start Result") & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLENDRESULT", "End Result") & "</td>")
        sb.Append("</tr><tr>")

        'Display month in year before main header.
        LastDay = Month(StartDate)
        For i = 0 To MonthDiff
            sb.Append("<td width='" & ScreenMonthWidth & "' nowrap >" & LastDay & "</td>")
            If LastDay = 12 Then
                LastDay = 1
            Else
                LastDay = LastDay + 1
            End If
        Next
        sb.Append("</tr>")
        LiteralHeader.Text = sb.ToString
    End Sub

    ''' <summary>
    ''' Draw WBS list and gantt bar.
    ''' </summary>
    ''' <param name="sb">[Output] HtmlCode containing tables for each line of WBS and bar graph table.</param>
    ''' <param name="ProjectSchedule">WBS object.</param>
    ''' <param name="StartDate">Start date of Gantt chart range.</param>
    ''' <param name="EndDate">End date of Gantt chart range.</param>
    ''' <param name="MonthDiff">Month diffence between start month and end month.</param>
    ''' <param name="Ratio">Pixels per day.</param>
    ''' <param name="WBSLevel">Level of WBS component.</param>
    ''' <remarks>
    ''' Designing algorithm of graph
    ''' - Display children objects recusively.
    '''     - Make folder icon, or link to Gantt chart of the task period.
    '''     - Draw spacer and graph bar.
    '''     - Display login names of assigned users.
    '''     - Display start/end plan and start/end result of object
    ''' </remarks>
    Protected Sub DrawBarGraph(ByRef sb As StringBuilder, ByVal ProjectSchedule As ISmObject, ByVal StartDate As Date, ByVal EndDate As Date, ByVal MonthDiff As Integer, ByVal Ratio As Double, ByVal WBSLevel As Integer)

        Dim PratialStartDate As Date = Date.MaxValue
        Dim PratialEndDate As Date = Date.MinValue
        Dim sPartialText As String
        Dim ePartialText As string
        Dim sPlanText As String
        Dim ePlanText As String
        Dim sResultText As String
        Dim eResultText As String
        Dim pSPlan As Date
        Dim pEPlan As Date
        Dim pSResult As Date
        Dim pEResult As Date

        If ProjectSchedule.data.ValueAsString("CN_PLAN_START") is nothing Then
            pSPlan = StartDate
            sPlanText = ""
        Else
            pSPlan = CDate(ProjectSchedule.data.ValueAsString("CN_PLAN_START"))
            sPlanText = pSPlan.ToString("d")

            If pSPlan < PratialStartDate Then
                PratialStartDate = pSPlan
            End If
        End If

        If ProjectSchedule.data.ValueAsString("CN_PLAN_END") is nothing Then
            pEPlan = StartDate
            ePlanText = ""
        Else
            pEPlan = CDate(ProjectSchedule.data.ValueAsString("CN_PLAN_END"))
            ePlanText = pEPlan.ToString("d")
            If pEPlan > PratialEndDate Then
                PratialEndDate = pEPlan
            End If
        End If

        If ProjectSchedule.data.ValueAsString("CN_RESULT_START") is nothing Then
            pSResult = StartDate
            sResultText = ""
        Else
            pSResult = CDate(ProjectSchedule.data.ValueAsString("CN_RESULT_START"))
            sResultText = pSResult.ToString("d")

            If pSResult < PratialStartDate Then
                PratialStartDate = pSResult
            End If
        End If

        If ProjectSchedule.data.ValueAsString("CN_RESULT_END") is nothing Then
            pEResult = StartDate
            eResultText = ""
        Else
            pEResult = CDate(ProjectSchedule.data.ValueAsString("CN_RESULT_END"))
            eResultText = pEResult.ToString("d")

            If pEResult > PratialEndDate Then
                PratialEndDate = pEResult
            End If
        End If

        If pSPlan < StartDate Then
            pSPlan = StartDate
        End If

        If pEPlan < StartDate Then
            pEPlan = StartDate
        End If

        If pSResult < StartDate Then
            pSResult = StartDate
        End If

        If pEResult < StartDate Then
            pEResult = StartDate
        End If

        If pSPlan > EndDate Then
            pSPlan = EndDate
        End If

        If pEPlan > EndDate Then
            pEPlan = EndDate
        End If

        If pSResult > EndDate Then
            pSResult = EndDate
        End If

        If pEResult > EndDate Then
            pEResult = EndDate
        End If

        If PratialStartDate = Date.MaxValue Or PratialEndDate = Date.MinValue Then
            sPartialText = ""
            ePartialText = ""
        Else  
            sPartialText = PratialStartDate.ToString("d")
            ePartialText = PratialEndDate.ToString("d")
        End If

        'Query children of this WBS item
        Dim sql As String
        Dim sq As ISmSimpleQuery
        sq = SmSession.ObjectStore.NewSimpleQuery()

        sql = "SELECT b.OBJECT_ID, b.CLASS_ID , b.CN_WBS_CODE,b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ",CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END , b.CN_PROGRESS FROM PMS_TREE a, TN_PMS b "
        sql = sql & " WHERE  b.OBJECT_ID = a.SON_OBJECT_ID And PAR_OBJECT_ID = " & ProjectSchedule.ObjectId
        sql = sql & " ORDER BY b.CN_WBS_CODE"
        sq.SelectStatement = sql
        sq.RunQueryMode = RunQueryModeEnum.QueryDatabase
        sq.Run()

        'Get children object list
        Dim coll As ISmObjects
        coll = SmSession.ObjectStore.ObjectsFromData(sq.QueryResult, true)

        'If object has children then make it a collapsible branch trigger
        If coll.Count > 0 And WBSLevel <> 0 Then
            sb.Append("<div class='trigger' onClick='showBranch(""B" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(ProjectSchedule.data.ValueAsString("CN_WBS_CODE"))) & """);swapFolder(""folder" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(ProjectSchedule.data.ValueAsString("CN_WBS_CODE"))) & """)'>")
        End If


        sb.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'><tr>")

        'Begin of WBS column
        sb.Append("<td width='100%' nowrap rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>")
        'span leaf or  folderic
        If coll.Count <> 0 Then
            sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & WBSLevel * 10 & "' border='0'>" & "<img src='./images/closed.gif' border='0' id='folder" & HttpUtility.HtmlEncode(ProjectSchedule.data.ValueAsString("CN_WBS_CODE")) & "'>"  & HttpUtility.HtmlEncode(ProjectSchedule.data.ValueAsString("CN_WBS_CODE")) & " " & HttpUtility.HtmlEncode(ProjectSchedule.data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))))
        Else
            sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & WBSLevel * 10 & "' border='0'>" & "<img src='./images/doc.gif' border='0'>" & "<a href='/WebEditor/PMS/GanttBar2.aspx?cid=" & ClassID.ToString & "&oid=" & ObjectID.ToString & "&Width=" & ImageWidth.ToString & "&Height=" & ImageHeight.ToString _
                    & "&nb=" & HttpUtility.HtmlEncode(HttpUtility.UrlEncode(nb)) & "&sdate=" & sPartialText & "&edate=" & ePartialText & "'>" & HttpUtility.HtmlEncode(ProjectSchedule.data.ValueAsString("CN_WBS_CODE")) & " " & HttpUtility.HtmlEncode(ProjectSchedule.data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))))
        End If
        sb.Append("</td>")

        'End of WBS column
        'Begin of schedule graph
        sb.Append("<td width='" & ScreenWidth & "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'><IMG height='8' src='./images/spacer_white.gif' width='" & DateDiff("d", StartDate, pSPlan) * Ratio & "' border='0'>")
        'draw planed graph
        If sPlanText <> "" And ePlanText <> "" Then
            sb.Append("<IMG height='8' src='./images/planned.gif' width='" & DateDiff("d", StartDate, pEPlan) * Ratio - DateDiff("d", StartDate, pSPlan) * Ratio & "' border='0'>")
        End If
        sb.Append("</td>")

        'Begin of charger column
        'Display login names of users in charger column of WBS table.
        sq.SelectStatement = "Select u.login from users u, pms_taskuser tu where TU.CN_RELUSER_ID = U.OBJECT_ID AND TU.CN_TASK_ID=" & ProjectSchedule.ObjectId
        sq.RunQueryMode = RunQueryModeEnum.QueryDatabase
        sq.Run()
        sb.Append("<td width='60' nowrap rowspan='2' style='BORDER-TOP:medium none;'>")
        Dim j As Integer
        For j = 0 To sq.QueryResult.RecordCount - 1
            If j > 0 Then
                sb.Append(Chr(13) & HttpUtility.HtmlEncode(sq.QueryResult.ValueAsString("LOGIN", j)))
            Else
                sb.Append(HttpUtility.HtmlEncode(sq.QueryResult.ValueAsString("LOGIN", j)))
            End If
        Next
        sb.Append("</td>")

        'Display start/end date of plan and result.
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & sPlanText & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & ePlanText & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & sResultText & "</td>")
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & eResultText & "</td>")
        sb.Append("</tr>")

        sb.Append("<tr>")
        'spacer before in-process graph.
        sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;'><IMG height='8' src='./images/spacer_white.gif' width='" & DateDiff("d", StartDate, pSResult) * Ratio & "' border='0'>")
        'draw inprocess graph
        If sResultText = "" Or eResultText = "" Then
        Else
            'draw
            If ProjectSchedule.data.ValueAsString("CN_PROGRESS") = 100 Then
                If pEResult > pEPlan Then
                    sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & DateDiff("d", StartDate, pEResult) * Ratio - DateDiff("d", StartDate, pSResult) * Ratio & "' border='0'>")
                ElseIf pEResult = pEPlan Then
                    sb.Append("<IMG height='8' src='./images/finishedontime.gif' width='" & DateDiff("d", StartDate, pEResult) * Ratio - DateDiff("d", StartDate, pSResult) * Ratio & "' border='0'>")
                Else
                    sb.Append("<IMG height='8' src='./images/earlyfinished.gif' width='" & DateDiff("d", StartDate, pEResult) * Ratio - DateDiff("d", StartDate, pSResult) * Ratio & "' border='0'>")
                End If
            Else
                If Date.Compare(pEResult, Today()) < 0 Or Date.Compare(pEResult, pEPlan) > 0 Then
                    Dim iProgress As Integer

                    If ProjectSchedule.data.ValueAsInteger("CN_PROGRESS") < 0 Then
                        iProgress = 0
                    Else
                        iProgress = ProjectSchedule.data.ValueAsInteger("CN_PROGRESS")
                    End If

                    Dim sWidth As Integer = DateDiff("d", StartDate, pEResult) * Ratio - DateDiff("d", StartDate, pSResult) * Ratio

                    sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & (sWidth * iProgress) / 100 & "' border='0'>")
                    sb.Append("<IMG height='8' src='./images/delayed2.gif' width='" & sWidth - (sWidth * iProgress) / 100 & "' border='0'>")
                Else
                    sb.Append("<IMG height='8' src='./images/inprogress.gif' width='" & DateDiff("d", StartDate, pEResult) * Ratio - DateDiff("d", StartDate, pSResult) * Ratio & "' border='0'>")
                End If
            End If
        End If

        sb.Append("</td>")
        'End of shedule graph

        sb.Append("</tr>")
        sb.Append("</Table>")

        If coll.Count > 0 And WBSLevel <> 0 Then
            'span branch start
            sb.Append("</div><span class='branch' id='B" & HttpUtility.HtmlEncode(ProjectSchedule.data.ValueAsString("CN_WBS_CODE")) & "'>")
        End If

        For i As Integer = 0 To coll.Count - 1
            DrawBarGraph(sb, coll(i), StartDate, EndDate, MonthDiff, Ratio, WBSLevel + 1)
        Next i

        If coll.Count > 0 And WBSLevel <> 0 Then
            'span branch end
            sb.Append("</span>")
        End If
    End Sub

    ''' <summary>
    ''' Backward startdate and enddate by according to current range.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When start/end date parameter is changed then redraw graph with new version of start/end date.also change the sate/end date value container.
    ''' </remarks>
    Protected Sub ibBack_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibBack.Click
        Try
            If IsDate(txtStartDate.Value) Then
                Dim sDate As Date = txtStartDate.Value
                If IsDate(txtEndDate.Value) Then
                    Dim eDate As Date = txtEndDate.Value
                    Dim ddif As TimeSpan = eDate.Subtract(sDate)
                    edate = sDate.AddDays(-1)
                    sdate = edate.AddDays(-1 * ddif.TotalDays)

                    'Change text box
                    txtStartDate.Value = sDate
                    txtEndDate.Value = edate

                    'Graph drawing
                    Dim MonthDiff As Integer
                    Dim Ratio As Double
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, MonthDiff, Ratio)

                    Dim sb As New StringBuilder(1000)
                    DrawBarGraph(sb, ProjectSchedule, sDate, eDate, MonthDiff + 1, Ratio, 0)

                    LiteralBar.Text = sb.ToString()
                End If
            End If
        Catch ex As Exception
            SmShowAlert(Page, ex, false)
        End Try
    End Sub

    ''' <summary>
    ''' Forward startdate and enddate by according to current range.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When start/end date parameter is changed then redraw graph with new version of start/end date.also change the sate/end date value container.
    ''' </remarks>
    Protected Sub ibForward_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibForward.Click
        Try
            If IsDate(txtStartDate.Value) Then
                Dim sDate As Date = txtStartDate.Value
                If IsDate(txtEndDate.Value) Then
                    Dim eDate As Date = txtEndDate.Value
                    Dim ddif As TimeSpan = eDate.Subtract(sDate)
                    sdate = edate.AddDays(1)
                    edate = sdate.AddDays(ddif.TotalDays)

                    txtStartDate.Value = sDate
                    txtEndDate.Value = edate

                    Dim monthDiff As Integer
                    Dim ratio As double
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, monthDiff, ratio)

                    Dim sb As New StringBuilder(1000)
                    DrawBarGraph(sb, ProjectSchedule, sDate, eDate, monthDiff + 1, ratio, 0)

                    LiteralBar.Text = sb.ToString()
                End If
            End If

        Catch ex As Exception
            SmShowAlert(Page, ex, false)
        End Try
    End Sub

    ''' <summary>
    ''' Set up minimum/maximum date as startdate/enddate of graph range.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When start/end date parameter is changed then redraw graph with new version of start/end date.also change the sate/end date value container.
    ''' </remarks>
    Protected Sub btAll_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btAll.Click
        Dim sdate As Date
        Dim edate As Date

        If ProjectSchedule.data.ValueAsDate("CN_PLAN_START") < ProjectSchedule.data.ValueAsDate("CN_RESULT_START") Then
            If ProjectSchedule.data.ValueAsDouble("CN_PLAN_START") = 0 Then
                sdate = ProjectSchedule.data.Value("CN_RESULT_START")
            Else
                sdate = ProjectSchedule.data.Value("CN_PLAN_START")
            End If
        Else
            If ProjectSchedule.data.ValueAsDouble("CN_RESULT_START") = 0 Then
                sdate = ProjectSchedule.data.Value("CN_PLAN_START")
            Else
                sdate = ProjectSchedule.data.Value("CN_RESULT_START")
            End If
        End If

        If ProjectSchedule.data.ValueAsDate("CN_PLAN_END") > ProjectSchedule.data.ValueAsDate("CN_RESULT_END") Then
            If ProjectSchedule.data.ValueAsDouble("CN_PLAN_END") = 0 Then
                edate = ProjectSchedule.data.Value("CN_RESULT_END")
            Else
                edate = ProjectSchedule.data.Value("CN_PLAN_END")
            End If
        Else
            If ProjectSchedule.data.ValueAsDouble("CN_RESULT_END") = 0 Then
                edate = ProjectSchedule.data.Value("CN_RESULT_END")
            Else
                edate = ProjectSchedule.data.Value("CN_RESULT_END")
            End If
        End If

        txtStartDate.Value = sdate.ToString("d")
        txtEndDate.Value = edate.ToString("d")

        Dim MonthDiff As Integer
        Dim Ratio As Double
        DrawHeader(ProjectSchedule, sdate, edate, ImageWidth, MonthDiff, Ratio)

        Dim sb As New StringBuilder(1000)
        DrawBarGraph(sb, ProjectSchedule, sdate, edate, MonthDiff + 1, Ratio, 0)

        LiteralBar.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' Increment enddate as 1 month.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When start/end date parameter is changed then redraw graph with new version of start/end date.also change the sate/end date value container.
    ''' </remarks>
    Protected Sub btMonth_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btMonth.Click
        Try
            If IsDate(txtStartDate.Value) Then
                Dim sDate As Date = txtStartDate.Value
                If IsDate(txtEndDate.Value) Then
                    Dim eDate As Date = txtEndDate.Value

                    eDate = sDate.AddMonths(1)
                    txtEndDate.Value = eDate

                    Dim monthDiff As Integer
                    Dim ratio As double
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, monthDiff, ratio)

                    Dim sb As New StringBuilder(1000)
                    DrawBarGraph(sb, ProjectSchedule, sDate, eDate, monthDiff + 1, ratio, 0)

                    LiteralBar.Text = sb.ToString()
                End If
            End If

        Catch ex As Exception
            SmShowAlert(Page, ex, false)
        End Try
    End Sub

    ''' <summary>
    ''' Increment enddate as 2 weeks.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When start/end date parameter is changed then redraw graph with new version of start/end date.also change the sate/end date value container.
    ''' </remarks>
    Protected Sub btWeek_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btWeek.Click
        Try
            If IsDate(txtStartDate.Value) Then
                Dim sDate As Date = txtStartDate.Value
                If IsDate(txtEndDate.Value) Then
                    Dim eDate As Date = txtEndDate.Value

                    eDate = sDate.AddDays(14)
                    txtEndDate.Value = eDate

                    Dim monthDiff As Integer
                    Dim ratio As double
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, monthDiff, ratio)

                    Dim sb As New StringBuilder(1000)
                    DrawBarGraph(sb, ProjectSchedule, sDate, eDate, monthDiff + 1, ratio, 0)
                    LiteralBar.Text = sb.ToString()
                End If
            End If

        Catch ex As Exception
            SmShowAlert(Page, ex, false)
        End Try
    End Sub

    ''' <summary>
    ''' Redraw graph with changed startdate.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When start date parameter is changed then redraw graph with new version of startdate.
    ''' </remarks>
    Protected Sub txtStartDate_ServerChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStartDate.ServerChange
        Try
            If IsDate(txtStartDate.Value) Then
                Dim sDate As Date = txtStartDate.Value
                If IsDate(txtEndDate.Value) Then
                    Dim eDate As Date = txtEndDate.Value

                    Dim monthDiff As Integer
                    Dim ratio As double
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, monthDiff, ratio)

                    Dim sb As New StringBuilder(1000)
                    DrawBarGraph(sb, ProjectSchedule, sDate, eDate, monthDiff + 1, ratio, 0)

                    LiteralBar.Text = sb.ToString()
                End If
            End If
        Catch ex As Exception
            SmShowAlert(Page, ex, false)
        End Try
    End Sub

    ''' <summary>
    ''' Redraw graph with changed enddate.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' When end date parameter is changed then redraw graph with new version of enddate.
    ''' </remarks>
    Protected Sub txtEndDate_ServerChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEndDate.ServerChange
        Try
            If IsDate(txtStartDate.Value) Then
                Dim sDate As Date = txtStartDate.Value
                If IsDate(txtEndDate.Value) Then
                    Dim eDate As Date = txtEndDate.Value

                    Dim monthDiff As Integer
                    Dim ratio As double
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, monthDiff, ratio)

                    Dim sb As New StringBuilder(1000)
                    DrawBarGraph(sb, ProjectSchedule, sDate, eDate, monthDiff + 1, ratio, 0)

                    LiteralBar.Text = sb.ToString()
                End If
            End If
        Catch ex As Exception
            SmShowAlert(Page, ex, false)
        End Try
    End Sub

End Class

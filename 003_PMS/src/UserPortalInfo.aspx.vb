#Region " Imports "
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
#End Region

''' <summary>
''' Page that shows, for one user, either the list of tasks assigned to them or their profile card,
''' depending on the "key" query value. Each task row carries editable progress and actual-date
''' inputs plus hidden object and class id cells. Posted values come back through lbnSubmit, which
''' writes them to the task table and then rebuilds the list. Page_Load must set the fields below
''' before any render helper runs.
''' </summary>
Public Class UserPortalInfo
    Inherits System.Web.UI.Page

#Region "Declarations"
    ''' <summary>
    ''' Taken from SessionUtility on each load. Every metadata lookup, query and update in the
    ''' render methods and the submit handler goes through it.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' User whose data is shown. Page_Load resolves it as either the logged-on user or the user
    ''' named by the "uid" query value, and ShowUserInfo reads its fields.
    ''' </summary>
    Protected SelectedUser As SmApplic.ISmObject
    ''' <summary>
    ''' Set by ShowTasks only when SelectedMenu isn't 9. Its ObjectId then narrows the task query to
    ''' that one project.
    ''' </summary>
    Private ProjectObject As SmApplic.ISmObject

    ''' <summary>
    ''' Numeric code of the chosen view, derived from itemKey. ShowTasks reads it, so it must be set
    ''' before that call: 9 means tasks across all projects, and any other value means one project's
    ''' tasks, parsed from the key.
    ''' </summary>
    Protected SelectedMenu As Integer
    Protected WithEvents lbnSubmit As System.Web.UI.WebControls.LinkButton
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Translated alert texts, filled on every load. Being Protected, they are reachable from the
    ''' page markup.
    ''' </summary>
    Protected sAlertMsg1, sAlertMsg2 As String
    Protected WithEvents tblList As System.Web.UI.WebControls.Table
    ''' <summary>
    ''' Value of the "key" query parameter, defaulting to "ALLTASKS". Named keys select a view
    ''' directly. Otherwise the first letter picks the view and the remaining characters are an
    ''' object id; for example, "S77" means project 77.
    ''' </summary>
    Protected itemKey As String
    ''' <summary>
    ''' Numeric id of the user whose tasks are listed. It is concatenated into the task query's
    ''' filters and into the view-option links, so both tabs keep showing the same user.
    ''' </summary>
    Protected UserId As Integer
    Protected WithEvents tblOption As System.Web.UI.WebControls.Table
    ''' <summary>
    ''' Value of the "vo" query parameter. Empty or absent means only tasks with progress below 100
    ''' are listed, while "a" lists all tasks.
    ''' </summary>
    Protected ViewOption As String
#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Resolves the session, the target user and the permission check, then, on the first request
    ''' only, dispatches on itemKey to a renderer. On a postback it only records itemKey in view
    ''' state. The list is then rebuilt by lbnSubmit_Click, which the page raises after Load. Any
    ''' exception becomes an alert and ends the postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These three headers keep the browser from reusing a cached copy, so each visit shows the
        ' current progress and date values from the database.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")
        Try
            SmSession = SessionUtility.SmSession

            '禁止调整进度－－％1
            sAlertMsg1 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLALERTMSG1", "assignable progress ratio is not available.")
            '开始日期早于结束日期，请更正！
            'Def = Actual End Date is earlier than Actual Start Date. Please, Correct this.
            sAlertMsg2 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLALERTMSG2", "Actual End Date is earlier than Actual Start Date. Please, Correct this.")
            SmSession = SessionUtility.SmSession
            ' An absent "uid" makes QueryString return Nothing, and VB string equality treats
            ' Nothing as "". Either way the logged-on user views their own data.
            If Request.QueryString("uid") = "" Then
                UserId = SmSession.UserMetaInfo.UserId
                SelectedUser = SmSession.UserMetaInfo.User
            Else
                ' The string is converted implicitly to Integer. A non-numeric uid throws here,
                ' and the Catch below turns it into an alert.
                UserId = Request.QueryString("uid")
                ' The user record is looked up by the class id of "Users" plus the numeric id. If
                ' nothing is found, the check that follows stops the page.
                SelectedUser = SmSession.UserMetaInfo.GetUserObject(SmSession.MetaInfo.SmClassByName("Users").ClassId, CInt(Request.QueryString("uid")))
            End If

            If SelectedUser Is Nothing Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "COMMON.MSG1", "Can't retrieve object."))
            End If
            ' Another user's tasks and card are shown only to a user allowed to view that user.
            If UserId <> SmSession.UserMetaInfo.UserId AndAlso Not MyPMSModule.CheckAuthorization(SmSession, SelectedUser, "View") Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' As with uid, a missing key compares equal to "", so an absent or empty key shows all
            ' tasks.
            itemKey = Request.QueryString("key")
            If itemKey = "" Then
                itemKey = "ALLTASKS"
            End If

            ' An absent "vo" stays Nothing, which ShowTasks' comparisons with "" treat the same as
            ' an empty value.
            ViewOption = Request.QueryString("vo")
            
            ' Rendering happens only on the first request. On a postback the submit handler
            ' rebuilds the list after saving.
            If IsPostBack = False Then
                If itemKey Is Nothing Then
                    itemKey = Me.ViewState("itemKey")
                End If
                ' Named keys are matched before the prefix rules, so "PROJECTS" never falls into
                ' the "P" branch. For example, "ALLTASKS" gives menu 9 with all tasks, "T12" gives
                ' menu 4 with that scope's tasks, and "P1024" gives menu 5 for project 1024. The
                ' remaining named keys only set SelectedMenu and render nothing here.
                Select Case itemKey
                    Case "ALLTASKS"
                        SelectedMenu = 9
                        ShowTasks(itemKey, ViewOption)
                    Case "USER"
                        SelectedMenu = 1
                        ShowUserInfo()
                    Case "PROJECTS"
                        SelectedMenu = 2
                    Case "RPROJECTS"
                        SelectedMenu = 3
                    Case "SENDMSG"
                        SelectedMenu = 6
                    Case "SMARTBOX"
                        SelectedMenu = 7
                    Case "EMAIL"
                        SelectedMenu = 8
                    Case Else
                        ' SelectedMenu must be 4 before ShowTasks runs, because ShowTasks then
                        ' strips the first letter of the key itself and loads that project.
                        If Left(itemKey, 1) = "S" Or Left(itemKey, 1) = "T" Then
                            SelectedMenu = 4
                            ShowTasks(itemKey, ViewOption)
                        End If
                        ' Only a "P" key resolves the class id, from the leaf class name returned
                        ' by GetRealName, so an "R" key passes ClassId 0. Mid(itemKey, 2) is
                        ' converted to Long for the ObjectId parameter; for example, "P1024" gives
                        ' 1024, and a non-numeric rest throws.
                        If Left(itemKey, 1) = "R" Or Left(itemKey, 1) = "P" Then
                            Dim ClassId As Integer
                            If Left(itemKey, 1) = "P" Then
                                ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
                            End If
                            ShowProjectInfo(ClassId, Mid(itemKey, 2))
                            SelectedMenu = 5
                        End If
                End Select
            Else
                ' Keeps the key in view state across postbacks.
                Me.ViewState("itemKey") = itemKey
            End If
        Catch ex As Exception
            ' Errors are not rethrown. The user sees a translated alert, and EndFailedPostBack is
            ' then applied to the page.
            MyPMSModule.SmShowAlert(Page, ex, False)
            MyPMSModule.EndFailedPostBack(Page)
        End Try
    End Sub

    Private Sub ShowProjectInfo(ByVal ClassId As Integer, ByVal ObjectId As Long)

    End Sub

    ''' <summary>
    ''' Fills tblOption with the two view tabs, then fills tblList with a header row and one row per
    ''' task assigned to UserId, each task at its latest revision. It ends by registering a script
    ''' that carries the row count. ObjectId is parsed only when SelectedMenu isn't 9, and ViewOpt
    ''' decides both the active tab and whether completed tasks are filtered out.
    ''' </summary>
    Private Sub ShowTasks(ByVal ObjectId As String, Optional ByVal ViewOpt As String = "")
        Dim RelUserRow, ParentRow As TableRow
        Dim cell, CellTitl As TableCell
        Dim QueryStr As String
        Dim recLen As Integer
        Dim i As Integer
        Dim RelClassId As Integer
        Dim j As Long
        Dim ClassId As Integer

        '--- Option to view ---------------
        Dim optrw As New TableRow
        ' Tab row layout: a spacer, a left-edge cell, the first link, another left-edge cell, the
        ' second link, and a 100% filler cell that pushes the tabs to the left.
        optrw.Height = Unit.Pixel(20)
        Dim optcell As New TableCell
        optcell.Wrap = False
        optcell.Width = Unit.Pixel(8)
        optrw.Cells.Add(optcell)
        optcell = New TableCell
        optcell.Wrap = False
        optcell.Width = Unit.Pixel(5)
        ' The empty view option lights the first tab, using tabLeftOn and mnuon, and "a" lights
        ' the second. Any other vo value leaves both tabs in their off classes.
        If ViewOpt = "" Then
            optcell.Attributes.Add("class", "tabLeftOn")
        Else
            optcell.Attributes.Add("class", "tabOff")
        End If
        optrw.Cells.Add(optcell)
        optcell = New TableCell
        ' The link drops "vo", so following it gives the unfinished-only view for the same user
        ' and key. itemKey is URL-encoded because it comes straight from the query string.
        optcell.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & HttpUtility.UrlEncode(itemKey) & "'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD2", "View not completed tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
        optcell.Wrap = False
        If ViewOpt = "" Then
            optcell.Attributes.Add("class", "mnuon")
        Else
            optcell.Attributes.Add("class", "mnuoff")
        End If
        optrw.Cells.Add(optcell)
        optcell = New TableCell
        optcell.Wrap = False
        optcell.Width = Unit.Pixel(5)
        If ViewOpt = "a" Then
            optcell.Attributes.Add("class", "tabLeftOn")
        Else
            optcell.Attributes.Add("class", "tabOff")
        End If
        optrw.Cells.Add(optcell)
        optcell = New TableCell
        ' Same link, but with vo=a, which lists tasks of any progress.
        optcell.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & HttpUtility.UrlEncode(itemKey) & "&vo=a'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD1", "View all tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
        optcell.Wrap = False
        If ViewOpt = "a" Then
            optcell.Attributes.Add("class", "mnuon")
        Else
            optcell.Attributes.Add("class", "mnuoff")
        End If
        optrw.Cells.Add(optcell)
        optcell = New TableCell
        optcell.Width = Unit.Percentage(100)
        optrw.Cells.Add(optcell)
        tblOption.Rows.Add(optrw)
        '-----------------------------------------------------------------------
        If SelectedMenu <> 9 Then
            ' The characters after the first letter are the project object id, converted to Long;
            ' for example, "S77" gives j = 77. A non-numeric rest throws, and the caller's Catch
            ' reports it.
            j = Mid(ObjectId, 2)
            ' Only an "S" key resolves the leaf project class id, so a "T" key calls
            ' RetrieveObject with ClassId 0.
            If Left(ObjectId, 1) = "S" Then
                ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
            End If
            ' The project is loaded here because its ObjectId is needed twice in the SQL below.
            ProjectObject = SmSession.ObjectStore.RetrieveObject(ClassId, j)
            If ProjectObject Is Nothing Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.ALERTMSG1", "Failed to create project object. Please, retry."))
            End If
        End If
        'ShowTable
        RelClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        '--- Title ------------------------------------------------------------------
        tblList.Style.Add("table-layout", "scroll")
        ' Attaches an HTML component file to the table through the CSS behavior property.
        tblList.Style.Add("behavior", "url(behavior/sort2.htc)")
        ' The header holds 14 cells in this order: icon, WBS code, name, status, progress, actual
        ' start, actual end, participation, duration, plan start, plan end, parent, object id and
        ' class id. Each data row below appends its cells in the same order, so reordering one
        ' side requires the same change on the other.
        RelUserRow = New TableRow
        RelUserRow.Height = Unit.Pixel(20)
        ' This empty, zero-width header cell sits above the status icon and save/cancel buttons of
        ' each row.
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(""))
        cell.Width = Unit.Pixel(0)
        cell.Wrap = False
        cell.CssClass = "head"
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD14", "WBS Code")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD2", "Task Name")))
        cell.Width = Unit.Pixel(200)
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD3", "Status")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD8", "Progress Ratio")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD9", "Actual Start Date")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD10", "Actual End Date")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD4", "Participation Ratio")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD5", "Duration")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD6", "Plan Start Date")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD7", "Plan End Date")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD11", "Parent Schedule")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        ' The Object ID and Class ID columns are hidden with display:none but stay in every row,
        ' so each row keeps the ids of its task.
        cell.Style.Add("display", "none")
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD12", "Object ID")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        cell = New TableCell
        cell.Style.Add("display", "none")
        cell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD13", "Class ID")))
        cell.Wrap = False
        cell.CssClass = "head"
        cell.Style.Add("letter-spacing", "-0.1em")
        RelUserRow.Cells.Add(cell)
        tblList.Rows.Add(RelUserRow)

        '--- Content start ------------------------------------------------------------

        Dim myQuery As SmApplic.ISmSimpleQuery

        ' The query runs directly against the database using the SELECT text built below, not
        ' through object retrieval.
        myQuery = SmSession.ObjectStore.NewSimpleQuery()
        myQuery.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase
        ' Alias a is the task-user link, giving the task id and participation rate. Alias b holds
        ' the task attributes, and d supplies the parent task's name as par_task_name. The
        ' identifier and name columns use the names returned by GetRealName.
        QueryStr = "select a.cn_task_id,"
        QueryStr = QueryStr & "a.cn_prate,"
        QueryStr = QueryStr & "b." & GetRealName(SmSession, "PMS_ID") & ","
        QueryStr = QueryStr & "b.class_id,"
        QueryStr = QueryStr & "b." & GetRealName(SmSession, "PMS_NAME") & ","
        QueryStr = QueryStr & "b.cn_wbs_code,"
        QueryStr = QueryStr & "b.cn_term,"
        QueryStr = QueryStr & "b.cn_progress,"
        QueryStr = QueryStr & "b.cn_plan_start,"
        QueryStr = QueryStr & "b.cn_plan_end,"
        QueryStr = QueryStr & "b.cn_result_start,"
        QueryStr = QueryStr & "b.cn_result_end,"
        QueryStr = QueryStr & "d." & GetRealName(SmSession, "PMS_NAME") & " as par_task_name"
        QueryStr = QueryStr & " from pms_taskuser a,"
        ' Derived table b first takes, per task identifier, the highest revision among the tasks
        ' linked to this user, then joins tn_pms back on identifier plus revision. If a user is
        ' linked to revisions 2 and 3 of one task, only the revision 3 row survives, so each task
        ' is listed once.
        QueryStr = QueryStr & " (select xx.object_id, xx." & GetRealName(SmSession, "PMS_ID") & ", xx.class_id, xx." & GetRealName(SmSession, "PMS_NAME") & ", "
        QueryStr = QueryStr & " xx.cn_wbs_code, xx.cn_term, xx.cn_progress, xx.cn_plan_start , xx.cn_plan_end, "
        QueryStr = QueryStr & " xx.cn_result_start, xx.cn_result_end, xx.Revision, xx.cn_project_id"
        QueryStr = QueryStr & " from tn_pms xx,"
        QueryStr = QueryStr & " (select max(revision) revision, " & GetRealName(SmSession, "PMS_ID") & " from pms_taskuser f, tn_pms g"
        QueryStr = QueryStr & " Where f.cn_reluser_id = " & UserId
        QueryStr = QueryStr & " and f.cn_task_id = g.object_id"
        ' In per-project mode, the project filter is also applied inside the max-revision
        ' subquery, so the latest revision is chosen among that project's tasks only.
        If SelectedMenu <> 9 Then
            QueryStr = QueryStr & " and g.cn_project_id = " & ProjectObject.ObjectId
        End If
        QueryStr = QueryStr & " group by " & GetRealName(SmSession, "PMS_ID") & ") yy"
        QueryStr = QueryStr & " Where xx." & GetRealName(SmSession, "PMS_ID") & " = yy." & GetRealName(SmSession, "PMS_ID")
        QueryStr = QueryStr & " and xx.revision = yy.revision) b,"
        ' pms_tree links each task (son_object_id) to its parent (par_object_id). These are inner
        ' joins, so a task with no parent link, or whose project row is missing from the Projects
        ' table, is not listed.
        QueryStr = QueryStr & " pms_tree c,"
        QueryStr = QueryStr & " tn_pms d,"
        QueryStr = QueryStr & " " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " e"

        QueryStr = QueryStr & " where a.cn_reluser_id = " & UserId
        QueryStr = QueryStr & " and a.cn_task_id = b.object_id"
        QueryStr = QueryStr & " and b.object_id = c.son_object_id"
        QueryStr = QueryStr & " and c.par_object_id = d.object_id"
        QueryStr = QueryStr & " and b.cn_project_id = e.object_id"
        If SelectedMenu <> 9 Then
            QueryStr = QueryStr & " and b.cn_project_id = " & ProjectObject.ObjectId
        End If
        ' The unfinished-only view drops tasks whose progress has reached 100.
        If ViewOpt = "" Then
            QueryStr = QueryStr & " and b.cn_progress < 100"
        End If
        ' Rows are ordered by WBS code, and the loop index i, which follows this order, is also
        ' the suffix of every input and button id in the row.
        QueryStr = QueryStr & " order by b.cn_wbs_code"

        myQuery.SelectStatement = QueryStr
        myQuery.Run()
        ' recLen sets the loop bound and is reported in the startup script, including 0 when
        ' nothing matched.
        recLen = myQuery.QueryResult.RecordCount

        If recLen > 0 Then
            ' The current time is taken once, so every row's overdue test compares against the
            ' same moment.
            Dim NowDate As Date = Date.Now
            Dim PlnStartDate, PlnEndDate, rsltStartDate, rsltEndDate As Date
            Dim strCheck, stat As String
            Dim ratio As Double
            Dim fltActualStartDate As String
            Dim intActualStartDay As Long
            For i = 0 To recLen - 1
                ' These are the per-row save and cancel image buttons, hidden at first. Their ids
                ' carry the row index, and their click handlers receive i so the script can
                ' address that row's inputs.
                strCheck = "<img src='images/btn_iSave.gif' width='18' height='18' id='btnSave" & i & "' name='btnSave" & i & "' onclick='fnSave(" & i & ")' align='absmiddle' style='display:none;cursor:hand'><img src='images/btn_iCancel.gif' width='18' height='18' id='btnCancel" & i & "' name='btnCancel" & i & "' onclick='fnCancel(" & i & ")' align='absmiddle' hspace='1' style='display:none;cursor:hand'>"
                ' Progress picks the branch: exactly 0 means Not Started, any other value below
                ' 100 means In Progress, and 100 or more means Completed.
                ratio = myQuery.QueryResult.Value("CN_PROGRESS", i)

                ' Each date is first tested as a string. When no string is returned, the Date
                ' stays Nothing, which is Date.MinValue, and later "= Nothing" checks and
                ' comparisons rely on that. Otherwise the value from ValueAsDate is turned into a
                ' Date by FromOADate.
                If Nothing IsNot myQuery.QueryResult.ValueAsString("CN_PLAN_START", i) Then PlnStartDate = Date.FromOADate(myQuery.QueryResult.ValueAsDate("CN_PLAN_START", i)) Else PlnStartDate = Nothing
                If Nothing IsNot myQuery.QueryResult.ValueAsString("CN_PLAN_END", i) Then PlnEndDate = Date.FromOADate(myQuery.QueryResult.ValueAsDate("CN_PLAN_END", i)) Else PlnEndDate = Nothing
                If Nothing IsNot myQuery.QueryResult.ValueAsString("CN_RESULT_START", i) Then rsltStartDate = Date.FromOADate(myQuery.QueryResult.ValueAsDate("CN_RESULT_START", i)) Else rsltStartDate = Nothing
                If Nothing IsNot myQuery.QueryResult.ValueAsString("CN_RESULT_END", i) Then rsltEndDate = Date.FromOADate(myQuery.QueryResult.ValueAsDate("CN_RESULT_END", i)) Else rsltEndDate = Nothing

                RelUserRow = New TableRow
                RelUserRow.Height = Unit.Pixel(20)
                RelUserRow.BackColor = Color.FromName("white")
                RelUserRow.Attributes.Add("onclick", "fnClickEdit()")
                RelUserRow.Attributes.Add("ondblclick", "fnShowAttrib()")
                ' For a not-started task, the icon is green when no plan start exists, red when
                ' the plan start has already passed, and green otherwise. For example, a plan
                ' start two days ago with progress 0 gives red.
                If ratio = 0 Then
                    If myQuery.QueryResult.ValueAsString("CN_PLAN_START", i) Is Nothing Then
                        '--- Status icon ---
                        cell = New TableCell
                        cell.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & strCheck))
                        cell.CssClass = "off"
                        cell.Wrap = False
                        RelUserRow.Cells.Add(cell)
                        '-------------------
                    ElseIf NowDate > PlnStartDate Then
                        '--- Status icon ---
                        cell = New TableCell
                        cell.Controls.Add(New LiteralControl("<img src='images/treeimages/red.gif' width='16' height='16' border='0' align='absmiddle'>" & strCheck))
                        cell.CssClass = "off"
                        cell.Wrap = False
                        RelUserRow.Cells.Add(cell)
                        '-------------------
                    Else
                        '--- Status icon ---
                        cell = New TableCell
                        cell.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & strCheck))
                        cell.CssClass = "off"
                        cell.Wrap = False
                        RelUserRow.Cells.Add(cell)
                        '-------------------
                    End If
                    '--- WBS Code ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString("CN_WBS_CODE", i))))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- Task name ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i))))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- Status ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl("Not Started"))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                ElseIf ratio < 100 Then
                    ' An in-progress task is green only while the current time is before the plan
                    ' end. A missing plan end leaves PlnEndDate at MinValue, so such a task always
                    ' shows red.
                    If NowDate < PlnEndDate Then
                        '--- Status icon ---
                        cell = New TableCell
                        cell.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & strCheck))
                        cell.CssClass = "off"
                        cell.Wrap = False
                        RelUserRow.Cells.Add(cell)
                        '-------------------
                    Else
                        '--- Status icon ---
                        cell = New TableCell
                        cell.Controls.Add(New LiteralControl("<img src='images/treeimages/red.gif' width='16' height='16' border='0' align='absmiddle'>" & strCheck))
                        cell.CssClass = "off"
                        cell.Wrap = False
                        RelUserRow.Cells.Add(cell)
                        '-------------------
                    End If
                    '--- WBS Code ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString("CN_WBS_CODE", i))))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- Task name ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i))))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- Status ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl("In Progress"))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                ElseIf ratio >= 100 Then

                    '--- Status icon ---
                    cell = New TableCell
                    ' A completed task always shows the green icon, whatever its dates.
                    cell.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & strCheck))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- WBS Code ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString("CN_WBS_CODE", i))))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- Task name ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i))))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------
                    '--- Status ---
                    cell = New TableCell
                    cell.Controls.Add(New LiteralControl("Completed"))
                    cell.CssClass = "off"
                    cell.Wrap = False
                    RelUserRow.Cells.Add(cell)
                    '-------------------

                End If

                '--- Progress Ratio ---
                cell = New TableCell
                ' The progress input is named ratio plus the row index. maxlength 3 allows values
                ' up to "100", and changes call fnProgressChange with the row index.
                cell.Controls.Add(New LiteralControl("<input type='text' id='ratio" & i & "' name='ratio" & i & "' value='" & myQuery.QueryResult.ValueAsString("CN_PROGRESS", i) & "' onchange='fnProgressChange(" & i & ")' maxlength='3' class='udtoff'>"))
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Actual Start Date ---
                cell = New TableCell
                ' When there is no actual start, the input's value is a single space. The submit
                ' handler trims it to "" and writes null. Otherwise the value is yyyy-MM-dd, the
                ' form the SQL Server branch converts with style 120.
                If rsltStartDate = Nothing Then
                    ' The input is readonly, so the date can only be set through the calendar
                    ' image, which passes the input's id to fnSetDate.
                    cell.Controls.Add(New LiteralControl("<input type='text' id='asdate" & i & "' name='asdate" & i & "' value=' ' onpropertychange='fnCheckDate(" & i & ")' class='udtoff' readonly><img id='sCal" & i & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('asdate" & i & "') style='display:none;cursor:hand'>"))
                Else
                    cell.Controls.Add(New LiteralControl("<input type='text' id='asdate" & i & "' name='asdate" & i & "' value='" & Format(rsltStartDate, "yyyy-MM-dd") & "' onpropertychange='fnCheckDate(" & i & ")' class='udtoff' readonly><img id='sCal" & i & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('asdate" & i & "') style='display:none;cursor:hand'>"))
                End If

                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Actual End Date -- 
                cell = New TableCell
                ' Actual end follows the same rules as actual start, with aedate and eCal ids.
                ' Both inputs call fnCheckDate with the row index when their value changes.
                If rsltEndDate = Nothing Then
                    cell.Controls.Add(New LiteralControl("<input type='text' id='aedate" & i & "' name='aedate" & i & "' value=' ' onpropertychange='fnCheckDate(" & i & ")' class='udtoff' readonly><img id='eCal" & i & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('aedate" & i & "') style='display:none;cursor:hand'>")) 
                Else
                    cell.Controls.Add(New LiteralControl("<input type='text' id='aedate" & i & "' name='aedate" & i & "' value='" & Format(rsltEndDate, "yyyy-MM-dd") & "' onpropertychange='fnCheckDate(" & i & ")' class='udtoff' readonly><img id='eCal" & i & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('aedate" & i & "') style='display:none;cursor:hand'>")) 
                End If

                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Participation Ratio ---
                cell = New TableCell
                ' Participation rate and duration are written as the raw strings returned by the
                ' query.
                cell.Controls.Add(New LiteralControl(myQuery.QueryResult.ValueAsString("CN_PRATE", i)))
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Duration ---
                cell = New TableCell
                cell.Controls.Add(New LiteralControl(myQuery.QueryResult.ValueAsString("CN_TERM", i)))
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Plan Start Date ---
                cell = New TableCell
                ' A missing plan date leaves Date.MinValue, which shows as a blank cell instead of
                ' a formatted date.
                If PlnStartDate = Nothing Then
                    cell.Controls.Add(New LiteralControl(" "))
                Else
                    cell.Controls.Add(New LiteralControl(Format(PlnStartDate, "yyyy-MM-dd")))
                End If
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Plan End Date --- 
                cell = New TableCell
                If PlnEndDate = Nothing Then
                    cell.Controls.Add(New LiteralControl(" "))
                Else
                    cell.Controls.Add(New LiteralControl(Format(PlnEndDate, "yyyy-MM-dd")))
                End If
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Parent Schedule ---
                cell = New TableCell
                ' Parent task name, taken from the pms_tree join through alias d and HTML-encoded.
                cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(myQuery.QueryResult.ValueAsString("PAR_TASK_NAME", i))))
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Object ID ---
                cell = New TableCell
                cell.Style.Add("display", "none")
                ' cn_task_id from the link table, which the join makes equal to the task's
                ' object_id.
                cell.Controls.Add(New LiteralControl(myQuery.QueryResult.ValueAsString("CN_TASK_ID", i)))
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------
                '--- Class ID ---
                cell = New TableCell
                cell.Style.Add("display", "none")
                ' The task's class id, kept hidden alongside the object id.
                cell.Controls.Add(New LiteralControl(myQuery.QueryResult.ValueAsString("CLASS_ID", i)))
                cell.CssClass = "off"
                cell.Wrap = False
                RelUserRow.Cells.Add(cell)
                '-------------------

                tblList.Rows.Add(RelUserRow)
            Next
        End If

        ' The startup script defines strNumber as the translated count label followed by recLen,
        ' and assigns window.onload so fnSetCount runs once the page has loaded.
        Page.RegisterStartupScript("SmScript", "<script language='javascript'>var strNumber = '" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLMSG1", "Number of Items :") & " " & recLen & "';window.onload = function fnOnload() {fnSetCount();}</script>")


    End Sub

    ''' <summary>
    ''' Builds a two-column label/value table for SelectedUser. It starts with an empty banner row,
    ''' followed by login, name, title, division, skill group, skill, sub skill group, sub skill and
    ''' additional skill. Only the first data row sets the 20%/80% column widths, and later rows
    ''' follow those columns. Every value is HTML-encoded before display.
    ''' </summary>
    Private Sub ShowUserInfo()
        Dim UserInfoRow As TableRow
        Dim TitleCell, UserInfoCell As TableCell

        tblList.Width = Unit.Percentage(100)

        UserInfoRow = New TableRow

        ' The first row is an empty td2 cell spanning both columns.
        UserInfoCell = New TableCell
        UserInfoCell.ColumnSpan = 2
        UserInfoCell.Height = Unit.Pixel(28)
        UserInfoCell.CssClass = "td2"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Width = Unit.Percentage(20)
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLLOGONID", "Logon ID")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Width = Unit.Percentage(80)
        ' The login value is read from the user record as a string and encoded before display.
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("LOGIN"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLNAME", "Name")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("FIRST_NAME"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLTITLE", "Title")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("USER_TITLE"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLDIVISION", "Division")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("USER_DIVISION"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSKILLGROUP", "SkillGroup")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("CN_SKILL_CATEGORY1"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSKILL", "Skill")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("CN_SKILL_CATEGORY2"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSUBSKILLGROUP", "Sub SkillGroup")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        ' The sub-skill fields are read only when the user record's headers contain them. A DBNull
        ' value leaves the cell empty instead of being encoded.
        If SelectedUser.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY1") Then
            If Not IsDBNull(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY1")) Then _
                UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY1"))
        End If
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLSUBSKILL", "Sub Skill")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        ' Same existence and DBNull guard as the sub skill group row.
        If SelectedUser.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY2") Then
            If Not IsDBNull(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY2")) Then _
                UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY2"))
        End If
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)

        UserInfoRow = New TableRow
        UserInfoRow.Height = Unit.Pixel(26)

        TitleCell = New TableCell
        TitleCell.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERS.LBLADDITIONALSKILL", "Additional Skill")
        TitleCell.CssClass = "td3"
        UserInfoRow.Cells.Add(TitleCell)

        UserInfoCell = New TableCell
        UserInfoCell.Text = HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("CN_ADDITIONAL_SKILL"))
        UserInfoCell.CssClass = "td4"
        UserInfoRow.Cells.Add(UserInfoCell)
        tblList.Rows.Add(UserInfoRow)
    End Sub
    ''' <summary>
    ''' Saves one task row posted back by the client. It reads hidden form fields for ids, progress
    ''' and dates, normalizes them, checks the Update right, builds a dialect-specific UPDATE, and
    ''' commits it. It then runs Update_Cost and Propagation2 on the reloaded object. Because
    ''' Page_Load skips rendering on postback, this handler must rebuild the task list itself.
    ''' </summary>
    Private Sub lbnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnSubmit.Click
        Try
            Dim ObjectId, ClassId, AsDate, AeDate, sqlstr As String
            Dim obj As SmApplic.ISmObject

            ' Request.Form returns Nothing for an absent field. For the three fields trimmed
            ' below, that makes Trim throw, and the Catch turns it into an alert.
            ObjectId = Request.Form("ObjectId")
            ClassId = Request.Form("ClassId")
            Dim newRatio As String = Request.Form("newRatio").Trim
            AsDate = Request.Form("newAsDate").Trim
            AeDate = Request.Form("newAeDate").Trim

            Dim PMSTable, UpdateSQL As String
            PMSTable = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

            ' An empty progress becomes 0. Parsing and reformatting with the invariant culture
            ' gives a dot-decimal number regardless of server locale; for example, "075" becomes
            ' "75" and "12.5" stays "12.5". Text that isn't a number throws.
            If newRatio = "" Then newRatio = "0"
            newRatio = Double.Parse(newRatio, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' After CInt and CShort, the ids hold only a number. A value outside the Short range,
            ' -32768 to 32767, for the class id throws an overflow error.
            ObjectId = CInt(ObjectId).ToString()
            ClassId = CShort(ClassId).ToString()
            ' The posted task is written only for a user allowed to update it.
            If Not MyPMSModule.CheckAuthorization(SmSession, SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId), "Update") Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            ' Single quotes are doubled because both dates are placed inside SQL string literals
            ' below.
            AsDate = AsDate.Replace("'", "''")
            AeDate = AeDate.Replace("'", "''")
            ' Only SQL Server and Oracle have branches here, and each writes the same three
            ' columns for the same OBJECT_ID and CLASS_ID.
            Select Case SmSession.Database.DatabaseType
                Case DatabaseTypeEnum.dbtMSSQLServer ' MS SQL Server
                    ' An empty date becomes SQL null and clears the column. A yyyy-MM-dd string,
                    ' as the row inputs produce it, is wrapped as CONVERT(datetime, '...', 120).
                    If AsDate = "" Then AsDate = "null" Else AsDate = "CONVERT(datetime, '" & AsDate & "', 120)"
                    If AeDate = "" Then AeDate = "null" Else AeDate = "CONVERT(datetime, '" & AeDate & "', 120)"

                    UpdateSQL = "UPDATE " & PMSTable & " SET CN_PROGRESS = " & newRatio & ", CN_RESULT_START = " & AsDate & ", CN_RESULT_END = " & AeDate
                    UpdateSQL = UpdateSQL & " WHERE OBJECT_ID = " & ObjectId & " AND CLASS_ID = " & ClassId

                Case DatabaseTypeEnum.dbtOracle ' Oracle
                    ' to_date with a single argument parses by the Oracle session's default date
                    ' format.
                    If AsDate = "" Then AsDate = "null" Else AsDate = "to_date('" & AsDate & "')"
                    If AeDate = "" Then AeDate = "null" Else AeDate = "to_date('" & AeDate & "')"

                    UpdateSQL = "UPDATE " & PMSTable & " SET CN_PROGRESS = " & newRatio & ", CN_RESULT_START = " & AsDate & ", CN_RESULT_END = " & AeDate
                    UpdateSQL = UpdateSQL & " WHERE OBJECT_ID = " & ObjectId & " AND CLASS_ID = " & ClassId
            End Select
            ' The update is committed before the object is re-read, so RetrieveObject, Update_Cost
            ' and Propagation2 all see the new progress and dates.
            SmSession.DatabaseConnection.ExecSQL3(UpdateSQL)
            SmSession.DatabaseConnection.TransactionCommit()

            obj = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)
            Update_Cost(SmSession, obj)
            Propagation2(SmSession, obj, obj.ClassId)

            ' The view is re-derived from the query string with the same defaults as Page_Load.
            ' Only ALLTASKS and S- or T-prefixed keys rebuild the task list; other keys render
            ' nothing on this postback.
            itemKey = Request.QueryString("key")
            If itemKey = "" Then
                itemKey = "ALLTASKS"
            End If

            ViewOption = Request.QueryString("vo")
            Select Case itemKey
                Case "ALLTASKS"
                    SelectedMenu = 9
                    ShowTasks(itemKey, ViewOption)
                Case Else
                    If Left(itemKey, 1) = "S" Or Left(itemKey, 1) = "T" Then
                        SelectedMenu = 4
                        ShowTasks(itemKey, ViewOption)
                    End If

            End Select
            '---------------------------------------
        Catch ex As Exception
            ' Unlike Page_Load, this handler only shows the alert and does not call
            ' EndFailedPostBack.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class

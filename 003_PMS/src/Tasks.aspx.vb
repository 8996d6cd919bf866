Imports PMS.MyPMSModule
Imports SmarTeam.Std.Foundation
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Configuration.ConfigurationSettings

''' <summary>
''' Shows, for one user and one project, every task row the user is linked to, with its parent task,
''' dates, duration and progress. Page_Load reads the project id, user id and breadcrumb text from
''' the query string. It compares the result of oLC.IsItOK with a fixed token and stops on a
''' mismatch. It then sets localized labels, emits a startup script that relabels the table headers,
''' and runs a database-specific SQL join. The rows are copied into dtTasks, bound to rptTasks, and
''' followed by the user's name and a row total. Any exception inside the load is handed to
''' MyPMSModule.SmShowAlert instead of escaping the page.
''' </summary>
Public Class Tasks
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from SessionUtility at load. It is used for the IsItOK check, the metadata lookups,
    ''' the query object and the user lookup.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Rebuilt on every load. Its column order must match the index assignments in Page_Load's row
    ''' loop.
    ''' </summary>
    Protected dtTasks As DataTable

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
    ''' All work sits in one Try. A failure at any step, including a bad query-string value, skips
    ''' the remaining steps. Labels already set keep their values.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            Dim sArguments As System.Collections.Specialized.NameValueCollection = Request.QueryString
            ' Implicit String-to-Integer conversion. An absent parameter (Nothing) becomes 0, and
            ' a non-numeric value throws InvalidCastException, which reaches the Catch below. For
            ' example, "42" gives 42.
            Dim iProjectObjectId As Integer = sArguments.Get("ProjectObjectId")
            Dim iUserObjectId As Integer = sArguments.Get("uid")
            Dim sNavigator As String = sArguments.Get("nb")
            Dim oLC As New LC
            Dim oNlsUtility As New SmarTeam.Std.Foundation.NlsUtility
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' Only the exact return value "iTiSoK" lets the page continue. Any other string is
            ' appended to the translated error text and thrown.
            Dim strReturn As String = oLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strReturn <> "iTiSoK" Then
                Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & strReturn)
            End If
            Me.lblPageSubject.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.PAGESUBJECT", "Task Infomation")
            ' The navigation label starts with the same translated title as the subject label and
            ' may be prefixed just below.
            Me.lblPageNav.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.PAGESUBJECT", "Task Infomation")
            ' In VB a Nothing string compares equal to "", so a missing nb parameter also skips
            ' the prefix.
            If sNavigator <> "" Then
                ' The breadcrumb comes from the query string, so it is HTML-encoded before
                ' display. For example, nb=Projects gives "Projects>Task Infomation" when the
                ' default text is used.
                Me.lblPageNav.Text = Server.HtmlEncode(sNavigator) & ">" & Me.lblPageNav.Text
            End If
            Dim sb As New StringBuilder
            ' Append returns the same builder, so the reassignments are harmless. The translated
            ' header texts are written inside single-quoted script literals. Only lblTblHead1 is
            ' tested, and the other eleven headers are set only when it exists.
            sb = sb.Append("<script language='javascript'>")
            sb = sb.Append(vbCr)
            sb = sb.Append("if (getRef('lblTblHead1')) {")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead1').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD1", "Schedule ID") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead2').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD2", "Parent Task") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead3').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD3", "Task") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead4').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD4", "Participant Rate") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead5').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD5", "Planned Start") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead6').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD6", "Planned End") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead7').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD7", "Duration") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead8').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD8", "Actual Start") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead9').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD9", "Actual End") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead10').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD10", "Progress Rate") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead11').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD11", "Task No.") & "';")
            sb = sb.Append(vbCr)
            sb = sb.Append("getRef('lblTblHead12').innerText='" & SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTABLEHEAD12", "Class ID") & "';")
            sb = sb.Append("}")
            sb = sb.Append(vbCr)
            sb = sb.Append("</script>")
            ' Startup scripts are emitted at the end of the form, so the header elements already
            ' exist when this runs. The key "SmScript" allows only one registration of this block
            ' per page.
            RegisterStartupScript("SmScript", sb.ToString)

            Dim strSQL As String
            Dim iUserClassId, iPmsPrjRelClassId As Integer
            Dim oSQ As ISmSimpleQuery
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ' Used later to load the user object for the name label.
            iUserClassId = SmSession.MetaInfo.SmClassByName("Users").ClassId
            iPmsPrjRelClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId

            oSQ = SmSession.ObjectStore.NewSimpleQuery
            ' Sends the select statement to the database directly rather than through the object
            ' store's own query path.
            oSQ.RunQueryMode = RunQueryModeEnum.QueryDatabase

            ' Only SQL Server and Oracle get a statement. The two branches return the same column
            ' aliases but format dates differently.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                strSQL = "select a.cn_task_id as son_task_id,"
                strSQL = strSQL & "a.cn_prate as participant_rate,"
                strSQL = strSQL & "b." & PMSModule.GetRealName(SmSession, "PMS_ID") & " as son_task_code,"
                strSQL = strSQL & "b.class_id as son_class_id,"
                strSQL = strSQL & "b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as son_task_name,"
                strSQL = strSQL & "b.cn_wbs_code as son_wbs_code,"
                ' Style 120 yields "yyyy-mm-dd hh:mi:ss", and varchar(10) keeps only the date
                ' part.
                strSQL = strSQL & "convert(varchar(10), b.cn_plan_start, 120) as son_plan_start,"
                strSQL = strSQL & "convert(varchar(10), b.cn_plan_end, 120) as son_plan_end,"
                strSQL = strSQL & "convert(varchar(10), b.cn_result_start, 120) as son_result_start,"
                strSQL = strSQL & "convert(varchar(10), b.cn_result_end, 120) as son_result_end,"
                strSQL = strSQL & "b.cn_term as son_term,"
                strSQL = strSQL & "b.cn_progress as son_progress,"
                strSQL = strSQL & "d." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as par_task_name"
                ' a holds the task-user link, b the task, c the tree link from b to its parent, d
                ' the parent task, and e the project table. These are inner joins. A task without
                ' a tree row is dropped, and a task with two parent rows appears twice.
                strSQL = strSQL & " from pms_taskuser a, tn_pms b, pms_tree c, tn_pms d, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " e"
                strSQL = strSQL & " where a.cn_reluser_id = " & iUserObjectId
                strSQL = strSQL & " and a.cn_task_id = b.object_id"
                strSQL = strSQL & " and b.object_id = c.son_object_id"
                strSQL = strSQL & " and c.par_object_id = d.object_id"
                strSQL = strSQL & " and b.cn_project_id = e.object_id"
                strSQL = strSQL & " and b.cn_project_id = " & iProjectObjectId
                ' WBS ordering puts tasks in outline order rather than by name or date.
                strSQL = strSQL & " order by b.cn_wbs_code"
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                strSQL = "select a.cn_task_id as son_task_id,"
                strSQL = strSQL & "a.cn_prate as participant_rate,"
                strSQL = strSQL & "b." & PMSModule.GetRealName(SmSession, "PMS_ID") & " as son_task_code,"
                strSQL = strSQL & "b.class_id as son_class_id,"
                strSQL = strSQL & "b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as son_task_name,"
                strSQL = strSQL & "b.cn_wbs_code as son_wbs_code,"
                ' Oracle dates come out as two-digit year/month/day, unlike the four-digit SQL
                ' Server form.
                strSQL = strSQL & "to_char(b.cn_plan_start, 'yy/mm/dd') as son_plan_start,"
                strSQL = strSQL & "to_char(b.cn_plan_end, 'yy/mm/dd') as son_plan_end,"
                strSQL = strSQL & "to_char(b.cn_result_start, 'yy/mm/dd ') as son_result_start, "
                strSQL = strSQL & "to_char(b.cn_result_end, 'yy/mm/dd') as son_result_end, "
                strSQL = strSQL & "b.cn_term as son_term,"
                strSQL = strSQL & "b.cn_progress as son_progress,"
                strSQL = strSQL & "d." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as par_task_name "
                strSQL = strSQL & " from pms_taskuser a, tn_pms b, pms_tree c, tn_pms d, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " e"
                strSQL = strSQL & " where a.cn_reluser_id = " & iUserObjectId
                strSQL = strSQL & " and a.cn_task_id = b.object_id "
                strSQL = strSQL & " and b.object_id = c.son_object_id "
                strSQL = strSQL & " and c.par_object_id = d.object_id "
                strSQL = strSQL & " and b.cn_project_id = e.object_id "
                strSQL = strSQL & " and b.cn_project_id = " & iProjectObjectId
                strSQL = strSQL & " order by b.cn_wbs_code"
            End If

            oSQ.SelectStatement = strSQL
            oSQ.Run()
            ' Every column is a string because each value is read with ValueAsString. ICON is the
            ' only column not filled from the query.
            dtTasks = New DataTable("tblTasks")
            dtTasks.Columns.Add(New DataColumn("SON_TASK_CODE", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("ICON", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("PAR_TASK_NAME", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_TASK_NAME", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("PARTICIPANT_RATE", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_PLAN_START", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_PLAN_END", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_TERM", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_RESULT_START", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_RESULT_END", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_PROGRESS", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_TASK_ID", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_CLASS_ID", GetType(String)))

            ' The data source is assigned before the rows are added. That is fine because binding
            ' happens only after the loop.
            rptTasks.DataSource = dtTasks

            ' With zero records the empty table is still bound, and the total label shows 0.
            Dim iTasksCount As Integer = oSQ.QueryResult.RecordCount
            If iTasksCount > 0 Then
                Dim i As Integer
                Dim dRow As DataRow
                ' Each record maps by index to the column order declared above. Reordering the Add
                ' calls would shift values into the wrong columns.
                For i = 0 To iTasksCount - 1
                    dRow = dtTasks.NewRow
                    dRow(0) = oSQ.QueryResult.ValueAsString("SON_TASK_CODE", i)
                    ' The class id of the name returned by GetRealName for "TASK_CLASS" is looked
                    ' up again for every row. Rows of that class get the task icon, and every
                    ' other class gets the event icon.
                    If oSQ.QueryResult.Value("SON_CLASS_ID", i) = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                        dRow(1) = "images/treeimages/TASK_1616.gif"
                    Else
                        dRow(1) = "images/treeimages/EVENT_1616.gif"
                    End If
                    dRow(2) = oSQ.QueryResult.ValueAsString("PAR_TASK_NAME", i)
                    dRow(3) = oSQ.QueryResult.ValueAsString("SON_TASK_NAME", i)
                    dRow(4) = oSQ.QueryResult.ValueAsString("PARTICIPANT_RATE", i)
                    dRow(5) = oSQ.QueryResult.ValueAsString("SON_PLAN_START", i)
                    dRow(6) = oSQ.QueryResult.ValueAsString("SON_PLAN_END", i)
                    dRow(7) = oSQ.QueryResult.ValueAsString("SON_TERM", i)
                    dRow(8) = oSQ.QueryResult.ValueAsString("SON_RESULT_START", i)
                    dRow(9) = oSQ.QueryResult.ValueAsString("SON_RESULT_END", i)
                    dRow(10) = oSQ.QueryResult.ValueAsString("SON_PROGRESS", i)
                    dRow(11) = oSQ.QueryResult.ValueAsString("SON_TASK_ID", i)
                    dRow(12) = oSQ.QueryResult.ValueAsString("SON_CLASS_ID", i)
                    dtTasks.Rows.Add(dRow)
                Next
            End If
            rptTasks.DataBind()

            Dim oUser As ISmObject
            ' The user object is loaded with the uid from the query string, not the logged-in
            ' user. The page therefore shows whichever user id the link carries.
            oUser = SmSession.UserMetaInfo.GetUserObject(iUserClassId, iUserObjectId)
            ' The label reads "User : Last,First, Division" when the default translation is used.
            lblUser.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLUSER", "User :") & " " & oUser.Data.ValueAsString("LAST_NAME") & "," _
            & oUser.Data.ValueAsString("FIRST_NAME") & ", " & oUser.Data.ValueAsString("USER_DIVISION")
            ' The total counts result rows, so a task listed under two parents counts twice.
            Me.lblTotal.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKS.LBLTOTAL", "Total :") & " " & iTasksCount

        Catch ex As Exception
            ' The exception is passed to SmShowAlert with the page, so it is reported there
            ' instead of failing the request.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class

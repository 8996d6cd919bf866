' Shows the tasks in one project that a given user is in charge of, and on Ok removes that user
' from all of them. Page_Load reads uid, ProjectObjectId, tblName, idx and nb from the query
' string, fills the labels with translated text, runs a join over pms_taskuser, tn_pms and the
' project table, and binds the rows to rptTask through dtTask. It also sets the SmSession,
' SelectedUser and ProjectObjectId fields, which btnOk_Click reads. btnOk_Click then reruns the
' same join and deletes each matching link row. Errors in either handler are passed to
' MyPMSModule.SmShowAlert.
Option Strict Off
Imports SmarTeam.Std.Foundation
Imports System.Collections.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Public Class DelParticipant
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These fields are filled in Page_Load on every request, including the postback that raises
    ''' btnOk.Click. ASP.NET runs Load before control click events, and that order is what makes
    ''' them set when btnOk_Click reads them.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    Protected SelectedUser As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected ProjectObjectId As Integer
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Put user code to initialize the page here
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim arguments As NameValueCollection = Request.QueryString
            ' A non-numeric uid, ProjectObjectId or idx makes CInt throw, and the Catch below
            ' shows the error instead of the page data.
            Dim uid As Integer = CInt(arguments.Item("uid"))
            ProjectObjectId = CInt(arguments.Item("ProjectObjectId"))
            Dim tblName As String = arguments.Item("tblName")
            Dim idx As Integer = CInt(arguments.Item("idx"))
            Dim strNavigation As String = arguments.Item("nb")
            ' tblName sits inside single quotes in script, so it goes through JsStringLiteral. idx
            ' is an Integer, so CStr gives only digits and a sign. Returning false from fnOk or
            ' fnCancel stops the image button's postback.
            btnOk.Attributes.Add("onclick", "return fnOk('" & JsStringLiteral(tblName) & "'," & CStr(idx) & ")")
            btnCancel.Attributes.Add("onclick", "return fnCancel('" & JsStringLiteral(tblName) & "'," & CStr(idx) & ")")
            Dim NlsUt As New NlsUtility
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.PAGESUBJECT", "Delete Project Participants")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.PAGESUBJECT", "Delete Project Participants")
            If Not strNavigation = "" Then
                ' The navigation trail is HTML-encoded and put in front of the title with ">". For
                ' example, nb "Projects" gives "Projects>Delete Project Participants" when the
                ' fallback text is used.
                lblPageNav.Text = Server.HtmlEncode(strNavigation) & ">" & lblPageNav.Text
            End If
            lblWarnning1.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLWARNNING1", "The participant is in charge of following tasks.")
            lblWarnning2.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLWARNNING2", "Delete the participant?")
            lblTblHead1.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLTABLEHEAD1", "Schedule ID")
            lblTblHead2.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLTABLEHEAD2", "Charge Task")
            lblTblHead3.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLTABLEHEAD3", "Participant Ratio")
            lblTblHead4.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLTABLEHEAD4", "Object Id")
            lblTblHead5.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLTABLEHEAD5", "Class Id")
            SmSession = SessionUtility.SmSession

            Dim UserClassId As Integer
            UserClassId = SmSession.MetaInfo.SmClassByName("Users").ClassId
            ' SelectedUser's ObjectId is used later as cn_reluser_id in the delete, and its Data
            ' fields build lblUser.
            SelectedUser = SmSession.UserMetaInfo.GetUserObject(UserClassId, uid)
            Dim nTaskClassId, nParticipantClassId As Integer
            nTaskClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId
            nParticipantClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
            Dim aSimpleQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            aSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            aSimpleQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

            Dim sSQLClause As String
            ' Returns one row for each task link of user uid whose task belongs to project
            ' ProjectObjectId. a is the link table, b the task rows and c the project table. The
            ' code and name columns come from GetRealName. uid and ProjectObjectId are Integers,
            ' so only digits are put into the SQL.
            sSQLClause = "select a.cn_task_id as son_task_id,"
            sSQLClause &= "b.class_id as son_class_id,"
            sSQLClause &= " a.cn_prate as participant_rate,"
            sSQLClause &= " b." & GetRealName(SmSession, "PMS_ID") & " as son_task_code,"
            sSQLClause &= " b." & GetRealName(SmSession, "PMS_NAME") & " as son_task_name"
            sSQLClause &= " from pms_taskuser a, tn_pms b, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " c"
            sSQLClause &= " where b.object_id = a.cn_task_id and"
            sSQLClause &= " c.object_id = b.cn_project_id and"
            sSQLClause &= " a.cn_reluser_id = " & uid
            sSQLClause &= " and c.object_id = " & ProjectObjectId
            aSimpleQuery.SelectStatement = sSQLClause
            aSimpleQuery.Run()
            'Create new datatable object
            Dim i As Integer
            ' Rows are filled by column position 0 to 5 below. If the columns are reordered, the
            ' indexes in the loop must change with them.
            dtTask = New DataTable("tblTask")
            dtTask.Columns.Add(New DataColumn("SON_TASK_CODE", GetType(String)))
            dtTask.Columns.Add(New DataColumn("ICON", GetType(String)))
            dtTask.Columns.Add(New DataColumn("SON_TASK_NAME", GetType(String)))
            dtTask.Columns.Add(New DataColumn("PARTICIPANT_RATE", GetType(String)))
            dtTask.Columns.Add(New DataColumn("SON_TASK_ID", GetType(String)))
            dtTask.Columns.Add(New DataColumn("SON_CLASS_ID", GetType(String)))
            rptTask.DataSource = dtTask
            Dim nRecordCount As Integer
            ' When the count is zero the loop is skipped, the repeater binds an empty table, and
            ' lblTotal shows a total of 0.
            nRecordCount = aSimpleQuery.QueryResult.RecordCount
            Dim aDataRow As DataRow
            If nRecordCount > 0 Then
                For i = 0 To nRecordCount - 1
                    aDataRow = dtTask.NewRow()
                    aDataRow(0) = aSimpleQuery.QueryResult.ValueAsString("SON_TASK_CODE", i)
                    ' A row whose class id equals the TASK_CLASS class id gets the task icon. Any
                    ' other class id gets the event icon.
                    If aSimpleQuery.QueryResult.Value("SON_CLASS_ID", i) = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                        aDataRow(1) = "images/treeimages/TASK_1616.gif"
                    Else
                        aDataRow(1) = "images/treeimages/EVENT_1616.gif"
                    End If
                    aDataRow(2) = aSimpleQuery.QueryResult.ValueAsString("SON_TASK_NAME", i)
                    aDataRow(3) = aSimpleQuery.QueryResult.ValueAsString("PARTICIPANT_RATE", i)
                    aDataRow(4) = aSimpleQuery.QueryResult.ValueAsString("SON_TASK_ID", i)
                    aDataRow(5) = aSimpleQuery.QueryResult.ValueAsString("SON_CLASS_ID", i)
                    dtTask.Rows.Add(aDataRow)
                Next
            End If
            ' DataSource was given the same DataTable object earlier, so the rows added since then
            ' are the ones bound here.
            rptTask.DataBind()
            lblTotal.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLTOTAL", "Total :") & " " & CStr(nRecordCount)
            ' Builds "LAST,FIRST TITLE, DIVISION" from the user's data fields after the translated
            ' "Charger :" prefix.
            lblUser.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEDELPARTICIPANT.LBLCHARGER", "Charger :") & " " & SelectedUser.Data.ValueAsString("LAST_NAME") & "," & SelectedUser.Data.ValueAsString("FIRST_NAME") & " " & SelectedUser.Data.ValueAsString("USER_TITLE") & ", " & SelectedUser.Data.ValueAsString("USER_DIVISION")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Try
            Dim Task As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim sSQL As String
            Dim rcd As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList
            Dim i As Long
            Dim bh As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim iClassID As Integer

            bh = SmSession.ObjectStore.DefaultBehavior.Clone
            bh.CheckAuthorization = False
            bh.ConfirmOperations = ConfirmOperationEnum.AnswerNo
            bh.InvokeScripts = False

            iClassID = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
            Dim aSimpleQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            aSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            aSimpleQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

            Dim sSQLClause As String
            ' CLASS_ID is not read from a table. It is the TASK_CLASS class id written into the
            ' SQL as a constant, so every row carries that same value.
            sSQLClause = "select a.cn_task_id as OBJECT_ID"
            sSQLClause &= " ," & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId & " as CLASS_ID"
            sSQLClause &= " from pms_taskuser a, tn_pms b, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " c"
            sSQLClause &= " where b.object_id = a.cn_task_id and"
            sSQLClause &= " c.object_id = b.cn_project_id and"
            sSQLClause &= " a.cn_reluser_id = " & CStr(SelectedUser.ObjectId)
            ' These joins and filters are the same as in Page_Load, so the rows deleted are the
            ' task links the page listed.
            sSQLClause &= " and c.object_id = " & ProjectObjectId
            aSimpleQuery.SelectStatement = sSQLClause
            aSimpleQuery.Run()
            rcd = aSimpleQuery.QueryResult
            ' No result or no rows means there is nothing to delete, and the handler returns
            ' without any message.
            If rcd Is Nothing Then
                Exit Sub
            ElseIf rcd.RecordCount < 1 Then
                Exit Sub
            Else
                For i = 0 To rcd.RecordCount - 1
                    ' The class id is narrowed to Short and the object id to Integer for
                    ' RetrieveObject. Only Task.ObjectId is then used, in the delete statement.
                    Task = SmSession.ObjectStore.RetrieveObject(CType(rcd.GetRecord(CInt(i)).Value("CLASS_ID"), Short), CInt(rcd.GetRecord(CInt(i)).Value("OBJECT_ID")))
                    Task.Retrieve()
                    ' Deletes only this user's link to this task. Other users' links to the same
                    ' task stay.
                    sSQL = "delete from pms_taskuser where cn_task_id = " & CStr(Task.ObjectId)
                    sSQL &= " and cn_reluser_id = " & CStr(SelectedUser.ObjectId)
                    ' Each row is committed on its own, and only after ExecSQL3 reports Success.
                    ' Whatever the result, the loop goes on to the next row.
                    If SmSession.DatabaseConnection.ExecSQL3(sSQL) = DatabaseOperationResultEnum.Success Then
                        SmSession.DatabaseConnection.TransactionCommit()
                    End If
                Next
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Protected WithEvents rptTask As System.Web.UI.WebControls.Repeater
    Protected dtTask As DataTable

    Private Shared Function JsStringLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each ch As Char In value
            ' Char.IsLetterOrDigit also accepts non-ASCII letters and digits, so those pass
            ' through unescaped.
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "-"c OrElse ch = "."c OrElse ch = " "c Then
                sb.Append(ch)
            Else
                sb.AppendFormat("\u{0:x4}", AscW(ch))
            End If
        Next
        Return sb.ToString()
    End Function
End Class

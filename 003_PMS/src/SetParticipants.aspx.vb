Imports System.Text
Imports SmarTeam.Std.Foundation
Imports System.Web


''' <summary>
''' Shows and edits the people attached to one project, split into project managers, project leaders
''' and everyone else. Page_Load checks the license and Update permission on the project named by
''' the oid and cid query values, localizes labels, and builds three empty tables with the same
''' layout; on the first request ShowProjectUser fills them from the user-project relation, binds
''' the repeaters and seeds the hidden Ori, Cur and Del lists. Client script edits those hidden
''' lists, and btnSave_Click reads them back, deletes the listed links, then creates or retypes
''' links and rebuilds the view through ShowProjectUser. GetTaskNum reads the shared SelectedUser
''' field, so each caller must set it first. ChangeScheduleOwner gives every schedule node under the
''' project to one user through a stored expansion procedure and a scratch table keyed by session
''' name.
''' </summary>
Public Class SetParticipants
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from SessionUtility in Page_Load, before any other method runs, and used by every query,
    ''' lookup and link call in the page.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' Loaded in Page_Load from the query string; its ObjectId filters every query and link lookup,
    ''' so ShowProjectUser and btnSave_Click depend on Page_Load having filled it.
    ''' </summary>
    Protected ProjectObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected ProjectClassId As Int32
    Protected AccProjectClassId As Int32
    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1
    Protected FirstRec
    Protected SourceProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected IsRelease As Boolean
    Protected RefPmsId As Long
    Protected ScheduleObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected ReturnValue As Integer

    Protected SmObjects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
    Private MailTo() As String

    Private PM_MailTo() As String
    Private PL_MailTo() As String
    ''' <summary>
    ''' Acts as a hidden argument to GetTaskNum, which reads SelectedUser.ObjectId; ShowProjectUser
    ''' assigns it just before each GetTaskNum call.
    ''' </summary>
    Protected SelectedUser As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected DlgReturnOK As Boolean
    Protected iRole As Integer
    Protected AvailWFStatus() As String  '20080218
    ''' <summary>
    ''' Overwritten for each project-leader row in ShowProjectUser, so with several leaders it holds
    ''' the last one in query order.
    ''' </summary>
    Protected UserObjectIdPL As Long
    Dim FV_sPM_Prv_ObjectID As String
    Dim FV_sPL_Prv_ObjectID As String
    Dim FV_sPM_Cur_ObjectID As String
    Dim FV_sPL_Cur_ObjectID As String
    Dim FV_bPM_Flag As Boolean
    Dim FV_bPL_Flag As Boolean
    ''' <summary>
    ''' Page_Load sets this to "ADMIN" for every user, whatever their real groups.
    ''' </summary>
    Protected LoginUserRole As String

    ''' <summary>
    ''' dtPM, dtPL and dtPart are rebuilt empty on every request in Page_Load with one shared
    ''' ten-column layout; ShowProjectUser writes rows by column index 0 to 9, so the column order
    ''' must not change.
    ''' </summary>
    Protected dtPM As DataTable
    Protected dtPL As DataTable
    Protected dtPart As DataTable
    Protected NumOfPM As Integer
    Protected NumOfPL As Integer
    ''' <summary>
    ''' Set by ShowProjectUser to the number of relation rows found, which counts managers and
    ''' leaders as well as other participants.
    ''' </summary>
    Protected NumOfParticipant As Integer

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Pairs a user object id with a deleted flag.
    ''' </summary>
    Private Class Participant
        Public object_id As Long
        Public deleted As Boolean
        Public Sub New(ByVal _object_id As Int64, ByVal _deleted As Boolean)
            object_id = _object_id
            deleted = _deleted

        End Sub
    End Class

    '
    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    '
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' View state is turned off for all three repeaters in Page_Load, so they show only rows bound
    ''' during the current request.
    ''' </summary>
    Protected WithEvents rptPM As System.Web.UI.WebControls.Repeater
    Protected WithEvents rptPL As System.Web.UI.WebControls.Repeater
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnAddPL As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnDeletePart As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Hidden1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rptParticipants As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' The participant lists travel as comma-separated object ids; ShowProjectUser seeds the Ori
    ''' list and clears Cur and Del, and btnSave_Click reads Cur and Del back by form name.
    ''' </summary>
    Protected WithEvents PartOriList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PartCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PartDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidUserId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectManager As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectLeader As System.Web.UI.WebControls.Label
    Protected WithEvents lblParticipants As System.Web.UI.WebControls.Label
    Protected WithEvents hidProjectObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' The manager and leader lists use the same Ori, Cur and Del scheme as the participant lists.
    ''' </summary>
    Protected WithEvents PMOriList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PMCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PMDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PLOriList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PLCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PLDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Filled in Page_Load with a translated message; being Protected, it can be read from the page
    ''' markup.
    ''' </summary>
    Protected AlertMsg10 As String
#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included: license and permission checks, labels and table
    ''' setup always happen, but the roster is loaded from the database only on the first request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Turns off browser and proxy caching, so going back to the page fetches the current
            ' roster instead of a stale copy.
            Response.Expires = 0
            Response.AddHeader("Pragma", "no-cache")
            Response.AddHeader("Cache-Control", "no-cache,must-revalidate")

            ' The Save button first runs the client function fnSave; if it returns false the
            ' browser cancels the postback and btnSave_Click never runs.
            Me.btnSave.Attributes.Add("onclick", "return fnSave()")

            Dim CheckNumber As Integer
            Dim ProjectName As String
            Dim ProjectOid As Long
            Dim ProjectCid As Integer
            Dim sNaviPMS As String

            MyNlsUtility = New NlsUtility
            ' Every later call goes through this session; if it cannot be obtained, the exception
            ' lands in the Catch below.
            SmSession = SessionUtility.SmSession

            Dim _LC As LC
            _LC = New LC
            SmSession = SessionUtility.SmSession
            Dim msgNumber As String
            ' Any result other than the expected token throws with the returned code appended,
            ' which stops the page through the Catch.
            msgNumber = _LC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If msgNumber <> "iTiSoK" Then
                Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & msgNumber)
            End If

            ' Query values are converted implicitly; a missing or non-numeric oid or cid throws
            ' and ends in the Catch alert.
            ProjectOid = Request.QueryString("oid")
            ProjectCid = Request.QueryString("cid")
            sNaviPMS = Request.QueryString("nb")

            ' The class id is narrowed to Short, as RetrieveObject is called here.
            ProjectObject = SmSession.ObjectStore.RetrieveObject(CType(ProjectCid, Short), ProjectOid)
            ' Without Update permission on the project the page throws before any label or roster
            ' is filled.
            If Not MyPMSModule.CheckAuthorization(SmSession, ProjectObject, "Update") Then
                Throw New Exception(MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            lblPageSubject.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.PAGESUBJECT", "Project Participants Management")
            lblPageNav.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.PAGESUBJECT", "Project Participants Management")
            ' The nb value from the query string is HTML-encoded before it becomes a breadcrumb
            ' prefix; for example nb "Projects" gives "Projects>Project Participants Management".
            If sNaviPMS <> "" Then
                lblPageNav.Text = HttpUtility.HtmlEncode(sNaviPMS) & ">" & lblPageNav.Text
            End If
            lblProjectManager.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLPROJECTMANAGER", "Project Manager")
            lblProjectLeader.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLPROJECTLEADER", "Project Leader")
            lblParticipants.Text = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLPARTICIPANTS", "Participants")
            AlertMsg10 = MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.ALERTMSG10", "Cant't remove oneself.")

            ' Builds a startup script that sets the seven column headers of the manager, leader
            ' and participant tables from the same translated keys; each block first checks that
            ' its first header element exists, so a table that is not rendered causes no script
            ' error.
            Dim sbScript As New StringBuilder
            sbScript = sbScript.Append("<script language='javascript'>")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("if (getRef('lblTblPMHead1')) {")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead1').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD1", "Logon ID") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead2').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD2", "Name") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead3').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD3", "Title") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead4').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD4", "Division") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead5').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD5", "Role") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead6').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD6", "Skill Group") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPMHead7').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD7", "Skill") & "';")
            sbScript = sbScript.Append("}")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("if (getRef('lblTblPLHead1')) {")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead1').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD1", "Logon ID") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead2').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD2", "Name") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead3').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD3", "Title") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead4').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD4", "Division") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead5').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD5", "Role") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead6').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD6", "Skill Group") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPLHead7').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD7", "Skill") & "';")
            sbScript = sbScript.Append("}")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("if (getRef('lblTblPartHead1')) {")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead1').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD1", "Logon ID") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead2').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD2", "Name") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead3').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD3", "Title") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead4').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD4", "Division") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead5').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD5", "Role") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead6').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD6", "Skill Group") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblPartHead7').innerText='" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.LBLTABLEHEAD7", "Skill") & "';")
            sbScript = sbScript.Append("}")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("</script>")
            ' Startup scripts are emitted at the end of the form, after the header elements the
            ' script looks up.
            RegisterStartupScript("SmScript", sbScript.ToString())


            ' Created here so that sqPM is not Nothing at the clean-up below even when the
            ' non-admin branch is skipped.
            Dim sqPM As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery


            Dim LoginUser As Object = SmSession.UserMetaInfo.User
            LoginUserRole = "ADMIN"

            ' Exposes the current user's id and the project id to client script through hidden
            ' fields.
            hidUserId.Value = SmSession.UserMetaInfo.UserId
            hidProjectObjectId.Value = ProjectObject.ObjectId
            Dim projObjects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
            projObjects = SmSession.ObjectStore.NewObjects
            ' Holds the project in an ISmObjects collection.
            projObjects.Add(ProjectObject)

            ' Columns 0 to 7 hold user data and the role label as text, 8 is the deleted flag and
            ' 9 the task count from GetTaskNum.
            dtPM = New DataTable("tblPM")
            dtPM.Columns.Add(New DataColumn("OBJECT_ID", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("LOGIN", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("USER_NAME", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("USER_TITLE", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("USER_DIVISION", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("ROLE", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("DELETED", GetType(System.Boolean)))
            dtPM.Columns.Add("TASKNUM", GetType(System.Int32))

            dtPL = New DataTable("tblPL")
            dtPL.Columns.Add(New DataColumn("OBJECT_ID", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("LOGIN", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("USER_NAME", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("USER_TITLE", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("USER_DIVISION", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("ROLE", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("DELETED", GetType(System.Boolean)))
            dtPL.Columns.Add("TASKNUM", GetType(System.Int32))

            dtPart = New DataTable("tblPart")
            dtPart.Columns.Add("OBJECT_ID", GetType(System.String))
            dtPart.Columns.Add("LOGIN", GetType(System.String))
            dtPart.Columns.Add("USER_NAME", GetType(System.String))
            dtPart.Columns.Add("USER_TITLE", GetType(System.String))
            dtPart.Columns.Add("USER_DIVISION", GetType(System.String))
            dtPart.Columns.Add("ROLE", GetType(System.String))
            dtPart.Columns.Add("CN_SKILL_CATEGORY1", GetType(System.String))
            dtPart.Columns.Add("CN_SKILL_CATEGORY2", GetType(System.String))
            dtPart.Columns.Add("DELETED", GetType(System.Boolean))
            dtPart.Columns.Add("TASKNUM", GetType(System.Int32))

            ' With view state off, a postback shows rows only if ShowProjectUser binds them again,
            ' as btnSave_Click does after saving.
            rptPM.EnableViewState = False
            rptPL.EnableViewState = False
            rptParticipants.EnableViewState = False

            ' Only the first GET loads the roster here; on a Save postback the click handler runs
            ' after Load and reloads it itself.
            If Not IsPostBack Then
                ShowProjectUser()
            End If

            ' For a non-admin, counts the rows linking the current user through user_group to the
            ' auth group named 'Project Creator'.
            If Not PMSModule.IsLoginUserAdmin(SmSession) Then
                sqPM = SmSession.ObjectStore.NewSimpleQuery
                sqPM.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

                Dim stmQ As String
                stmQ = "select count(*) as counting from users a, user_group b, auth_groups c"
                stmQ = stmQ & " where a.object_id = " & SmSession.UserMetaInfo.UserId
                stmQ = stmQ & " and a.object_id = b.usr_object_id"
                stmQ = stmQ & " and b.grp_object_id = c.object_id"
                stmQ = stmQ & " and c.group_name = 'Project Creator'"
                sqPM.SelectStatement = stmQ
                sqPM.Run()

                If sqPM.QueryResult.Value("COUNTING", 0) = 0 Then

                End If
            End If

            ' Sets the browser title to the page subject plus the project name; the name is
            ' JavaScript-encoded because it sits inside a single-quoted literal.
            Me.RegisterClientScriptBlock("SmScript", "<script language='javascript'>document.title = '" & _
                MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.PAGESUBJECT", "Project Participants Management") & _
                " - Project : " & HttpUtility.JavaScriptStringEncode(ProjectObject.Data.ValueAsString("CN_PROJECT_NM")) & _
                "'</script>")
            ' Frees this query's result rows and drops the reference once the page is set up.
            sqPM.QueryResult.Clear()
            sqPM = Nothing
        Catch ex As Exception
            ' Any failure in the checks or setup is shown to the user as an alert instead of an
            ' error page.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one query for every user linked to the project, puts each user into the manager, leader
    ''' or participant table by link type, binds the three repeaters, and resets the hidden lists so
    ''' the client starts from the loaded state.
    ''' </summary>
    Private Sub ShowProjectUser()
        Dim rPrjUser_link_type As String = ""
        Dim rUSR_PRJ_RELCid As Int32
        Dim rAttr As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmAttribute
        Dim rRoleName As String
        Dim rListItem As System.Web.UI.WebControls.ListItem
        Dim i As Integer

        Dim UsersClassId As Int32
        Dim PrjUser As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmLookUpObjects
        Dim PrjUserRow As DataRow
        Dim RemovingUserList As String = ""
        Dim RemovingPMList As String = ""
        Dim RemovingPLList As String = ""
        ' Class id of Users, needed by GetUserObject when SelectedUser is set for each row.
        UsersClassId = SmSession.MetaInfo.SmClassByName("Users").ClassId
        ' Lookup list behind the CN_LINK_TYPE attribute of the user-project relation class; its
        ' items map the PM and PL role names to the ids stored on each link.
        PrjUser = SmSession.ObjectStore.GetLookUpList(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId)
        Dim PMSelectedPM As Integer

        Dim sqPM As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sqPM = SmSession.ObjectStore.NewSimpleQuery
        sqPM.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
        ' The relation table's rows are limited to this class id in the WHERE clause below.
        rUSR_PRJ_RELCid = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).ClassId

        Dim sqlString As String
        ' The display name is built from last and first name, so cn_korean_name is selected but
        ' not shown.
        sqlString = "SELECT b.object_id, b.login, b.cn_korean_name, b.first_name, b.last_name, b.user_title, b.user_division,"
        sqlString = sqlString & " b.CN_SKILL_CATEGORY1, b.CN_SKILL_CATEGORY2, a.CN_LINK_TYPE "

        Dim RelTableName As String
        RelTableName = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
        sqlString = sqlString & " FROM " & RelTableName & " a, users b"
        sqlString = sqlString & " WHERE a.class_id = " & rUSR_PRJ_RELCid
        ' A link may store the project on either side, so both directions are matched; for project
        ' 500 and user 42, a row with object_id1 500 and object_id2 42 matches, and so does the
        ' reverse.
        sqlString = sqlString & " and ((a.object_id2 = b.object_id AND A.CLASS_ID2 = B.CLASS_ID AND a.object_id1 = " & ProjectObject.ObjectId & ")"
        sqlString = sqlString & " or   (a.object_id1 = b.object_id AND A.CLASS_ID1 = B.CLASS_ID AND a.object_id2 = " & ProjectObject.ObjectId & "))"

        sqPM.QueryResult.Clear()
        sqPM.MaxSelectedRecords = -1
        sqPM.SelectStatement = sqlString
        sqPM.Run()
        Dim nMaxNum As Integer
        nMaxNum = sqPM.QueryResult.RecordCount
        ' Holds the raw row count, so a user linked more than once counts once per link.
        NumOfParticipant = 1
        NumOfParticipant = nMaxNum
        If nMaxNum > 0 Then
            For i = 0 To nMaxNum - 1
                Dim iObId As Integer
                ' OBJECT_ID is cast to Integer here, and that value is used both for the duplicate
                ' check and for the participant id list.
                iObId = CType(sqPM.QueryResult.Value("OBJECT_ID", i), Integer)
                Dim bCheck As Boolean = False
                Dim j As Integer

                ' Skips a user already placed in dtPart; only that table is checked, so duplicate
                ' manager or leader links each add a row.
                For j = 0 To dtPart.Rows.Count - 1
                    If CType(dtPart.Rows(j)("OBJECT_ID"), Integer) = iObId Then
                        bCheck = True
                        Exit For
                    End If
                Next
                If bCheck = False Then
                    ' The stored link type is compared with the lookup id of the PM role name; a
                    ' type matching neither PM nor PL, including an unset one, falls into the
                    ' participant branch.
                    If sqPM.QueryResult.Value("CN_LINK_TYPE", i) = PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PM)).Id Then
                        PrjUserRow = dtPM.NewRow
                        PrjUserRow(0) = sqPM.QueryResult.ValueAsString("OBJECT_ID", i)
                        PrjUserRow(1) = sqPM.QueryResult.ValueAsString("LOGIN", i)
                        ' Display name is last name, a comma and a space, then first name; an
                        ' empty first name still leaves the trailing ", ".
                        PrjUserRow(2) = sqPM.QueryResult.ValueAsString("LAST_NAME", i) & ", " & sqPM.QueryResult.ValueAsString("FIRST_NAME", i)
                        PrjUserRow(3) = sqPM.QueryResult.ValueAsString("USER_TITLE", i)
                        PrjUserRow(4) = sqPM.QueryResult.ValueAsString("USER_DIVISION", i)
                        PrjUserRow(5) = "Project Manager"
                        PrjUserRow(6) = sqPM.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                        PrjUserRow(7) = sqPM.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                        PrjUserRow(8) = False
                        ' Must be set before GetTaskNum, which counts tasks for SelectedUser in
                        ' this project.
                        SelectedUser = SmSession.UserMetaInfo.GetUserObject(CType(UsersClassId, Short), CInt(sqPM.QueryResult.ValueAsString("OBJECT_ID", i)))
                        PrjUserRow(9) = GetTaskNum()
                        dtPM.Rows.Add(PrjUserRow)
                        ' Builds a list with a leading comma, for example ",12,34", to which a
                        ' trailing comma is added when it is stored in PMOriList.
                        RemovingPMList += "," & PrjUserRow(0)
                        Me.ViewState("dtPart") = dtPart
                    ElseIf sqPM.QueryResult.Value("CN_LINK_TYPE", i) = PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PL)).Id Then
                        PrjUserRow = dtPL.NewRow
                        PrjUserRow(0) = sqPM.QueryResult.ValueAsString("OBJECT_ID", i)
                        PrjUserRow(1) = sqPM.QueryResult.ValueAsString("LOGIN", i)
                        PrjUserRow(2) = sqPM.QueryResult.ValueAsString("LAST_NAME", i) & ", " & sqPM.QueryResult.ValueAsString("FIRST_NAME", i)
                        PrjUserRow(3) = sqPM.QueryResult.ValueAsString("USER_TITLE", i)
                        PrjUserRow(4) = sqPM.QueryResult.ValueAsString("USER_DIVISION", i)
                        PrjUserRow(5) = "Project Leader"
                        PrjUserRow(6) = sqPM.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                        PrjUserRow(7) = sqPM.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                        PrjUserRow(8) = False
                        SelectedUser = SmSession.UserMetaInfo.GetUserObject(CType(UsersClassId, Short), CInt(sqPM.QueryResult.ValueAsString("OBJECT_ID", i)))
                        PrjUserRow(9) = GetTaskNum()
                        dtPL.Rows.Add(PrjUserRow)
                        RemovingPLList += "," & PrjUserRow(0)
                        Me.ViewState("dtPL") = dtPL
                        ' Keeps the id of the most recently seen leader in the shared field.
                        UserObjectIdPL = iObId
                    Else
                        PrjUserRow = dtPart.NewRow
                        PrjUserRow(0) = sqPM.QueryResult.ValueAsString("OBJECT_ID", i)
                        PrjUserRow(1) = sqPM.QueryResult.ValueAsString("LOGIN", i)
                        PrjUserRow(2) = sqPM.QueryResult.ValueAsString("LAST_NAME", i) & ", " & sqPM.QueryResult.ValueAsString("FIRST_NAME", i)
                        PrjUserRow(3) = sqPM.QueryResult.ValueAsString("USER_TITLE", i)
                        PrjUserRow(4) = sqPM.QueryResult.ValueAsString("USER_DIVISION", i)
                        ' Any link type other than PM or PL is labeled with this fixed role text.
                        PrjUserRow(5) = "PMS Engineer"
                        PrjUserRow(6) = sqPM.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                        PrjUserRow(7) = sqPM.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                        PrjUserRow(8) = False
                        SelectedUser = SmSession.UserMetaInfo.GetUserObject(CType(UsersClassId, Short), CInt(sqPM.QueryResult.ValueAsString("OBJECT_ID", i)))
                        PrjUserRow(9) = GetTaskNum()
                        dtPart.Rows.Add(PrjUserRow)
                        ' Uses the Integer form of the id, while the manager and leader lists use
                        ' the text from column 0.
                        RemovingUserList += "," & iObId
                    End If
                End If
            Next
        End If
        ' Binding happens once after the loop; with no links found the three tables bind with no
        ' rows.
        rptPM.DataSource = dtPM
        rptPM.DataBind()
        rptPL.DataSource = dtPL
        rptPL.DataBind()
        rptParticipants.DataSource = dtPart
        rptParticipants.DataBind()

        ' Ori lists end with a trailing comma, so two managers 12 and 34 give ",12,34," and none
        ' gives ",".
        PMOriList.Value = RemovingPMList & ","
        ' Cur and Del lists start empty, so a following Save handles only changes made on the
        ' client since this load.
        PMCurList.Value = ""
        PMDelList.Value = ""
        PLOriList.Value = RemovingPLList & ","
        PLCurList.Value = ""
        PLDelList.Value = ""

        PartOriList.Value = RemovingUserList & ","
        PartCurList.Value = ""
        PartDelList.Value = ""
    End Sub

    ''' <summary>
    ''' Counts task-user rows that tie SelectedUser to tasks of this project; SelectedUser must be
    ''' set by the caller, as ShowProjectUser does.
    ''' </summary>
    Private Function GetTaskNum() As Integer
        Dim rPMS_PRJ_RELCid As Int32
        rPMS_PRJ_RELCid = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        Dim sqCountTask As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sqCountTask = SmSession.ObjectStore.NewSimpleQuery

        sqCountTask.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        Dim strSql As String
        'default condition
        strSql = strSql & "select count(a.cn_task_id) as itm_cnt"
        ' Joins each task-user row to its task and each task to its project, so only tasks whose
        ' cn_project_id is this project are counted.
        strSql = strSql & " from pms_taskuser a, tn_pms b, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " c"
        strSql = strSql & " where b.object_id = a.cn_task_id and"
        strSql = strSql & " c.object_id = b.cn_project_id and"
        strSql = strSql & " a.cn_reluser_id = " & SelectedUser.ObjectId
        strSql = strSql & " and c.object_id = " & ProjectObject.ObjectId
        sqCountTask.SelectStatement = strSql

        sqCountTask.Run()

        ' A count query always returns one row, so index 0 is present; a user on three of the
        ' project's tasks gives 3.
        Return sqCountTask.QueryResult.Value("ITM_CNT", 0)
    End Function

    ''' <summary>
    ''' Turns the six posted lists into collections, deletes the listed links, then creates or
    ''' retypes links for the current lists, reports the counts and reloads the roster.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Try
            Dim i As Integer
            Dim sPMCurList() As String
            Dim sPLCurList() As String
            Dim sPartCurList() As String
            Dim sPMDelList() As String
            Dim sPLDelList() As String
            Dim sPartDelList() As String
            ' VB Collection indexes start at 1, which is why the loops below run from 1 to Count.
            Dim colPartCur As New Microsoft.VisualBasic.Collection
            Dim colPartDel As New Microsoft.VisualBasic.Collection
            Dim colPM_Cur As New Microsoft.VisualBasic.Collection
            Dim colPL_Cur As New Microsoft.VisualBasic.Collection
            Dim colPM_Del As New Microsoft.VisualBasic.Collection
            Dim colPL_Del As New Microsoft.VisualBasic.Collection

            ' Mid from position 2 drops the leading comma before splitting; for example ",12,34"
            ' becomes "12,34" and then {"12","34"}, while a value of just "," leaves an empty
            ' string and adds nothing.
            If Not (Request.Form("PMCurList") Is Nothing) Then
                If Mid(Request.Form("PMCurList"), 2).Trim <> "" Then
                    sPMCurList = Mid(Request.Form("PMCurList"), 2).Trim.Split(",")
                    If Not (sPMCurList Is Nothing) Then
                        For i = 0 To sPMCurList.Length - 1
                            colPM_Cur.Add(sPMCurList(i))
                        Next
                    End If
                End If
            End If

            ' Ids of managers removed on the client, parsed the same way.
            If Not (Request.Form("PMDelList") Is Nothing) Then
                If Mid(Request.Form("PMDelList"), 2).Trim <> "" Then
                    sPMDelList = Mid(Request.Form("PMDelList"), 2).Trim.Split(",")
                    If Not (sPMDelList Is Nothing) Then
                        For i = 0 To sPMDelList.Length - 1
                            colPM_Del.Add(sPMDelList(i))
                        Next
                    End If
                End If
            End If

            ' Ids of leaders on the client list, parsed the same way.
            If Not (Request.Form("PLCurList") Is Nothing) Then
                If Mid(Request.Form("PLCurList"), 2).Trim <> "" Then
                    sPLCurList = Mid(Request.Form("PLCurList"), 2).Trim.Split(",")
                    If Not (sPLCurList Is Nothing) Then
                        For i = 0 To sPLCurList.Length - 1
                            colPL_Cur.Add(sPLCurList(i))
                        Next
                    End If
                End If
            End If

            ' Ids of leaders removed on the client, parsed the same way.
            If Not (Request.Form("PLDelList") Is Nothing) Then
                If Mid(Request.Form("PLDelList"), 2).Trim <> "" Then
                    sPLDelList = Mid(Request.Form("PLDelList"), 2).Trim.Split(",")
                    If Not (sPLDelList Is Nothing) Then
                        For i = 0 To sPLDelList.Length - 1
                            colPL_Del.Add(sPLDelList(i))
                        Next
                    End If
                End If
            End If

            ' Ids of other participants on the client list, parsed the same way.
            If Not (Request.Form("PartCurList") Is Nothing) Then
                If Mid(Request.Form("PartCurList"), 2).Trim <> "" Then
                    sPartCurList = Mid(Request.Form("PartCurList"), 2).Trim.Split(",")
                    If Not (sPartCurList Is Nothing) Then
                        For i = 0 To sPartCurList.Length - 1
                            colPartCur.Add(sPartCurList(i))
                        Next
                    End If
                End If
            End If

            ' Ids of participants removed on the client, parsed the same way.
            If Not (Request.Form("PartDelList") Is Nothing) Then
                If Mid(Request.Form("PartDelList"), 2).Trim <> "" Then
                    sPartDelList = Mid(Request.Form("PartDelList"), 2).Trim.Split(",")
                    If Not (sPartDelList Is Nothing) Then
                        For i = 0 To sPartDelList.Length - 1
                            colPartDel.Add(sPartDelList(i))
                        Next
                    End If
                End If
            End If

            Dim rProjectObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

            rProjectObject = ProjectObject

            Dim behFlag As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            ' Every delete, link and update below uses behFlag: permissions are checked,
            ' confirmation prompts are answered No, and scripts are not invoked.
            behFlag = SmSession.ObjectStore.DefaultBehavior.Clone
            behFlag.CheckAuthorization = True

            behFlag.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.AnswerNo
            behFlag.InvokeScripts = False

            Dim UpdatedCount As Integer
            Dim DeletedCount As Integer
            UpdatedCount = 0
            DeletedCount = 0

            Dim SmLink As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim sobs As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
            ' All deletes run before any links are created, so an id in both a Del and a Cur list
            ' ends up linked with the type from the Cur list.
            For i = 1 To colPM_Del.Count
                ' Looks up links of the relation class between this project and the posted user
                ' id; only the first one returned is deleted.
                sobs = SmSession.ObjectStore.RetrieveGeneralLinks(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, rProjectObject.ClassId, rProjectObject.ObjectId, SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPM_Del(i))
                If Not sobs Is Nothing Then
                    If sobs.Count > 0 Then
                        Dim so As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                        so = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPM_Del(i)).Clone
                        sobs(0).DeleteEx(behFlag)
                        ' DeletedCount rises only when a link was found, so posted ids with no
                        ' link are passed over.
                        DeletedCount = DeletedCount + 1
                    End If
                End If
            Next

            ' Same delete step for removed leaders.
            For i = 1 To colPL_Del.Count
                sobs = SmSession.ObjectStore.RetrieveGeneralLinks(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, rProjectObject.ClassId, rProjectObject.ObjectId, SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPL_Del(i))
                If Not sobs Is Nothing Then
                    If sobs.Count > 0 Then
                        Dim so As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                        so = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPL_Del(i)).Clone
                        sobs(0).DeleteEx(behFlag)
                        DeletedCount = DeletedCount + 1
                    End If
                End If
            Next

            ' Same delete step for removed participants.
            For i = 1 To colPartDel.Count
                sobs = SmSession.ObjectStore.RetrieveGeneralLinks(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, rProjectObject.ClassId, rProjectObject.ObjectId, SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPartDel(i))
                If Not sobs Is Nothing Then
                    If sobs.Count > 0 Then
                        Dim so As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                        so = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPartDel(i)).Clone
                        sobs(0).DeleteEx(behFlag)
                        DeletedCount = DeletedCount + 1

                    End If
                End If
            Next

            ' Fetched again because the lookup list in ShowProjectUser is local to that method.
            Dim PrjUser As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmLookUpObjects
            PrjUser = SmSession.ObjectStore.GetLookUpList(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId)
            ' For each manager id, either a new link is created or the existing one is reloaded;
            ' the type is then set to PM if it differs.
            For i = 1 To colPM_Cur.Count
                sobs = SmSession.ObjectStore.RetrieveGeneralLinks(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, rProjectObject.ClassId, rProjectObject.ObjectId, SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPM_Cur(i))
                ' A Nothing result and an empty collection are both treated as no existing link,
                ' and a new one is created with behFlag.
                If sobs Is Nothing Then
                    SmLink = rProjectObject.LinkOneLevelEx(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPM_Cur(i)), Nothing, behFlag)
                ElseIf sobs.Count = 0 Then
                    SmLink = rProjectObject.LinkOneLevelEx(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPM_Cur(i)), Nothing, behFlag)
                Else
                    ' An existing link is cloned and retrieved so its CN_LINK_TYPE is read from
                    ' the database before it is compared.
                    SmLink = sobs(0).Clone
                    SmLink.Retrieve()
                End If
                ' UpdatedCount rises only when the type changes, so a user who was already a
                ' manager is not counted again.
                If SmLink.Data.Value("CN_LINK_TYPE") <> PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PM)).Id Then
                    SmLink.Data.Value("CN_LINK_TYPE") = PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PM)).Id
                    SmLink.UpdateEx(behFlag)
                    UpdatedCount = UpdatedCount + 1
                End If
            Next


            ' Same create-or-retype step, with PL as the target type.
            For i = 1 To colPL_Cur.Count
                sobs = SmSession.ObjectStore.RetrieveGeneralLinks(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, rProjectObject.ClassId, rProjectObject.ObjectId, SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPL_Cur(i))
                If sobs Is Nothing Then
                    SmLink = rProjectObject.LinkOneLevelEx(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPL_Cur(i)), Nothing, behFlag)
                ElseIf sobs.Count = 0 Then
                    SmLink = rProjectObject.LinkOneLevelEx(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPL_Cur(i)), Nothing, behFlag)
                Else
                    SmLink = sobs(0).Clone
                    SmLink.Retrieve()
                End If
                If SmLink.Data.Value("CN_LINK_TYPE") <> PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PL)).Id Then
                    SmLink.Data.Value("CN_LINK_TYPE") = PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PL)).Id
                    SmLink.UpdateEx(behFlag)
                    UpdatedCount = UpdatedCount + 1
                End If
            Next

            ' Every other participant id gets the Engineer link type.
            For i = 1 To colPartCur.Count
                sobs = SmSession.ObjectStore.RetrieveGeneralLinks(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, rProjectObject.ClassId, _
            rProjectObject.ObjectId, SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPartCur(i))
                If sobs Is Nothing Then
                    SmLink = rProjectObject.LinkOneLevelEx(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPartCur(i)), Nothing, behFlag)
                ElseIf sobs.Count = 0 Then
                    SmLink = rProjectObject.LinkOneLevelEx(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).ClassId, SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId, colPartCur(i)), Nothing, behFlag)
                Else
                    SmLink = sobs(0).Clone
                    SmLink.Retrieve()
                End If
                If SmLink.Data.Value("CN_LINK_TYPE") <> PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.Engineer)).Id Then
                    SmLink.Data.Value("CN_LINK_TYPE") = PrjUser.ItemByUniqueName(PMSModule.GetUserRole(UserRole.Engineer)).Id
                    SmLink.UpdateEx(behFlag)
                    UpdatedCount = UpdatedCount + 1
                End If
            Next

            ' Retyped links count as added; for example 2 changed and 1 deleted gives "2 members
            ' have been added..." and "1 members have been removed..." on two lines of one alert.
            If UpdatedCount > 0 Or DeletedCount > 0 Then
                Response.Write("<script language='javascript'>alert('" & UpdatedCount & " " & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.ALERTMSG7", "members have been added to the project.") & "\n" & DeletedCount & " " & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.ALERTMSG8", "members have been removed from the project.") & "')</script>")
            Else
                ' Shown when nothing was deleted and no link type changed, even if the posted
                ' lists were not empty.
                Response.Write("<script language='javascript'>alert('" & MyNlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGESETPARTICIPANTS.ALERTMSG9", "Not Changed. Save Canceled.") & "')</script>")
            End If

            ' The project is reloaded and the roster rebuilt, because view state is off and
            ' Page_Load did not call ShowProjectUser on this postback; this also clears the Cur
            ' and Del fields so a second Save does not repeat the same changes.
            ProjectObject.Retrieve()
            ShowProjectUser()
        Catch ex As Exception
            ' Errors are shown as an alert; links already deleted or updated before the failure
            ' are not restored here.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the schedules linked to the project, expands each one into its child nodes with the
    ''' get_expand_pms procedure, sets user_object_id on the schedule and all its expanded nodes to
    ''' rObjectIdPL, then deletes this session's rows from pms_expand; the return value is ERR_NONE
    ''' on every path that does not throw.
    ''' </summary>
    Private Function ChangeScheduleOwner(ByVal rProjectObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal rObjectIdPL As Long) As Integer
        Dim ScheduleCid As Int32
        Dim stSql As String
        Dim lrc As Integer


        ScheduleCid = SmSession.MetaInfo.SmClassByName("Schedule").ClassId

        Dim ebom_class_id() As Int64

        Dim sqSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        sqSchedule = SmSession.ObjectStore.NewSimpleQuery
        sqSchedule.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        ' A schedule may be stored on either side of the relation, so the UNION collects ids from
        ' both directions as one object_id column.
        stSql = "select object_id2 as object_id from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        stSql = stSql & " where class_id1 = " & rProjectObject.ClassId
        stSql = stSql & " and object_id1 = " & rProjectObject.ObjectId
        stSql = stSql & " and class_id2 = " & ScheduleCid
        stSql = stSql & " union"
        stSql = stSql & " select object_id1 as object_id from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        stSql = stSql & " where class_id2 = " & rProjectObject.ClassId
        stSql = stSql & " and object_id2 = " & rProjectObject.ObjectId
        stSql = stSql & " and class_id1 = " & ScheduleCid

        sqSchedule.SelectStatement = stSql
        sqSchedule.Run()
        If sqSchedule.QueryResult.RecordCount > 0 Then
            For i As Integer = 0 To sqSchedule.QueryResult.RecordCount - 1
                ' Procedure call syntax depends on the database: exec with plain arguments on SQL
                ' Server, call with a parenthesized list on Oracle; both pass the schedule id, the
                ' user id and the session name.
                If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
                    stSql = "exec get_expand_pms " & sqSchedule.QueryResult.Value("OBJECT_ID", i) & ","
                    stSql = stSql & SmSession.UserMetaInfo.UserId & ","
                    stSql = stSql & "'" & SmSession.SessionName & "'"
                ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
                    stSql = "call get_expand_pms (" & sqSchedule.QueryResult.Value("OBJECT_ID", i) & ","
                    stSql = stSql & SmSession.UserMetaInfo.UserId & ", '" & SmSession.SessionName & "')"
                End If
                lrc = SmSession.DatabaseConnection.ExecSQL3(stSql)
                ' Commits right after the procedure, before the update that reads pms_expand runs.
                SmSession.DatabaseConnection.TransactionCommit()
                If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtMSSQLServer Then
                    ' The update that follows reads the pms_expand rows tagged with this session's
                    ' name, and the schedule's own id is added by UNION ALL, so the root schedule
                    ' and all its expanded nodes get the new owner.
                    stSql = "update tn_pms set user_object_id = " & rObjectIdPL
                    stSql = stSql & " from (select son_object_id from pms_expand"
                    stSql = stSql & " where Session_name = '" & SmSession.SessionName & "'"
                    stSql = stSql & " union all "
                    stSql = stSql & " select " & sqSchedule.QueryResult.Value("OBJECT_ID", i) & " as son_object_id"
                    stSql = stSql & " ) x"
                    stSql = stSql & " where tn_pms.object_id = x.son_object_id"
                ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.dbtOracle Then
                    ' Same update for Oracle, using IN with a select from dual to add the
                    ' schedule's own id.
                    stSql = "update tn_pms set user_object_id = " & rObjectIdPL
                    stSql = stSql & " where object_id in (select son_object_id from pms_expand where Session_name = '" & SmSession.SessionName & "'"
                    stSql = stSql & " union all  select " & sqSchedule.QueryResult.Value("OBJECT_ID", i) & " as son_object_id from dual)"
                End If
                lrc = SmSession.DatabaseConnection.ExecSQL3(stSql)
                ' Each schedule's ownership change is committed before the next schedule is
                ' expanded.
                SmSession.DatabaseConnection.TransactionCommit()

            Next

            ' Deletes this session's scratch rows once, after all schedules have been handled; the
            ' statement runs only when at least one schedule was found.
            stSql = "delete from pms_expand"
            stSql = stSql & " where session_name = '" & SmSession.SessionName & "'"
            lrc = SmSession.DatabaseConnection.ExecSQL3(stSql)
            SmSession.DatabaseConnection.TransactionCommit()

        End If

        Return ERR_NONE
    End Function
End Class

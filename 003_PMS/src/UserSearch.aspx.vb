' A user-picker page that checks the license, labels its form in the session's language, and lists
' rows from the users table in a repeater for client script to choose from. The AddMode query
' value sets the mode. For project manager or project leader, the first request loads that group's
' members and locks the search fields. Otherwise the page fills role and division lists and waits
' for a search. Page_Load runs on every request, rebuilds an empty dtUser and binds it;
' btnFind_Click, raised by ASP.NET after Load, appends the matching rows to that same table and
' binds again.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Text
Public Class UserSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set from SessionUtility in Page_Load; btnFind_Click runs later in the same request and uses
    ''' it for its query.
    ''' </summary>
    Protected SmSession As ISmSession
    Protected WithEvents cboAndOr As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDivision As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Mode read from the query string in Page_Load; it chooses the role list, the initial rows and
    ''' the argument passed to the client-side fnAddUser.
    ''' </summary>
    Protected AddMode As Integer
    Protected WithEvents btnFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents hidAddMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblRole As System.Web.UI.WebControls.Label
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents lblLogonID As System.Web.UI.WebControls.Label
    Protected WithEvents txtSearchID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSearchResult As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Created empty on every request in Page_Load, with columns in the order that both fill loops
    ''' write by position 0 to 6.
    ''' </summary>
    Protected dtUser As System.Data.DataTable
    Protected WithEvents txtSearchName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSkill As System.Web.UI.WebControls.Label
    Protected WithEvents txtSearchSkill As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDivision As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the translated "No user is selected." text; being Protected, the page markup class
    ''' derived from this one can read it.
    ''' </summary>
    Protected sAlertMsg As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents rptUser As System.Web.UI.WebControls.Repeater
    Protected WithEvents cboRole As System.Web.UI.WebControls.DropDownList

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
    ''' Everything before the IsPostBack test is redone on each request, because the table, headers
    ''' and client attributes are not kept between requests.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            Dim sCnt As Integer
            ' These headers ask browsers and proxies not to cache, so going back to the page
            ' reloads it instead of showing an old result list.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            Dim queryParams As System.Collections.Specialized.NameValueCollection = Request.QueryString
            ' Get returns Nothing for an absent key, and VB's = treats Nothing as equal to "", so
            ' a missing or empty AddMode falls back to ProjectUser; a non-numeric value makes
            ' CType throw into the Catch.
            If queryParams.Get("AddMode") = "" Then
                AddMode = WebUtility.eAddMode.ProjectUser
            Else
                AddMode = CType(queryParams.Get("AddMode"), Integer)
            End If
            ' nb is an optional breadcrumb text shown before the page title.
            Dim strNa As String = queryParams.Get("nb")
            Dim nu As New NlsUtility
            Dim lc As New LC
            'Check license
            SmSession = SessionUtility.SmSession
            ' The license helper returns a fixed token on success; any other reply is treated as
            ' the reason and appended to the translated error, which ends the load in the Catch.
            Dim IsOK As String = lc.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If IsOK <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage _
                    ("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & _
                        " : " & IsOK)
            End If
            'Page Label
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            ' The breadcrumb is HTML-encoded before joining, e.g. nb=Projects gives "Projects>User
            ' Search" with the translated title.
            If strNa <> "" Then lblPageNav.Text = Server.HtmlEncode(strNa) & ">" & lblPageNav.Text
            lblRole.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLROLE", "Role :")
            lblDivision.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLDIVISION", "Division :")
            lblLogonID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLLOGONID", "Logon ID :")
            lblName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLNAME", "Name :")
            lblSkill.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLSKILL", "Skill :")
            lblSearchResult.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLSEARCHRESULT", "Search Result :")
            sAlertMsg = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.ALERTMSG", "No user is selected.")
            ' Builds a startup script that renames the six result-table headers in the browser
            ' with translated texts placed inside single-quoted JavaScript strings; the block runs
            ' only if getRef finds lblTblHead1.
            Dim strTemp As New StringBuilder
            'writes the javascripts
            strTemp = strTemp.Append("<script language='javascript'>")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("if (getRef('lblTblHead1')) {")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("getRef('lblTblHead1').innerText='" & _
                NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLTABLEHEAD1", "Logon ID") & "';")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("getRef('lblTblHead2').innerText='" & _
                NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLTABLEHEAD2", "Name") & "';")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("getRef('lblTblHead3').innerText='" & _
                NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLTABLEHEAD3", "Title") & "';")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("getRef('lblTblHead4').innerText='" & _
                NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLTABLEHEAD4", "Division") & "';")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("getRef('lblTblHead5').innerText='" & _
                NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLTABLEHEAD5", "Skill Group") & "';")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("getRef('lblTblHead6').innerText='" & _
                NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", _
                "PAGEUSERSEARCH.LBLTABLEHEAD6", "Skill") & "';")
            strTemp = strTemp.Append("}")
            strTemp = strTemp.Append(vbCr)
            strTemp = strTemp.Append("</script>")
            ' ASP.NET keeps one startup script per key, so a second registration under SmScript in
            ' the same request adds nothing.
            RegisterStartupScript("SmScript", strTemp.ToString)

            SmSession = SessionUtility.SmSession
            ' The mode goes to the client twice: in the hidden field and as the fnAddUser
            ' argument; returning that function's result lets it cancel the button's postback by
            ' returning false.
            hidAddMode.Value = AddMode
            btnOk.Attributes.Add("onclick", "return fnAddUser(" & AddMode & ")")
            ' Enter in the name box raises the same postback as clicking Find, and "return false"
            ' stops the browser's own form submit so only that postback happens.
            txtSearchName.Attributes.Add("onkeypress", "if (event.keyCode == 13) {" & _
                Me.Page.GetPostBackEventReference(btnFind, ".") & "; return false;}")

            'Initialize DataTable
            dtUser = New DataTable("tblUser")
            dtUser.Columns.Add(New DataColumn("OBJECT_ID", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("LOGIN", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("USER_NAME", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("USER_TITLE", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("USER_DIVISION", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(System.String)))
            dtUser.Columns.Add("TASKNUM", GetType(Integer))
            ' The repeater is bound to the still-empty table; rows are added below or in
            ' btnFind_Click before DataBind.
            rptUser.DataSource = dtUser

            ' First request only; on postbacks the dropdowns keep their items and selections
            ' through view state.
            If Not (IsPostBack) Then
                Dim sQueryRole As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                Dim sSQL As String
                sQueryRole.RunQueryMode = RunQueryModeEnum.QueryDatabase

                'Get Role of User - Show Project Manager and Project Leader only
                Select Case AddMode
                    Case WebUtility.eAddMode.PM
                        cboRole.Items.Add("Project Manager(PM)")
                    Case WebUtility.eAddMode.PL
                        cboRole.Items.Add("Project Leader(PL)")
                    Case WebUtility.eAddMode.ProjectUser
                        cboRole.Items.Clear()
                        cboRole.Items.Add("All")
                        sSQL = "select a.group_name from auth_groups a, TN_USER_PMS_ROLE b"
                        sSQL = sSQL & " where a.group_name = b.description"

                        sQueryRole.SelectStatement = sSQL
                        sQueryRole.Run()

                        For sCnt = 0 To sQueryRole.QueryResult.RecordCount - 1
                            cboRole.Items.Add(sQueryRole.QueryResult.Value("GROUP_NAME", sCnt))
                        Next
                End Select
                ' Index 0 relies on cboAndOr having items declared in the page markup, since no
                ' code here adds any.
                cboAndOr.SelectedIndex = 0
                cboRole.SelectedIndex = 0
                Dim i As Integer, nRecord As Integer
                Dim nRow As DataRow
                ' PM and PL modes load their whole list now and then disable searching;
                ' ProjectUser mode only prepares the filters.
                Select Case AddMode
                    Case WebUtility.eAddMode.PL, WebUtility.eAddMode.PM
                        ' Selects users with a user_group link to the auth group named exactly
                        ' 'Project Manager' or 'Project Leader', sorted by last name then first
                        ' name.
                        sSQL = "select object_id, login, cn_korean_name, first_name, last_name, user_title, user_division,"
                        sSQL = sSQL & " CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from users"
                        sSQL = sSQL & " where object_id in ( select a.usr_object_id from user_group a, auth_groups b"
                        If AddMode = WebUtility.eAddMode.PM Then
                            sSQL = sSQL & " where b.group_name = 'Project Manager'"
                        Else
                            sSQL = sSQL & " where b.group_name = 'Project Leader'"
                        End If
                        sSQL = sSQL & " and b.object_id = a.grp_object_id) order by last_name, first_name"
                        sQueryRole.SelectStatement = sSQL
                        sQueryRole.RunQueryMode = RunQueryModeEnum.QueryDatabase
                        sQueryRole.Run()
                        nRecord = sQueryRole.QueryResult.RecordCount
                        If nRecord > 0 Then
                            For i = 0 To nRecord - 1
                                nRow = dtUser.NewRow
                                nRow(0) = sQueryRole.QueryResult.ValueAsString("OBJECT_ID", i)
                                nRow(1) = sQueryRole.QueryResult.ValueAsString("LOGIN", i)
                                ' The display name is "last, first", e.g. last name Smith and
                                ' first name Ann gives "Smith, Ann".
                                nRow(2) = sQueryRole.QueryResult.ValueAsString("LAST_NAME", i) & _
                                    ", " & sQueryRole.QueryResult.ValueAsString("FIRST_NAME", i)
                                nRow(3) = sQueryRole.QueryResult.ValueAsString("USER_TITLE", i)
                                nRow(4) = sQueryRole.QueryResult.ValueAsString("USER_DIVISION", i)
                                nRow(5) = sQueryRole.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                                nRow(6) = sQueryRole.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                                dtUser.Rows.Add(nRow)
                            Next
                        End If
                        ' With these controls disabled the page only shows the fixed list built
                        ' above.
                        cboDivision.Enabled = False
                        cboAndOr.Enabled = False
                        txtSearchID.Enabled = False
                        txtSearchName.Enabled = False
                        btnFind.Enabled = False
                        cboRole.Enabled = False
                    Case WebUtility.eAddMode.ProjectUser
                        ' ProjectUser mode starts with empty boxes and no rows; results appear
                        ' only after Find.
                        cboDivision.Items.Clear()
                        txtSearchID.Text = ""
                        txtSearchName.Text = ""

                        'Get Division
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                            sSQL = "select distinct ( case len(rtrim(user_division)) when 0 then 'Others'"
                            sSQL = sSQL & " else user_division end) as user_division from users order by 1"
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                            sSQL = "select distinct (decode(length(user_division),1,'Others',user_division))"
                            sSQL = sSQL & " as user_division from users order by 1"
                        End If

                        sQueryRole.SelectStatement = sSQL
                        sQueryRole.RunQueryMode = RunQueryModeEnum.QueryDatabase
                        sQueryRole.Run()
                        nRecord = sQueryRole.QueryResult.RecordCount
                        If nRecord > 0 Then
                            For i = 0 To nRecord - 1
                                cboDivision.Items.Add(sQueryRole.QueryResult.Value("USER_DIVISION", i))
                            Next
                        End If
                        ' "All" is added after the distinct values and selected, so the default
                        ' search has no division test.
                        cboDivision.Items.Add("All")
                        cboDivision.SelectedIndex = cboDivision.Items.Count - 1
                        cboDivision.Enabled = True
                        cboAndOr.Enabled = True
                        txtSearchID.Enabled = True
                        txtSearchName.Enabled = True
                        btnFind.Enabled = True
                End Select
            End If
            ' On a postback the table is still empty here; if Find was clicked, btnFind_Click
            ' fills it and binds again afterwards.
            rptUser.DataBind()
        Catch ex As Exception
            ' Errors are shown as an alert and a first request still renders the page.
            SmShowAlert(Me.Page, ex, False)
            EndFailedPostBack(Me.Page)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one SQL statement from the role, division and And/Or choice plus three text boxes,
    ''' runs it, and appends each row to the dtUser that Page_Load created empty earlier in this
    ''' request.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click
        Try
            Dim sTblName As String = "users"
            Dim sSQL As String, selDiv As String
            Dim sSearchObj As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            Dim i As Integer, nRecord As Integer
            Dim nRow As DataRow
            sSQL = "select object_id, login, cn_korean_name, first_name, last_name, user_title, user_division, CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from " & sTblName
            selDiv = Trim(cboDivision.SelectedValue)
            ' Any casing of "Or" yields "Or" and everything else yields "And", so only those two
            ' words reach the SQL.
            Dim sAndOr As String = If(String.Equals(cboAndOr.SelectedValue, "Or", StringComparison.OrdinalIgnoreCase), "Or", "And")

            ' Role "All" keeps users in any auth group listed in TN_USER_PMS_ROLE; distinct drops
            ' repeats for users who belong to several such groups.
            If cboRole.SelectedValue = "All" Then
                sSQL = sSQL & " where (object_id in (select distinct(a.object_id) as object_id"
                sSQL = sSQL & " from users a, user_group b, (select c.object_id from auth_groups c, "
                sSQL = sSQL & " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                sSQL = sSQL & " Where a.object_id = b.usr_object_id"
                sSQL = sSQL & " and b.grp_object_id = f.object_id)"
            ElseIf cboAndOr.SelectedValue = "Or" And selDiv = "All" Then
                sSQL = sSQL & " where (object_id in (select distinct(a.object_id) as object_id"
                sSQL = sSQL & " from users a, user_group b, (select c.object_id from auth_groups c, "
                sSQL = sSQL & " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                sSQL = sSQL & " Where a.object_id = b.usr_object_id"
                sSQL = sSQL & " and b.grp_object_id = f.object_id)"
            Else
                sSQL = sSQL & " where (object_id in (select distinct(a.object_id) as object_id"
                sSQL = sSQL & " from users a, user_group b, (select c.object_id from auth_groups c"
                sSQL = sSQL & " where c.group_name = '" & SqlText(cboRole.SelectedValue) & "' ) f"
                sSQL = sSQL & " Where a.object_id = b.usr_object_id"
                sSQL = sSQL & " and b.grp_object_id = f.object_id)"
            End If

            ' The role and division tests are closed in one parenthesis, so with "Or" chosen the
            ' and-clauses added below still apply to both.
            Select Case selDiv
                ' "All" adds no division test, leaving only the role subquery inside the
                ' parenthesis.
                Case "All"
                ' 'Others' is how the division list shows a blank division, stored as one space.
                Case "Others"
                    sSQL = sSQL & " " & sAndOr & " user_division = ' '"
                Case Else
                    ' The column is right-trimmed before comparing. E.g. role Project Manager,
                    ' division Sales, Or gives: where (object_id in (…) Or rtrim(user_division) =
                    ' 'Sales').
                    sSQL = sSQL & " " & sAndOr & " rtrim(user_division) = '" & SqlText(selDiv) & "'"
            End Select
            ' Closes the parenthesis opened by "where (" in each of the three role branches above.
            sSQL = sSQL & ")"

            ' All three branches add the same filters: each non-blank box, trimmed, becomes a
            ' %value% substring match joined with "and", so the box filters apply whatever
            ' division is chosen.
            Select Case selDiv
                Case "All"
                    If Trim(txtSearchID.Text) <> "" Then
                        sSQL = sSQL & " and login like '%" & SqlText(Trim(txtSearchID.Text)) & "%'"
                    End If
                    If Trim(txtSearchName.Text) <> "" Then
                        ' The two name tests are wrapped in one parenthesis so their "or" stays
                        ' inside a single and-term; e.g. "an" matches first name Ann or last name
                        ' Grant, case rules following the database collation.
                        sSQL = sSQL & " and (FIRST_NAME like '%" & SqlText(Trim(txtSearchName.Text)) & "%'"
                        sSQL = sSQL & " or LAST_NAME like '%" & SqlText(Trim(txtSearchName.Text)) & "%')"
                    End If
                    If Trim(txtSearchSkill.Text) <> "" Then
                        ' Skill text is matched against CN_SKILL_CATEGORY2 only.
                        sSQL = sSQL & " and CN_SKILL_CATEGORY2 like '%" & SqlText(Trim(txtSearchSkill.Text)) & "%'"
                    End If

                Case "Others"
                    If Trim(txtSearchID.Text) <> "" Then
                        sSQL = sSQL & " and login like '%" & SqlText(Trim(txtSearchID.Text)) & "%'"
                    End If
                    If Trim(txtSearchName.Text) <> "" Then
                        sSQL = sSQL & " and (FIRST_NAME like '%" & SqlText(Trim(txtSearchName.Text)) & "%'"
                        sSQL = sSQL & " or LAST_NAME like '%" & SqlText(Trim(txtSearchName.Text)) & "%')"
                    End If
                    If Trim(txtSearchSkill.Text) <> "" Then
                        sSQL = sSQL & " and CN_SKILL_CATEGORY2 like '%" & SqlText(Trim(txtSearchSkill.Text)) & "%'"
                    End If
                Case Else
                    If Trim(txtSearchID.Text) <> "" Then
                        sSQL = sSQL & " and login like '%" & SqlText(Trim(txtSearchID.Text)) & "%'"
                    End If
                    If Trim(txtSearchName.Text) <> "" Then
                        sSQL = sSQL & " and (FIRST_NAME like '%" & SqlText(Trim(txtSearchName.Text)) & "%'"
                        sSQL = sSQL & " or LAST_NAME like '%" & SqlText(Trim(txtSearchName.Text)) & "%')"
                    End If
                    If Trim(txtSearchSkill.Text) <> "" Then
                        sSQL = sSQL & " and CN_SKILL_CATEGORY2 like '%" & SqlText(Trim(txtSearchSkill.Text)) & "%'"
                    End If

            End Select

            sSearchObj.SelectStatement = sSQL
            sSearchObj.RunQueryMode = RunQueryModeEnum.QueryDatabase
            sSearchObj.Run()
            nRecord = sSearchObj.QueryResult.RecordCount
            ' Page_Load left dtUser empty, so after these appends the repeater shows only this
            ' search's results.
            If nRecord > 0 Then
                For i = 0 To nRecord - 1
                    nRow = dtUser.NewRow
                    nRow(0) = sSearchObj.QueryResult.ValueAsString("OBJECT_ID", i)
                    nRow(1) = sSearchObj.QueryResult.ValueAsString("LOGIN", i)
                    nRow(2) = sSearchObj.QueryResult.ValueAsString("LAST_NAME", i) & _
                        ", " & sSearchObj.QueryResult.ValueAsString("FIRST_NAME", i)
                    nRow(3) = sSearchObj.QueryResult.ValueAsString("USER_TITLE", i)
                    nRow(4) = sSearchObj.QueryResult.ValueAsString("USER_DIVISION", i)
                    nRow(5) = sSearchObj.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                    nRow(6) = sSearchObj.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                    dtUser.Rows.Add(nRow)
                Next
            End If
            rptUser.DataBind()
        Catch ex As Exception
            ' Errors here only raise an alert; the search controls and the earlier bound state
            ' stay as Page_Load left them.
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    'Doubles single quotes so that a value can stand inside an SQL string literal
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing becomes an empty string so callers can concatenate without a null check; e.g.
        ' O'Neil becomes O''Neil, which the database reads back as O'Neil.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

    End Sub

End Class

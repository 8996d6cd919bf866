' Lets a user search the SmarTeam users table and pick people, with the mode taken from the
' AddMode query value. Page_Load translates the labels, checks the license, registers a script
' that sets the result table headers, and binds an empty seven-column table to the repeater. On
' the first request it also fills the role and division lists, or, in PM and PL modes, loads the
' users of that group at once and locks the filters. btnFind_Click builds a SQL statement from
' role, And/Or, division, logon ID and name, and fills the same table. Page_Load runs before the
' click handler on each postback, so SmSession and dtUser are ready when the handler uses them.
Imports System.Text.StringBuilder
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation.SessionUtility

Public Class UserSearchForResource
    Inherits System.Web.UI.Page
    'SM Global variables
  
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Mode from the query string, compared with WebUtility.eAddMode values; it picks the role
    ''' list, the preloaded rows and which filters stay enabled.
    ''' </summary>
    Protected AddMode As Integer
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
    ''' Rebuilt empty on every request; only rows added in the same request reach the repeater.
    ''' </summary>
    Protected dtUser As DataTable
    ''' <summary>
    ''' Protected, so the page markup, which derives from this class, can read the translated alert
    ''' text.
    ''' </summary>
    Protected sAlertMsg As String

    ''' <summary>
    ''' The steps in the Try block run in order: labels, session, license, header script, mode,
    ''' table and first-request lists. A failure at any step skips all the steps after it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            'Nls load
            Dim objNlsUtillity As New NlsUtility
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            ' The navigation label reuses the subject text behind a fixed prefix.
            lblPageNav.Text = "Smart Project>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            lblRole.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLROLE", "Role :")
            lblDivision.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLDivision", "Division :")

            lblLogonID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLLOGONID", "Logon ID :")
            lblName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLNAME", "Name :")
            lblSearchResult.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLSEARCHRESULT", "Search Result :")
            sAlertMsg = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.ALERTMSG", "No user is selected.")

            ' Cached in a field so btnFind_Click, which runs later in the same request, can use
            ' the same session.
            SmSession = SessionUtility.SmSession

            Dim oLicenseCheck As New LC
            Dim sLicenseResult As String
            sLicenseResult = oLicenseCheck.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' Any result other than the exact expected token stops the page; the thrown message
            ' carries the returned text after the translated prefix.
            If sLicenseResult <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & sLicenseResult)
            End If

            'Page level script.
            Dim sScriptBuffer As New System.Text.StringBuilder
            ' Append returns the same builder, so assigning it back changes nothing.
            sScriptBuffer = sScriptBuffer.Append("<script language='javascript'>")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))

            ' Only the first header element is tested; all six headers are set inside that test.
            sScriptBuffer = sScriptBuffer.Append("if (getRef('lblTblHead1')) {")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("getRef('lblTblHead1').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLTABLEHEAD1", "Logon ID") & "';")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("getRef('lblTblHead2').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLTABLEHEAD2", "Name") & "';")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("getRef('lblTblHead3').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLTABLEHEAD3", "Title") & "';")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("getRef('lblTblHead4').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLTABLEHEAD4", "Division") & "';")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("getRef('lblTblHead5').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLTABLEHEAD5", "Skill Group") & "';")
            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("getRef('lblTblHead6').innerText='" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERSEARCH.LBLTABLEHEAD6", "Skill") & "';")
            sScriptBuffer = sScriptBuffer.Append("}")


            sScriptBuffer = sScriptBuffer.Append(ChrW(13))
            sScriptBuffer = sScriptBuffer.Append("</script>")

            ' Registered under the key "SmScript", so a second registration with that key in the
            ' same request would be ignored.
            Page.RegisterStartupScript("SmScript", sScriptBuffer.ToString)

            'Get the add mode
            Dim qsc As System.Collections.Specialized.NameValueCollection = Request.QueryString
            ' A missing AddMode gives Nothing, which VB treats as equal to "", so both missing and
            ' empty fall back to ProjectUser.
            If qsc.Get("AddMode") = "" Then
                AddMode = WebUtility.eAddMode.ProjectUser
            Else
                AddMode = CInt(qsc.Get("AddMode"))
            End If
            ' Kept in a hidden field so client script can read the mode.
            hidAddMode.Value = CStr(AddMode)

            'To click btnFind with Enter key
            txtSearchName.Attributes.Add("onkeypress", "if (event.keyCode == 13) {" + Me.Page.GetPostBackEventReference(btnFind, ".") + "; return false;}")

            'Create data table
            dtUser = New DataTable("tblUser")
            ' Rows are filled by position, drUser(0) to drUser(6), so this column order must match
            ' the fill loops in both handlers.
            dtUser.Columns.Add(New DataColumn("OBJECT_ID", GetType(String)))
            dtUser.Columns.Add(New DataColumn("LOGIN", GetType(String)))
            dtUser.Columns.Add(New DataColumn("USER_NAME", GetType(String)))
            dtUser.Columns.Add(New DataColumn("USER_TITLE", GetType(String)))
            dtUser.Columns.Add(New DataColumn("USER_DIVISION", GetType(String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(String)))

            ' The table is bound now and filled later; DataBind at the end of each handler shows
            ' whatever rows were added by then.
            rptUser.DataSource = dtUser

            ' The lists, the default selections and the PM/PL rows are built only once; postbacks
            ' rely on the controls' view state.
            If Not IsPostBack Then

                'Default search role
                Dim sSql As String
                Dim smQry As ISmSimpleQuery
                ' One query object is reused for the role list and then for the second query; each
                ' Run replaces SelectStatement and the result.
                smQry = SmSession.ObjectStore.NewSimpleQuery
                smQry.RunQueryMode = RunQueryModeEnum.QueryDatabase
                Select Case AddMode

                    ' PM and PL modes get a single fixed role entry; the list query runs only in
                    ' ProjectUser mode.
                    Case WebUtility.eAddMode.PM
                        cboRole.Items.Add("Project Manager(PM)")
                    Case WebUtility.eAddMode.PL
                        cboRole.Items.Add("Project Leader(PL)")
                    Case WebUtility.eAddMode.ProjectUser
                        cboRole.Items.Clear()
                        cboRole.Items.Add("All")
                        ' Lists only groups whose name matches a description in TN_USER_PMS_ROLE,
                        ' after the leading "All" entry.
                        sSql = "select a.group_name from auth_groups a, TN_USER_PMS_ROLE b"
                        sSql += " where a.group_name = b.description"
                        smQry.SelectStatement = sSql
                        smQry.Run()
                        Dim i As Integer
                        For i = 0 To smQry.QueryResult.RecordCount - 1
                            cboRole.Items.Add(smQry.QueryResult.Value("GROUP_NAME", i))
                        Next i
                End Select
                cboAndOr.SelectedIndex = 0

                ' Selects the first entry, so "All" in ProjectUser mode and the single fixed role
                ' in PM and PL modes.
                cboRole.SelectedIndex = 0

                Select Case AddMode
                    Case WebUtility.eAddMode.PM, WebUtility.eAddMode.PL
                        ' Users are selected through user_group membership in the one fixed group,
                        ' then sorted by last and first name.
                        sSql = "select object_id, login, cn_korean_name, first_name, last_name, user_title, user_division,"
                        sSql += " CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from users"
                        sSql += " where object_id in ( select a.usr_object_id from user_group a, auth_groups b"
                        If AddMode = WebUtility.eAddMode.PM Then
                            sSql += " where b.group_name = 'Project Manager'"
                        Else
                            sSql += " where b.group_name = 'Project Leader'"
                        End If
                        sSql += " and b.object_id = a.grp_object_id) order by last_name, first_name"

                        smQry.SelectStatement = sSql
                        smQry.RunQueryMode = RunQueryModeEnum.QueryDatabase '.SQL_ODBC
                        smQry.Run()
                        Dim i As Integer
                        Dim iCount As Integer = smQry.QueryResult.RecordCount
                        If iCount > 0 Then
                            Dim drUser As DataRow
                            For i = 0 To iCount - 1
                                drUser = dtUser.NewRow
                                drUser(0) = smQry.QueryResult.ValueAsString("OBJECT_ID", i)
                                drUser(1) = smQry.QueryResult.ValueAsString("LOGIN", i)
                                ' The display name is last name, a space, then first name; "Kim"
                                ' and "Jin" give "Kim Jin".
                                drUser(2) = smQry.QueryResult.ValueAsString("LAST_NAME", i) & " " & smQry.QueryResult.ValueAsString("FIRST_NAME", i)
                                drUser(3) = smQry.QueryResult.ValueAsString("USER_TITLE", i)
                                drUser(4) = smQry.QueryResult.ValueAsString("USER_DIVISION", i)
                                drUser(5) = smQry.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                                drUser(6) = smQry.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                                dtUser.Rows.Add(drUser)
                            Next i
                        End If
                        ' In PM and PL modes the preloaded list is final, so every search control
                        ' is turned off.
                        cboDivision.Enabled = False
                        cboAndOr.Enabled = False
                        txtSearchName.Enabled = False
                        btnFind.Enabled = False
                        cboRole.Enabled = False

                    Case WebUtility.eAddMode.ProjectUser
                        cboDivision.Items.Clear()
                        txtSearchName.Text = ""
                        ' The division list differs by database type. Both forms show a blank
                        ' division as "Others", and the search treats "Others" as a single space.
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                            sSql = "select distinct ( case len(rtrim(user_division)) when 0 then 'Others'"
                            sSql += " else user_division end) as user_division from users order by 1"
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then

                            ' On Oracle a division of length 1 is shown as "Others"; on SQL Server
                            ' any division that trims to empty is.
                            sSql = "select distinct (decode(length(user_division),1,'Others',user_division))"
                            sSql += " as user_division from users order by 1"

                        End If

                        smQry.SelectStatement = sSql
                        smQry.RunQueryMode = RunQueryModeEnum.QueryDatabase '.SQL_ODBC
                        smQry.Run()
                        Dim i As Integer
                        Dim iCount As Integer = smQry.QueryResult.RecordCount
                        If iCount > 0 Then
                            For i = 0 To iCount - 1
                                cboDivision.Items.Add(smQry.QueryResult.Value("USER_DIVISION", i))
                            Next i
                        End If
                        ' "All" is added last and selected by default, so with no division chosen
                        ' no division clause is added.
                        cboDivision.Items.Add("All")
                        cboDivision.SelectedIndex = cboDivision.Items.Count - 1
                        cboDivision.Enabled = True
                        cboAndOr.Enabled = True
                        txtSearchName.Enabled = True
                        btnFind.Enabled = True
                End Select
            End If

            ' Binds the rows added above, or an empty table on a postback, before any click
            ' handler rebinds.
            rptUser.DataBind()
        Catch ex As Exception
            ' Every failure here, including the license check, a non-numeric AddMode or a failing
            ' query, is shown as an alert, and a first request still renders the page.
            SmShowAlert(Page, ex, False)
            EndFailedPostBack(Page)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the search SQL in four stages: role clause, division clause, closing parenthesis,
    ''' then logon ID and name filters. It adds the results to dtUser, which Page_Load has just
    ''' rebuilt empty.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click

        Try
            Dim sSql As String
            Dim sTable As String

            'Get search fields

            sTable = "users"

            'Find data
            Dim smQry As ISmSimpleQuery
            smQry = SmSession.ObjectStore.NewSimpleQuery
            ' The column list matches the one in the PM/PL preload, so the same fill loop works
            ' for both.
            sSql = "select object_id, login, cn_korean_name, first_name, last_name, user_title, user_division, CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from " & sTable


            Dim sDivision As String
            ' The selected division is trimmed before it is compared with "All" and "Others" and
            ' put into the SQL.
            sDivision = Trim(cboDivision.SelectedValue)

            Dim tmpLoginID As String
            Dim tmpWhereLoginID As String
            Dim tmpUserName As String
            Dim tmpWhereUserName As String
            Dim tmpAndOr As String
            Dim tmpRole As String

            ' The role clause opens a parenthesis, "where (object_id in (...)", that stays open
            ' until the division clause has been added.
            Select Case cboRole.SelectedValue
                Case "All"
                    sSql += " where (object_id in (select distinct(a.object_id) as object_id"
                    sSql += " from users a, user_group b, (select c.object_id from auth_groups c, "
                    sSql += " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                    sSql += " Where a.object_id = b.usr_object_id"
                    sSql += " and b.grp_object_id = f.object_id)"
                Case Else
                    ' With Or and division "All" there is no division clause to join, so the role
                    ' filter is widened to any PMS role, as for "All".
                    If cboAndOr.SelectedValue = "Or" And sDivision = "All" Then
                        sSql += " where (object_id in (select distinct(a.object_id) as object_id"
                        sSql += " from users a, user_group b, (select c.object_id from auth_groups c, "
                        sSql += " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                        sSql += " Where a.object_id = b.usr_object_id"
                        sSql += " and b.grp_object_id = f.object_id)"
                    Else
                        sSql += " where (object_id in (select distinct(a.object_id) as object_id"
                        sSql += " from users a, user_group b, (select c.object_id from auth_groups c"
                        ' Single quotes are doubled, so a role such as O'Neil becomes 'O''Neil' in
                        ' the SQL.
                        sSql += " where c.group_name = '" & cboRole.SelectedValue.Replace("'", "''") & "' ) f"
                        sSql += " Where a.object_id = b.usr_object_id"
                        sSql += " and b.grp_object_id = f.object_id)"
                    End If
            End Select

            ' The division clause is joined with And or Or from cboAndOr, inside one parenthesis
            ' with the role test. The logon ID and name clauses below always use And, whatever
            ' cboAndOr says, and so apply to both.
            Select Case sDivision
                ' No clause, so the statement holds only the role test.
                Case "All"
                ' "Others" is how the division list shows a blank division, stored as one space.
                Case "Others"
                    sSql += " " & SqlConjunction(cboAndOr.SelectedValue) & " user_division = ' '"
                Case Else
                    ' Example: role "Project Manager", And, division "Sales" adds "And
                    ' rtrim(user_division) = 'Sales'" inside the open parenthesis.
                    sSql += " " & SqlConjunction(cboAndOr.SelectedValue) & " rtrim(user_division) = '" & sDivision.Replace("'", "''") & "'"
            End Select
            ' Closes the parenthesis opened by the role clause, so the logon ID and name filters
            ' apply to the combined role and division test.
            sSql += ")"



            ' All three branches append the same logon ID and name filters, whatever the division.
            Select Case sDivision

                Case "All"
                    ' A blank or "*" entry adds no logon filter.
                    If Trim(txtSearchID.Text) <> "" And Trim(txtSearchID.Text) <> "*" Then
                        tmpLoginID = "" : tmpLoginID = txtSearchID.Text
                        ' The text box holds the quote-doubled value only while the clause is
                        ' built and gets the typed text back at the end of the line, so the page
                        ' shows what the user entered.
                        tmpWhereLoginID = txtSearchID.Text : tmpWhereLoginID = tmpWhereLoginID.Replace("'", "''")
                        txtSearchID.Text = tmpWhereLoginID
                        sSql += " and login like '%" & Trim(txtSearchID.Text) & "%'" : txtSearchID.Text = tmpLoginID
                    End If
                    If Trim(txtSearchName.Text) <> "" And Trim(txtSearchName.Text) <> "*" Then : tmpUserName = "" : tmpUserName = txtSearchName.Text

                        tmpWhereUserName = txtSearchName.Text : tmpWhereUserName = tmpWhereUserName.Replace("'", "''")
                        txtSearchName.Text = tmpWhereUserName
                        ' A substring match on either first or last name; "an" matches both "Dan"
                        ' and "Anna".
                        sSql += " and (FIRST_NAME like '%" & Trim(txtSearchName.Text) & "%'"
                        sSql += " or LAST_NAME like '%" & Trim(txtSearchName.Text) & "%')"
                        txtSearchName.Text = tmpUserName
                    End If

                Case "Others"
                    If Trim(txtSearchID.Text) <> "" And Trim(txtSearchID.Text) <> "*" Then
                        tmpLoginID = "" : tmpLoginID = txtSearchID.Text
                        tmpWhereLoginID = txtSearchID.Text : tmpWhereLoginID = tmpWhereLoginID.Replace("'", "''")
                        txtSearchID.Text = tmpWhereLoginID
                        sSql += " and login like '%" & Trim(txtSearchID.Text) & "%'" : txtSearchID.Text = tmpLoginID
                    End If
                    If Trim(txtSearchName.Text) <> "" And Trim(txtSearchName.Text) <> "*" Then : tmpUserName = "" : tmpUserName = txtSearchName.Text

                        tmpWhereUserName = txtSearchName.Text : tmpWhereUserName = tmpWhereUserName.Replace("'", "''")
                        txtSearchName.Text = tmpWhereUserName
                        sSql += " and (FIRST_NAME like '%" & Trim(txtSearchName.Text) & "%'"
                        sSql += " or LAST_NAME like '%" & Trim(txtSearchName.Text) & "%')"
                        txtSearchName.Text = tmpUserName
                    End If


                Case Else
                    If Trim(txtSearchID.Text) <> "" And Trim(txtSearchID.Text) <> "*" Then
                        tmpLoginID = "" : tmpLoginID = txtSearchID.Text
                        tmpWhereLoginID = txtSearchID.Text : tmpWhereLoginID = tmpWhereLoginID.Replace("'", "''")
                        txtSearchID.Text = tmpWhereLoginID
                        sSql += " and login like '%" & Trim(txtSearchID.Text) & "%'" : txtSearchID.Text = tmpLoginID
                    End If
                    If Trim(txtSearchName.Text) <> "" And Trim(txtSearchName.Text) <> "*" Then : tmpUserName = "" : tmpUserName = txtSearchName.Text

                        tmpWhereUserName = txtSearchName.Text : tmpWhereUserName = tmpWhereUserName.Replace("'", "''")
                        txtSearchName.Text = tmpWhereUserName
                        sSql += " and (FIRST_NAME like '%" & Trim(txtSearchName.Text) & "%'"
                        sSql += " or LAST_NAME like '%" & Trim(txtSearchName.Text) & "%')"
                        txtSearchName.Text = tmpUserName
                    End If

            End Select

            ' The finished statement runs directly against the database; no rows leaves the table
            ' empty.
            smQry.SelectStatement = sSql
            smQry.RunQueryMode = RunQueryModeEnum.QueryDatabase '.SQL_ODBC
            smQry.Run()
            Dim i As Integer
            Dim iCount As Integer = smQry.QueryResult.RecordCount
            If iCount > 0 Then
                Dim drUser As DataRow
                For i = 0 To iCount - 1
                    drUser = dtUser.NewRow
                    drUser(0) = smQry.QueryResult.ValueAsString("OBJECT_ID", i)
                    drUser(1) = smQry.QueryResult.ValueAsString("LOGIN", i)
                    ' Same row layout as the PM/PL preload in Page_Load.
                    drUser(2) = smQry.QueryResult.ValueAsString("LAST_NAME", i) & " " & smQry.QueryResult.ValueAsString("FIRST_NAME", i)
                    drUser(3) = smQry.QueryResult.ValueAsString("USER_TITLE", i)
                    drUser(4) = smQry.QueryResult.ValueAsString("USER_DIVISION", i)
                    drUser(5) = smQry.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                    drUser(6) = smQry.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                    dtUser.Rows.Add(drUser)
                Next i
            End If

            rptUser.DataBind()

        Catch ex As Exception
            ' Errors are shown as an alert only; no failed-postback handling is called here,
            ' unlike in Page_Load.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Trims the value and compares it case-insensitively, so "or" and " OR " give "Or", while
    ''' "And", an empty value or any other text gives "And".
    ''' </summary>
    Private Function SqlConjunction(ByVal sValue As String) As String
        If String.Equals(Trim(sValue), "Or", StringComparison.OrdinalIgnoreCase) Then Return "Or"
        Return "And"
    End Function
End Class

' Renders a read-only attribute page for one project task. Page_Load reads an object id and class
' id from the query string and loads the task through the session's object store into
' SelectedTask. It then calls the Show methods in turn, each filling one server control: the info
' table with a status message, the WBS tree, and the tables of assigned users, predecessor tasks
' and linked documents. Every Show method reads SelectedTask and SmSession, so both must be set
' first. Most SQL is built in two dialects, chosen by whether the session's database is SQL Server
' or Oracle. Any exception during loading is reported as an alert rather than a broken page.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports PMSinfo
Imports PMS.PMSModule

''' <summary>
''' Page class for the task attribute form; its fields hold per-request state that Page_Load sets up
''' before any section is rendered.
''' </summary>
Public Class TaskAttrib
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Assigned from SessionUtility at the start of Page_Load; every query, metadata lookup and
    ''' commit in the Show methods goes through it.
    ''' </summary>
    Dim SmSession As ISmSession
    ''' <summary>
    ''' Section flags are reset to False at the start of each Page_Load; only bInfo is set to True,
    ''' and only after all sections have rendered.
    ''' </summary>
    Dim bInfo As Boolean
    Dim bLocation As Boolean
    Dim bProgress As Boolean
    Dim bOperator As Boolean
    Dim bPrecedence As Boolean

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' tblMsg receives the two-column info table and lblMsg the status sentence, both written by
    ''' ShowInfo.
    ''' </summary>
    Protected WithEvents tblMsg As System.Web.UI.WebControls.Table
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtCommentIssue As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCommentPL As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Tree control from the Microsoft.Web.UI.WebControls library; ShowLocation adds the WBS nodes
    ''' to it and marks one as selected.
    ''' </summary>
    Protected WithEvents tvWBS As Microsoft.Web.UI.WebControls.TreeView
    Protected WithEvents tblOperator As System.Web.UI.WebControls.Table
    Protected WithEvents tblPrecedence As System.Web.UI.WebControls.Table
    Protected WithEvents lblMenuInfo As System.Web.UI.WebControls.Label
    Protected WithEvents lblMenuWBS As System.Web.UI.WebControls.Label
    Protected WithEvents lblMenuCharger As System.Web.UI.WebControls.Label
    Protected WithEvents lblMenuPrec As System.Web.UI.WebControls.Label
    Protected WithEvents lblTaskInfomation As System.Web.UI.WebControls.Label
    Protected WithEvents lblPLComment As System.Web.UI.WebControls.Label
    Protected WithEvents lblIssues As System.Web.UI.WebControls.Label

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
    ''' Task loaded in Page_Load from the oid and cid query values. It is Nothing when no object
    ''' matches, and then no section is rendered.
    ''' </summary>
    Dim SelectedTask As ISmObject
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeliver As System.Web.UI.WebControls.Label
    Protected WithEvents tblDeliver As System.Web.UI.WebControls.Table
    ''' <summary>
    ''' A new instance is made on each load, but the captions are read through the type-level call
    ''' NlsUtility.GetTranslatedMessage, with a resource group, a key and the English text as the
    ''' last argument.
    ''' </summary>
    Dim MyNlsUtility As NlsUtility

    ''' <summary>
    ''' Sets no-cache headers and captions, loads the task, and if it exists renders every section,
    ''' sets the browser title and shows today's date. Everything runs inside one Try, so a failure
    ''' in any section stops the rest.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' These three headers ask browsers and proxies not to keep a copy, so going back or
            ' reloading fetches current task data; an Expires value of -1 marks the response as
            ' already expired.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            MyNlsUtility = New NlsUtility()

            ' Captions are translated before the task is loaded, so the menu and section labels
            ' appear even when the task cannot be found.
            Me.lblMenuInfo.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.MENUINFO", "Infomation")
            Me.lblMenuWBS.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.MENUWBS", "WBS")
            Me.lblMenuCharger.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.MENUCHARGER", "Charger")
            Me.lblMenuPrec.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.MENUPREC", "Precedence Task")
            Me.lblDeliver.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.MENUDELIVER", "Deliverables")
            Me.lblTaskInfomation.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTASKINFOMATION", "Task Infomation")
            Me.lblPLComment.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLPLCOMMENT", "PL Comment")
            Me.lblIssues.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLISSUES", "Issues &amp; Solutions")

            ' The flags are cleared on every request because page fields do not survive between
            ' requests.
            bInfo = False
            bLocation = False
            bProgress = False
            bOperator = False
            bPrecedence = False

            SmSession = SessionUtility.SmSession

            ' The query values are converted implicitly to numbers: a missing oid or cid becomes
            ' 0, and a non-numeric one throws and ends in the alert below.
            Dim lID As Long = Request.QueryString("oid")
            Dim ClassId As Integer = Request.QueryString("cid")
            Dim NaviBar As String = Request.QueryString("nb")
            SelectedTask = SmSession.ObjectStore.RetrieveObject(ClassId, lID)
            ' With no matching task the method returns quietly, leaving the captions set but the
            ' tables, tree and date empty.
            If SelectedTask Is Nothing Then
                Exit Sub
            Else


                Me.lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.PAGESUBJECT", "Task Attribute")
                Me.lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.PAGESUBJECT", "Task Attribute")
                ' nb carries the navigation trail of the calling page and is HTML-encoded before
                ' use, so nb = Projects gives Projects>Task Attribute. Without nb, the trail
                ' starts at Smart Project.
                If NaviBar <> "" Then
                    Me.lblPageNav.Text = Server.HtmlEncode(NaviBar) & ">" & Me.lblPageNav.Text
                Else
                    Me.lblPageNav.Text = "Smart Project" & ">" & Me.lblPageNav.Text
                End If

                ' ShowInfo reads only the loaded task. The other four each query rows related to
                ' SelectedTask.ObjectId. ShowLocation writes and then deletes work rows keyed by
                ' user id and session name, so two overlapping requests from the same session
                ' would read the same rows.
                ShowInfo()
                ShowLocation()
                ShowOperator()
                ShowPrecedence()
                ShowDeliverables()

                bInfo = True

                ' The task name goes inside a single-quoted JavaScript string in a startup script
                ' block, so it is escaped by EncodeScriptString, not HTML-encoded. The script sets
                ' the browser title once the page loads.
                RegisterStartupScript("SmScript", "<script language='javascript'>document.title = 'Registration Info - [" & EncodeScriptString(SelectedTask.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME"))) & "]';</script>")

                ' Today's date in the server culture's long date format.
                Me.lblDate.Text = DateTime.Now.ToLongDateString()
            End If

        Catch er As Exception
            ' Any exception from the session, the queries or the rendering lands here and is
            ' passed with the page to SmShowAlert. Sections already added before the failure
            ' remain on the page.
            MyPMSModule.SmShowAlert(Page, er, False)
        End Try


    End Sub

    ''' <summary>
    ''' Escapes text for use inside a JavaScript string literal in either quote style. Backslash and
    ''' both quote marks get a leading backslash. Angle brackets become hex escapes, so text like
    ''' &lt;/script&gt; cannot close the block. CR, LF and U+2028/U+2029 become escape sequences,
    ''' because a raw line break would end the literal. Nothing gives an empty string, and
    ''' O'Neil&lt;b&gt; gives O\'Neil\x3cb\x3e.
    ''' </summary>
    Private Shared Function EncodeScriptString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(s.Length)
        ' Each character is handled exactly once, so the backslashes added for other characters
        ' are never doubled themselves.
        For Each c As Char In s
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case "<"c
                    sb.Append("\x3c")
                Case ">"c
                    sb.Append("\x3e")
                Case ChrW(13)
                    sb.Append("\r")
                Case ChrW(10)
                    sb.Append("\n")
                Case ChrW(&H2028)
                    sb.Append("\u2028")
                Case ChrW(&H2029)
                    sb.Append("\u2029")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the WBS tree. The pms_tree_imp procedure writes parent/child rows for the selected
    ''' task into tn_pms_imp, keyed by user id and session name. Those rows are read back with
    ''' tn_pms joined for both ends and turned into nested nodes, then the work rows are deleted.
    ''' Each write is committed right after it runs.
    ''' </summary>
    Private Sub ShowLocation()

        Dim SQL As String
        Dim nProjClass As Integer
        Dim ProjectRoot As ISmObject
        Dim nTaskClass As Integer
        Dim oLocSearch As ISmSimpleQuery
        Dim RecCount As Integer
        Dim ret As Integer

        nProjClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).ClassId
        nTaskClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId

        oLocSearch = SmSession.ObjectStore.NewSimpleQuery
        oLocSearch.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase

        'tree를 만든다

        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            ' The SQL Server branches use T-SQL syntax (exec, convert style 120, LEFT OUTER JOIN) and
            ' the Oracle branches use Oracle syntax (call, to_char, (+)). A change to one branch
            ' has to be mirrored in the other.
            SQL = "exec pms_tree_imp " & SelectedTask.ObjectId & ","
            ' The procedure gets the task's object id, the user id and the session name, and the
            ' same user id and session name filter the select and delete below. The session name
            ' is single-quoted with embedded quotes doubled.
            SQL = SQL & SmSession.UserMetaInfo.UserId & ","
            SQL = SQL & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            ' Oracle takes the same three arguments in the same order, inside parentheses after
            ' call.
            SQL = "call pms_tree_imp (" & SelectedTask.ObjectId & ","
            SQL = SQL & SmSession.UserMetaInfo.UserId & ","
            SQL = SQL & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If

        ret = SmSession.DatabaseConnection.ExecSQL3(SQL)
        ' The procedure's rows are committed before the select below reads them through a separate
        ' query object.
        SmSession.DatabaseConnection.TransactionCommit()

        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            ' Each row pairs a parent b and a child c from tn_pms through par_object_id and
            ' son_object_id. The child's ids, name and progress label the nodes; the parent's id
            ' and name are used only from the first row, which becomes the root. Sorting by ilevel
            ' descending puts the highest level first.
            SQL = "select a.ilevel, b.class_id, b.object_id as object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            SQL = SQL & "c.class_id as son_class_id, c.object_id as son_object_id,"
            SQL = SQL & "c." & GetRealName(SmSession, "PMS_ID") & " as son_pms_id, c." & GetRealName(SmSession, "PMS_NAME") & " as son_pms_name,"
            SQL = SQL & "c.cn_progress as son_progress"
            SQL = SQL & " from tn_pms_imp a, tn_pms b, tn_pms c"
            SQL = SQL & " where a.user_id = " & SmSession.UserMetaInfo.UserId
            SQL = SQL & " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            SQL = SQL & " and b.object_id = a.par_object_id"
            SQL = SQL & " and c.object_id = a.son_object_id"
            SQL = SQL & " order by a.ilevel desc"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            ' Identical to the SQL Server select; comma joins and plain column aliases work in
            ' both dialects.
            SQL = "select a.ilevel, b.class_id, b.object_id as object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            SQL = SQL & "c.class_id as son_class_id, c.object_id as son_object_id,"
            SQL = SQL & "c." & GetRealName(SmSession, "PMS_ID") & " as son_pms_id, c." & GetRealName(SmSession, "PMS_NAME") & " as son_pms_name,"
            SQL = SQL & "c.cn_progress as son_progress"
            SQL = SQL & " from tn_pms_imp a, tn_pms b, tn_pms c"
            SQL = SQL & " where a.user_id = " & SmSession.UserMetaInfo.UserId
            SQL = SQL & " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
            SQL = SQL & " and b.object_id = a.par_object_id"
            SQL = SQL & " and c.object_id = a.son_object_id"
            SQL = SQL & " order by a.ilevel desc"
        End If

        oLocSearch.SelectStatement = SQL
        oLocSearch.Run()

        ' With no rows the tree stays empty, but the cleanup delete after this block still runs.
        RecCount = oLocSearch.QueryResult.RecordCount
        If RecCount > 0 Then

            Dim ProjectRootNode As Microsoft.Web.UI.WebControls.TreeNode
            Dim ProjectRootId As String
            Dim ProjectRootName As String
            Dim ProjectRootNodeData As String

            'project root node expand

            ProjectRootNode = New Microsoft.Web.UI.WebControls.TreeNode
            ' Row 0, the one with the highest ilevel, supplies the root: its parent's id becomes
            ' the node ID and its parent's name the label, with no progress shown.
            ProjectRootId = oLocSearch.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), 0)
            ProjectRootName = oLocSearch.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), 0)
            ' NodeData holds object id and class id joined by a comma, for example 1234,56. This
            ' is the same pair that the table rows pass to fnLinkURL on double-click.
            ProjectRootNodeData = oLocSearch.QueryResult.ValueAsString("OBJECT_ID", 0) & "," & oLocSearch.QueryResult.ValueAsString("CLASS_ID", 0)

            ProjectRootNode.ID = ProjectRootId
            ProjectRootNode.Text = ProjectRootName
            ProjectRootNode.NodeData = ProjectRootNodeData
            ProjectRootNode.ImageUrl = "images/treeimages/tasks.gif"
            Me.tvWBS.Nodes.Add(ProjectRootNode)

            Dim CurRecord As Integer
            Dim TaskId As String
            Dim TaskName As String
            Dim NodeData As String
            Dim FolderNode As Microsoft.Web.UI.WebControls.TreeNode

            ' Each row's child is added under the node made for the previous row, and then becomes
            ' the parent for the next row. So the rows form one nested chain, not a list of
            ' siblings: rows A>B then B>C show A, with B beneath it and C beneath B. The parent
            ' column of later rows is not used for placement.
            For CurRecord = 0 To RecCount - 1
                TaskId = oLocSearch.QueryResult.ValueAsString("SON_PMS_ID", CurRecord)
                ' The label is the child's name, a space, then its progress value, for example
                ' Design 50.
                TaskName = oLocSearch.QueryResult.ValueAsString("SON_PMS_NAME", CurRecord) & " " & oLocSearch.QueryResult.ValueAsString("SON_PROGRESS", CurRecord)
                Dim sId As String = oLocSearch.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), CurRecord)
                NodeData = oLocSearch.QueryResult.ValueAsString("SON_OBJECT_ID", CurRecord) & "," & oLocSearch.QueryResult.ValueAsString("SON_CLASS_ID", CurRecord)
                FolderNode = New Microsoft.Web.UI.WebControls.TreeNode
                ' A child of the task class gets the task icon and any other class gets the event
                ' icon. The task class id is looked up by name again on each row.
                If oLocSearch.QueryResult.ValueAsInteger("SON_CLASS_ID", CurRecord) = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                    FolderNode.NodeData = NodeData
                    FolderNode.Text = TaskName
                    FolderNode.ImageUrl = "images/treeimages/task.gif"
                    ProjectRootNode.Nodes.Add(FolderNode)
                    ' Each parent is expanded as soon as it gets a child, so the whole chain is
                    ' open when the page loads.
                    ProjectRootNode.Expanded = True
                Else
                    FolderNode.NodeData = NodeData
                    FolderNode.Text = TaskName
                    FolderNode.ImageUrl = "images/treeimages/event.gif"
                    ProjectRootNode.Nodes.Add(FolderNode)
                    ProjectRootNode.Expanded = True
                End If
                ' After the loop this refers to the deepest node added.
                ProjectRootNode = FolderNode
            Next
            ' Selects the last node in the chain, the child from the row with the lowest ilevel.
            Me.tvWBS.SelectedNodeIndex = ProjectRootNode.GetNodeIndex()
            ' Clear the query result list
            oLocSearch.QueryResult.Clear()
        End If

        ' The work rows for this user and session are deleted whether or not any were found, and
        ' the delete is committed. An exception earlier in this method skips this step, and the
        ' rows stay in tn_pms_imp.
        SQL = "delete from tn_pms_imp"
        SQL = SQL & " where user_id = " & SmSession.UserMetaInfo.UserId
        SQL = SQL & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        ret = SmSession.DatabaseConnection.ExecSQL3(SQL)
        SmSession.DatabaseConnection.TransactionCommit()

    End Sub

    ''' <summary>
    ''' Lists the users assigned to the task. Rows in pms_taskuser whose cn_task_id is the task's
    ''' object id are joined to users, and each match becomes one table row under a six-column
    ''' header row. When no user is assigned, not even the header is added.
    ''' </summary>
    Private Sub ShowOperator()
        Dim OperatorSearch As ISmSimpleQuery
        OperatorSearch = SmSession.ObjectStore.NewSimpleQuery
        OperatorSearch.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
        Dim SQL As String

        SQL = "select b.login, b.cn_korean_name as name, b.last_name, b.first_name, a.cn_prate, b.user_division, b.user_phone, b.user_email, b.object_id, b.class_id"
        SQL = SQL & " from pms_taskuser a, users b"
        SQL = SQL & " where a.cn_reluser_id = b.object_id"
        ' The object id is numeric, taken from the loaded task, so it is appended without quotes.
        SQL = SQL & " and a.cn_task_id = " & SelectedTask.ObjectId
        OperatorSearch.SelectStatement = SQL
        OperatorSearch.Run()
        Dim rec_count As Integer = OperatorSearch.QueryResult.RecordCount

        If rec_count > 0 Then

            ' Styles are added only when there are rows. The behavior style attaches the sort2.htc
            ' component, an Internet Explorer feature, to the table.
            Me.tblOperator.Style.Add("table-layout", "scroll")
            Me.tblOperator.Style.Add("behavior", "url(behavior/sort2.htc)")

            Dim nRow As New TableRow()
            Dim nCell As New TableCell()

            ' The six header cells are in the same order as the six data cells added for each
            ' record, so a column change has to be made in both places.
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD1", "Login")))
            nCell.Width = Unit.Pixel(110)
            nCell.Wrap = False
            nCell.CssClass = "headTab3"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD2", "Name")))
            nCell.CssClass = "headTab3"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD3", "Participation Ratio")))
            nCell.CssClass = "headTab3"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD4", "Dept")))
            nCell.CssClass = "headTab3"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD5", "Tel")))
            nCell.CssClass = "headTab3"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEOPERATORHEAD6", "E-Mail")))
            nCell.CssClass = "headTab3"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            Me.tblOperator.Rows.Add(nRow)
            Dim ObjID As Long

            ' Display the result
            For rec_idx As Integer = 0 To rec_count - 1
                nRow = New TableRow()
                ' fnClick2 and fnLinkURL are client-side functions. A double-click passes the
                ' user's object id and class id unquoted, for example fnLinkURL(1234,56).
                nRow.Attributes.Add("onclick", "fnClick2()")
                nRow.Attributes.Add("ondblclick", "fnLinkURL(" + OperatorSearch.QueryResult.ValueAsString("OBJECT_ID", rec_idx) + "," + OperatorSearch.QueryResult.ValueAsString("CLASS_ID", rec_idx) + ")")

                nCell = New TableCell()
                ' A LiteralControl writes its text unchanged, so only the fixed icon markup is raw
                ' and every database value is HTML-encoded first.
                nCell.Controls.Add(New LiteralControl("<img src='images/user.gif' width='14' height='14' border='0' align='absmiddle'> " & Server.HtmlEncode(OperatorSearch.QueryResult.ValueAsString("LOGIN", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                ' The name reads Last,First with no space; if either part is empty, just the comma
                ' remains on that side.
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(OperatorSearch.QueryResult.ValueAsString("LAST_NAME", rec_idx) & "," & OperatorSearch.QueryResult.ValueAsString("FIRST_NAME", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                ' The participation ratio from pms_taskuser is shown as stored text.
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(OperatorSearch.QueryResult.ValueAsString("CN_PRATE", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(OperatorSearch.QueryResult.ValueAsString("USER_DIVISION", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(OperatorSearch.QueryResult.ValueAsString("USER_PHONE", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(OperatorSearch.QueryResult.ValueAsString("USER_EMAIL", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                Me.tblOperator.Rows.Add(nRow)
            Next
            ' The fetched records are cleared before the query reference is released.
            OperatorSearch.QueryResult.Clear()
        End If
        OperatorSearch = Nothing
    End Sub

    ''' <summary>
    ''' Lists the predecessors of the selected task. Rows in pms_prectask with cn_task_id equal to
    ''' the task's object id are joined to tn_pms through cn_reltask_id. Each related item's id,
    ''' name, cn_relation value, plan dates, duration, progress and actual dates then fill a
    ''' nine-column table.
    ''' </summary>
    Private Sub ShowPrecedence()
        Dim SQL As String
        Dim sClassId As Integer
        ' The Schedule class is looked up by that literal name rather than through GetRealName.
        ' Its id only chooses the icon for related rows of that class.
        sClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
        Dim nTaskClass As Integer
        nTaskClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId
        Dim PrecedenceSearch As ISmSimpleQuery
        PrecedenceSearch = SmSession.ObjectStore.NewSimpleQuery
        PrecedenceSearch.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then

            SQL = "select b.class_id, b.object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            ' Style 120 yields yyyy-mm-dd hh:mi:ss, and varchar(10) keeps only the date part. This
            ' matches the to_char format used in the Oracle branch.
            SQL = SQL & "convert(varchar(10), b.cn_plan_start, 120) as cn_plan_start,"
            SQL = SQL & "convert(varchar(10), b.cn_plan_end, 120) as cn_plan_end,"
            SQL = SQL & "b.cn_term,b.cn_progress,"
            SQL = SQL & "convert(varchar(10), b.cn_result_start, 120) as cn_result_start,"
            SQL = SQL & "convert(varchar(10), b.cn_result_end, 120) as cn_result_end,"
            SQL = SQL & "a.cn_relation"
            SQL = SQL & " from pms_prectask a, tn_pms b where a.cn_reltask_id = b.object_id"
            SQL = SQL & " and cn_task_id = " & SelectedTask.ObjectId
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            SQL = "select b.class_id, b.object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            ' to_char with yyyy-mm-dd gives the same ten-character year-month-day text as the
            ' style 120 conversion, so the displayed dates match across databases.
            SQL = SQL & "to_char(b.cn_plan_start, 'yyyy-mm-dd') as cn_plan_start,"
            SQL = SQL & "to_char(b.cn_plan_end, 'yyyy-mm-dd') as cn_plan_end,"
            SQL = SQL & "b.cn_term,b.cn_progress,"
            SQL = SQL & "to_char(b.cn_result_start, 'yyyy-mm-dd') as cn_result_start,"
            SQL = SQL & "to_char(b.cn_result_end, 'yyyy-mm-dd') as cn_result_end,"
            SQL = SQL & "a.cn_relation"
            SQL = SQL & " from pms_prectask a, tn_pms b where a.cn_reltask_id = b.object_id"
            SQL = SQL & " and cn_task_id = " & SelectedTask.ObjectId
        End If


        PrecedenceSearch.SelectStatement = SQL
        PrecedenceSearch.Run()
        Dim rec_count As Integer = PrecedenceSearch.QueryResult.RecordCount

        If rec_count > 0 Then

            Me.tblPrecedence.Style.Add("table-layout", "scroll")
            Me.tblPrecedence.Style.Add("behavior", "url(behavior/sort2.htc)")

            Dim nRow As New TableRow()
            Dim nCell As New TableCell()

            ' Nine header cells, in the same order as the data cells added for each record below.
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD1", "Task ID")))
            nCell.Width = Unit.Pixel(110)
            nCell.Wrap = False
            nCell.CssClass = "headTab4"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD2", "Task Name")))
            nCell.CssClass = "headTab4"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD3", "Precedence Info")))
            nCell.CssClass = "headTab4"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD4", "Plan Start Date")))
            nCell.CssClass = "headTab4"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD5", "Plan End Date")))
            nCell.CssClass = "headTab4"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD6", "Duration")))
            nCell.CssClass = "headTab4"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD7", "Progress Ratio")))
            nCell.CssClass = "headTab4"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD8", "Actual start Date")))
            nCell.CssClass = "headTab4"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD9", "Actual End Date")))
            nCell.CssClass = "headTab4"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            Me.tblPrecedence.Rows.Add(nRow)
            Dim taskid As String
            Dim nTempClass As Integer


            ' Display the result
            For rec_idx As Integer = 0 To rec_count - 1
                taskid = PrecedenceSearch.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), rec_idx)
                ' The class id is read as text and converted with CInt to choose the icon.
                nTempClass = CInt(PrecedenceSearch.QueryResult.ValueAsString("CLASS_ID", rec_idx))

                nRow = New TableRow()
                nRow.Attributes.Add("onclick", "fnClick2()")
                nRow.Attributes.Add("ondblclick", "fnLinkURL(" + PrecedenceSearch.QueryResult.ValueAsString("OBJECT_ID", rec_idx) + "," + PrecedenceSearch.QueryResult.ValueAsString("CLASS_ID", rec_idx) + ")")

                nCell = New TableCell()
                ' A Schedule row gets the tasks icon, a task-class row gets the task icon, and any
                ' other class gets the id as plain text with no icon. If both class ids were the
                ' same, the first Case would win.
                Select Case nTempClass
                    Case sClassId
                        nCell.Controls.Add(New LiteralControl("<img src='images/treeimages/tasks.gif' width='16' height='16' border='0' align='absmiddle'> " & Server.HtmlEncode(taskid)))
                    Case nTaskClass
                        nCell.Controls.Add(New LiteralControl("<img src='images/treeimages/task.gif' width='16' height='16' border='0' align='absmiddle'> " & Server.HtmlEncode(taskid)))
                    Case Else
                        nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(taskid)))
                End Select
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                ' Convert.ToString turns a Nothing value into an empty string before it is
                ' HTML-encoded.
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(Convert.ToString(PrecedenceSearch.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), rec_idx)))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(Convert.ToString(PrecedenceSearch.QueryResult.Value("CN_RELATION", rec_idx)))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                ' The plan and actual date columns arrive as year-month-day text because of the
                ' formatting in the select.
                nCell.Controls.Add(New LiteralControl(PrecedenceSearch.QueryResult.Value("CN_PLAN_START", rec_idx)))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(PrecedenceSearch.QueryResult.Value("CN_PLAN_END", rec_idx)))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                ' Duration and progress are shown as the query returns them.
                nCell.Controls.Add(New LiteralControl(PrecedenceSearch.QueryResult.Value("CN_TERM", rec_idx)))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(PrecedenceSearch.QueryResult.Value("CN_PROGRESS", rec_idx)))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Convert.ToString(PrecedenceSearch.QueryResult.Value("CN_RESULT_START", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Convert.ToString(PrecedenceSearch.QueryResult.Value("CN_RESULT_END", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                Me.tblPrecedence.Rows.Add(nRow)
            Next
            PrecedenceSearch.QueryResult.Clear()
        End If
        PrecedenceSearch = Nothing
    End Sub

    ''' <summary>
    ''' Lists the documents linked to the task. The link table of the PMS_DOC_REL class is searched
    ''' for links in which the task is either end. Each linked document's id, link weight, revision,
    ''' state name and name fill a five-column table.
    ''' </summary>
    Private Sub ShowDeliverables()
        Dim SQL As String
        ' Both table names come from class metadata and are placed into the FROM clause as they
        ' are.
        Dim DocRelTable As Object = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_DOC_REL")).TableName
        Dim DocTable As Object = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).TableName
        Dim DeliverablesSearch As ISmSimpleQuery
        DeliverablesSearch = SmSession.ObjectStore.NewSimpleQuery
        DeliverablesSearch.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            SQL = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & GetRealName(SmSession, "DOC_ID") & ", dp.CN_WEIGHT, d.REVISION, d." & GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE"
            ' The left outer join keeps documents whose STATE matches no STATE row; for those, the
            ' STATE column is null.
            SQL += " FROM " + DocTable + " d LEFT OUTER JOIN STATE s ON d.STATE = s.OBJECT_ID, "
            SQL += DocRelTable & " dp"
            ' This always-true condition gives the shared AND clauses below a WHERE to attach to.
            ' In the Oracle branch, the outer-join condition plays that role.
            SQL = SQL & " WHERE d.OBJECT_ID IS NOT NULL"


        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            SQL = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & GetRealName(SmSession, "DOC_ID") & ", dp.CN_WEIGHT, d.REVISION, d." & GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE"
            SQL += " FROM " + DocTable + " d, STATE s, " & DocRelTable & " dp"
            ' The (+) after the STATE side is Oracle's outer-join mark. It keeps the same
            ' unmatched documents as the LEFT OUTER JOIN branch.
            SQL = SQL & " WHERE d.STATE = s.OBJECT_ID(+)"
        End If
        ' A link matches in either direction: the document as end 1 with the task as end 2, or the
        ' reverse. Both the object id and the class id of the task's end must match. A document
        ' linked once in each direction appears twice.
        SQL = SQL & " AND ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & SelectedTask.ObjectId
        SQL = SQL & " AND dp.CLASS_ID2 = " & SelectedTask.ClassId & ")"
        SQL = SQL & " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & SelectedTask.ObjectId
        SQL = SQL & " AND dp.CLASS_ID1 = " & SelectedTask.ClassId & "))"

        DeliverablesSearch.SelectStatement = SQL
        DeliverablesSearch.Run()
        Dim rec_count As Integer = DeliverablesSearch.QueryResult.RecordCount

        If rec_count > 0 Then
            Me.tblDeliver.Style.Add("table-layout", "scroll")
            Me.tblDeliver.Style.Add("behavior", "url(behavior/sort2.htc)")

            Dim nRow As New TableRow()
            Dim nCell As New TableCell()

            ' These headers use the PAGERETRIEVEOUTPUT keys rather than the PAGETASKATTRIB keys
            ' used by the other tables.
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD1", "Doc No.")))
            nCell.Width = Unit.Pixel(110)
            nCell.Wrap = False
            nCell.CssClass = "headTab5"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD2", "Weight")))
            nCell.CssClass = "headTab5"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD3", "Revision")))
            nCell.CssClass = "headTab5"
            nCell.Style.Add("letter-spacing", "-0.1em")
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD4", "STATE")))
            nCell.CssClass = "headTab5"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)

            nCell = New TableCell()
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGERETRIEVEOUTPUT.LBLTABLEHEAD5", "Description")))
            nCell.CssClass = "headTab5"
            nCell.Wrap = False
            nRow.Cells.Add(nCell)
            Me.tblDeliver.Rows.Add(nRow)
            Dim ObjID As Long

            For rec_idx As Integer = 0 To rec_count - 1
                nRow = New TableRow()
                nRow.Attributes.Add("onclick", "fnClick2()")
                ' Double-clicking opens the document through the same fnLinkURL call that the user
                ' and predecessor rows use.
                nRow.Attributes.Add("ondblclick", "fnLinkURL(" + DeliverablesSearch.QueryResult.ValueAsString("OBJECT_ID", rec_idx) + "," + DeliverablesSearch.QueryResult.ValueAsString("CLASS_ID", rec_idx) + ")")

                nCell = New TableCell()
                ' Document rows use the same user icon as the operator table, ahead of the encoded
                ' document id.
                nCell.Controls.Add(New LiteralControl("<img src='images/user.gif' width='14' height='14' border='0' align='absmiddle'> " & Server.HtmlEncode(DeliverablesSearch.QueryResult.ValueAsString(GetRealName(SmSession, "DOC_ID"), rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(DeliverablesSearch.QueryResult.ValueAsString("CN_WEIGHT", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(DeliverablesSearch.QueryResult.ValueAsString("REVISION", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(DeliverablesSearch.QueryResult.ValueAsString("State", rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                nCell = New TableCell()
                nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(DeliverablesSearch.QueryResult.ValueAsString(GetRealName(SmSession, "DOC_NAME"), rec_idx))))
                nCell.CssClass = "off"
                nCell.Wrap = False
                nRow.Cells.Add(nCell)

                Me.tblDeliver.Rows.Add(nRow)
            Next
            DeliverablesSearch.QueryResult.Clear()
        End If
        DeliverablesSearch = Nothing
    End Sub

    ''' <summary>
    ''' Returns midnight of the same day, so day comparisons ignore the clock time. A plan start at
    ''' 14:30 today compares equal to today truncated.
    ''' </summary>
    Public Function TruncateTime(ByVal InDate As DateTime) As DateTime
        Return InDate.Date
    End Function

    ''' <summary>
    ''' Fills the info table from the loaded task's own attributes, with no database query. It sets
    ''' the status cell and lblMsg from the progress value and the plan dates, then copies the two
    ''' comment attributes into the text boxes.
    ''' </summary>
    Private Sub ShowInfo()
        Dim nCell As TableCell
        Dim dToday, dBefore, dAfter, dPlanStart, dPlanEnd, dResultStart, dResultEnd As DateTime
        Dim dProgress As Double
        ' Progress and the plan dates are converted implicitly from the attribute values into
        ' Double and DateTime.
        dProgress = SelectedTask.Data.Value("CN_PROGRESS")
        dPlanStart = SelectedTask.Data.Value("CN_PLAN_START")
        dPlanEnd = SelectedTask.Data.Value("CN_PLAN_END")

        ' Today and both plan dates are truncated to midnight, so the equality tests and DateDiff
        ' below work in whole days.
        dToday = TruncateTime(Date.Now())
        dPlanStart = TruncateTime(dPlanStart)

        dPlanEnd = TruncateTime(dPlanEnd)

        '---------------------------------------------------------------------pms_task table data in view page---------------------------------
        Me.tblMsg.Style.Add("table-layout", "scroll")
        ' The info table gets the same sort behavior style as the other tables.
        Me.tblMsg.Style.Add("behavior", "url(behavior/sort2.htc)")

        Dim nRow As New TableRow()

        nRow.Attributes.Add("head", "head")
        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOHEAD1", "ITEM")))
        nCell.Width = Unit.Pixel(110)
        nCell.Wrap = False
        nCell.CssClass = "headInfo"
        nRow.Cells.Add(nCell)

        nCell = New TableCell
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOHEAD2", "VALUE")))
        nCell.Width = Unit.Percentage(100)
        nCell.CssClass = "headInfo"
        nRow.Cells.Add(nCell)
        Me.tblMsg.Rows.Add(nRow)

        '-------------------field data-----------------------------------------------------
        '******Task name
        '*************************
        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM1", "TASK NAME")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell()
        ' The task name is converted with Convert.ToString and HTML-encoded, as in the other
        ' tables.
        nCell.Controls.Add(New LiteralControl(Server.HtmlEncode(Convert.ToString(SelectedTask.Data.Value(GetRealName(SmSession, "PMS_NAME"))))))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        Me.tblMsg.Rows.Add(nRow)

        '******Plan Start Date
        '****************************
        'Duration Plan Start Date, Plan End Date, progress Rate
        '*******************************

        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM2", "PLAN START DATE")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell
        ' Left keeps the first ten characters of the value's string form, so what is shown depends
        ' on the server culture's date format.
        nCell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_PLAN_START"), 10)))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)
        Me.tblMsg.Rows.Add(nRow)

        '******Plan End Date
        '**************************
        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM3", "PLAN END DATE")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell
        nCell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_PLAN_END"), 10)))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)
        Me.tblMsg.Rows.Add(nRow)

        '****************Duration*****************
        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM4", "DURATION")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell
        ' The duration is cut to ten characters in the same way as the dates.
        nCell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_TERM"), 10)))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)
        Me.tblMsg.Rows.Add(nRow)


        '******Actual Start Date
        '****************************
        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM5", "ACTUAL START DATE")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell
        ' An actual start that compares equal to "0" is shown as an empty cell; any other value is
        ' cut to ten characters like the plan dates.
        If SelectedTask.Data.ValueAsDate("CN_RESULT_START") = "0" Then
            nCell.Controls.Add(New LiteralControl(""))
        Else
            nCell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_RESULT_START"), 10)))
        End If
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        Me.tblMsg.Rows.Add(nRow)


        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM6", "ACTUAL END DATE")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell
        ' The actual end uses the same rule as the actual start.
        If SelectedTask.Data.ValueAsDate("CN_RESULT_END") = "0" Then
            nCell.Controls.Add(New LiteralControl(""))
        Else
            nCell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_RESULT_END"), 10)))
        End If
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        Me.tblMsg.Rows.Add(nRow)

        '****************progress ratio******************
        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM7", "PROGRESS RATIO")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell()
        ' Progress is shown as stored, with no percent sign.
        nCell.Controls.Add(New LiteralControl(SelectedTask.Data.Value("CN_PROGRESS")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        Me.tblMsg.Rows.Add(nRow)

        '****************status******************

        nRow = New TableRow()
        nRow.Attributes.Add("onclick", "fnClick2()")

        nCell = New TableCell()
        nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLTABLEINFOITEM8", "STATUS")))
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        nCell = New TableCell()


        ' The status depends on progress alone: 0 means not started, below 100 means in progress,
        ' and exactly 100 means completed. A negative value falls into in progress. A value above
        ' 100 matches no branch, which leaves the status cell empty and lblMsg unchanged.
        If dProgress = 0 Then
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLMSG1", "Not Started")))
            ' For a task not yet started, the message counts down to the plan start. If today is 3
            ' days before the start, it reads 3 days left; on the start day it prompts to start.
            If dToday < dPlanStart Then
                lblMsg.Text = String.Format(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG1", "Progress is acceptable. {0}days are left until the plan start date."), CStr(DateDiff(DateInterval.Day, dToday, dPlanStart)))
            ElseIf dToday = dPlanStart Then
                lblMsg.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG2", "You should start this task today!")
            ElseIf Year(dPlanStart) = 1 Then
                lblMsg.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG3", "Not Planned")
            Else
                ' Otherwise the start has passed. DateDiff from plan start to today gives the days
                ' overdue, for example 4 when the start was 4 days ago.
                lblMsg.Text = String.Format(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG4", "Warning! {0}days have past since the plan start date."), CStr(DateDiff(DateInterval.Day, dPlanStart, dToday)))
            End If

        ElseIf dProgress < 100 Then
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLMSG2", "In Progress")))
            ' In-progress tasks are measured against the plan end. If today is 2 days before it,
            ' the message reads 2 days left; if the end was 2 days ago, it reads 2 days past.
            If dToday < dPlanEnd Then
                lblMsg.Text = String.Format(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG5", "Progress is acceptable. {0}days are left until the plan end date."), CStr(DateDiff(DateInterval.Day, dToday, dPlanEnd)))
            ElseIf dToday = dPlanEnd Then
                lblMsg.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG6", "You should finish this task no later than today!")
            Else
                lblMsg.Text = String.Format(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.ALERTMSG7", "Warning! {0}days have past since the plan end date."), CStr(DateDiff(DateInterval.Day, dPlanEnd, dToday)))
            End If
        ElseIf dProgress = 100 Then
            nCell.Controls.Add(New LiteralControl(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLMSG3", "Completion")))
            ' A completed task gets a fixed message, whatever its dates.
            lblMsg.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKATTRIB.LBLMSG4", "Completed")
        End If
        nCell.CssClass = "off"
        nRow.Cells.Add(nCell)

        Me.tblMsg.Rows.Add(nRow)


        dProgress = SelectedTask.Data.Value("CN_PROGRESS")
        dPlanStart = SelectedTask.Data.Value("CN_PLAN_START")
        dPlanEnd = SelectedTask.Data.Value("CN_PLAN_END")

        dToday = Date.Now()

        dPlanStart = TruncateTime(dPlanStart)
        dPlanEnd = TruncateTime(dPlanEnd)

        'textarea
        Me.txtCommentPL.Text = SelectedTask.Data.ValueAsString("CN_COMMENT_PL")
        ' Like the PL comment above, the issue text is assigned to a TextBox, which HTML-encodes
        ' its text when it renders.
        Me.txtCommentIssue.Text = SelectedTask.Data.ValueAsString("CN_COMMENT_ISSUE")

    End Sub

End Class

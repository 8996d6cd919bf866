' Shows where the task chosen on the calling page sits in the project hierarchy, as a single chain
' of nodes in a tree view. Page_Load reads the task that TaskInfoCall put in the session. On the
' first request it runs the PMS_TREE_IMP procedure, which fills tn_pms_imp for this user and
' session name. It then reads back one parent/child pair per level and links them from the top
' ancestor down to the task. Any exception is turned into an alert on the page.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Microsoft.Web.UI.WebControls

Public Class TaskInfo
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Smarteam common session variable
    ''' </summary>
    Protected SmSession As ISmSession

    Protected WithEvents tvWBS As Global.Microsoft.Web.UI.WebControls.TreeView
    Protected WithEvents lblPageSubject As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As Global.System.Web.UI.WebControls.Label

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim sSqlTree As String, idx As Integer
        Try
            Dim objNlsUtility As NlsUtility = New NlsUtility()
            ' Both labels use the same NLS key, and the English text is the fallback when no
            ' translation is found.
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKINFO.PAGESUBJECT", "Task Location Infomation")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGETASKINFO.PAGESUBJECT", "Task Location Infomation")
            ' Put there by TaskInfoCall. If it is missing, reading ObjectId below throws and the
            ' Catch shows the alert.
            Dim SelectedTask As ISmObject = Session("SelectedTask")

            SmSession = SessionUtility.SmSession
            ' The tree is built only on the initial request, so a postback does not run the
            ' procedure or the query again.
            If Not IsPostBack Then
                Dim q As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
                q.RunQueryMode = RunQueryModeEnum.QueryDatabase
                If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                    ' Quotes in the session name are doubled so it stays one SQL string literal.
                    ' The same user id and session name filter the SELECT below.
                    sSqlTree = "exec pms_tree_imp " & SelectedTask.ObjectId & ","
                    sSqlTree &= SmSession.UserMetaInfo.UserId & ","
                    sSqlTree &= "'" & Replace(SmSession.SessionName, "'", "''") & "'"
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                    sSqlTree = "call PMS_TREE_IMP (" & SelectedTask.ObjectId & ","
                    sSqlTree &= SmSession.UserMetaInfo.UserId & ","
                    sSqlTree &= "'" & Replace(SmSession.SessionName, "'", "''") & "')"
                End If
                '刷新临时表
                Dim iResult As Integer = SmSession.DatabaseConnection.ExecSQL3(sSqlTree)
                ' Commits the procedure's work before the separate query object reads tn_pms_imp.
                SmSession.DatabaseConnection.TransactionCommit()
                If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
                    ' Each row pairs a parent (b) with its child (c). PMS_ID and PMS_NAME are
                    ' resolved to real column names through GetRealName, while cn_progress and
                    ' class_id are used as they are.
                    sSqlTree = "select a.ilevel, b.class_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
                    sSqlTree &= "c.class_id as son_class_id,"
                    sSqlTree &= "c." & GetRealName(SmSession, "PMS_ID") & " as son_pms_id, c." & GetRealName(SmSession, "PMS_NAME") & " as son_pms_name,"
                    sSqlTree &= "c.cn_progress as son_progress"
                    sSqlTree &= " from tn_pms_imp a, tn_pms b, tn_pms c"
                    sSqlTree &= " where a.user_id = " & SmSession.UserMetaInfo.UserId
                    sSqlTree &= " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
                    sSqlTree &= " and b.object_id = a.par_object_id"
                    sSqlTree &= " and c.object_id = a.son_object_id"
                    ' Descending level puts the topmost pair first, so row 0's parent is the root
                    ' of the chain.
                    sSqlTree &= " order by a.ilevel desc"
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
                    sSqlTree = "select a.ilevel, b.class_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
                    sSqlTree &= "c.class_id as son_class_id,"
                    sSqlTree &= "c." & GetRealName(SmSession, "PMS_ID") & " as son_pms_id, c." & GetRealName(SmSession, "PMS_NAME") & " as son_pms_name,"
                    sSqlTree &= "c.cn_progress as son_progress"
                    sSqlTree &= " from tn_pms_imp a, tn_pms b, tn_pms c"
                    sSqlTree &= " where a.user_id = " & SmSession.UserMetaInfo.UserId
                    sSqlTree &= " and a.session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
                    sSqlTree &= " and b.object_id = a.par_object_id"
                    sSqlTree &= " and c.object_id = a.son_object_id"
                    sSqlTree &= " order by a.ilevel desc"
                End If
                q.SelectStatement = sSqlTree
                q.Run()
                Dim iCnt As Integer = q.QueryResult.RecordCount
                ' With no rows, the tree is left empty and nothing is selected.
                If iCnt > 0 Then
                    Dim tnProject As TreeNode, sTask As String, sPMSName As String
                    tnProject = New TreeNode
                    ' Row 0's parent columns give the root node's ID and text. The parent columns
                    ' are not read again after this.
                    sTask = q.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), 0)
                    sPMSName = q.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), 0)
                    tnProject.ID = sTask
                    tnProject.Text = sPMSName
                    tnProject.ExpandedImageUrl = "images/treeimages/Projects.gif"
                    tnProject.ImageUrl = "images/treeimages/Projects.bmp"
                    tvWBS.Nodes.Add(tnProject)
                    ' Each child is added under the node added just before it. For example, with
                    ' three rows (level 3, 2, 1) the result is root > child0 > child1 > child2.
                    ' The code does not check that a row's parent matches the previous child.
                    For idx = 0 To iCnt - 1
                        sTask = q.QueryResult.ValueAsString("SON_PMS_ID", idx)
                        ' The progress value is appended after a space, such as "Design 50".
                        sPMSName = q.QueryResult.ValueAsString("SON_PMS_NAME", idx) & " " & q.QueryResult.ValueAsString("SON_PROGRESS", idx)
                        Dim sTaskUpID As String = q.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), idx)
                        Dim tnItem As TreeNode = New TreeNode
                        ' A child whose class is the TASK_CLASS class gets the task icon; any
                        ' other class gets the event icon.
                        If q.QueryResult.ValueAsInteger("SON_CLASS_ID", idx) = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                            tnItem.Text = sPMSName
                            tnItem.ImageUrl = "images/treeimages/task.bmp"
                            tnProject.Nodes.Add(tnItem)
                            tnProject.Expanded = True
                        Else
                            tnItem.Text = sPMSName
                            tnItem.ImageUrl = "images/treeimages/event.bmp"
                            tnProject.Nodes.Add(tnItem)
                            tnProject.Expanded = True
                        End If
                        If idx = iCnt - 1 Then
                            ' Only the last, lowest-level node is checked, marking the selected
                            ' task itself.
                            tnItem.Checked = True
                        End If
                        ' Moves the insertion point down, so after the loop tnProject holds the
                        ' deepest node.
                        tnProject = tnItem
                    Next

                    ' Selects the deepest node, which is the task that opened this page.
                    tvWBS.SelectedNodeIndex = tnProject.GetNodeIndex
                    q.QueryResult.Clear()
                End If
            End If
        Catch Ex As Exception
            ' The False argument is passed on to SmShowAlert unchanged.
            SmShowAlert(Page, Ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Selecting a node has no effect because the handler is empty.
    ''' </summary>
    Private Sub tvWBS_SelectedIndexChange(ByVal sender As System.Object, ByVal e As Microsoft.Web.UI.WebControls.TreeViewSelectEventArgs) Handles tvWBS.SelectedIndexChange

    End Sub

End Class

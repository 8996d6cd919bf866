Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports Microsoft.Web.UI.WebControls

Public Class UserPortalList
    Inherits System.Web.UI.Page

    Protected SmSession As ISmSession
    Protected SelectedUser As ISmObject
    Private MyNlsUtility As NlsUtility

#Region " Web Form Designer Generated Code "

    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents tvNav As Microsoft.Web.UI.WebControls.TreeView

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These headers stop browsers and proxies from caching the page, so the tree is
            ' rebuilt from current data on every request.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ' Put user code to initialize the page here
            SmSession = SessionUtility.SmSession

            ' A missing uid gives Nothing, which VB treats as equal to "", so both a missing and
            ' an empty parameter show the logged-in user's own tree.
            If Request.QueryString("uid") = "" Then
                SelectedUser = SmSession.UserMetaInfo.GetUserObject(SmSession.MetaInfo.SmClassByName("Users").ClassId, SmSession.UserMetaInfo.UserId)
            Else
                ' CInt throws on a non-numeric uid; the Catch below turns that into an alert, and
                ' no tree is built.
                SelectedUser = SmSession.UserMetaInfo.GetUserObject(SmSession.MetaInfo.SmClassByName("Users").ClassId, CInt(Request.QueryString("uid")))
            End If

            Dim objLc As New LC
            Dim strLicense As String = 0
            SmSession = SessionUtility.SmSession
            strLicense = objLc.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' Any result other than the expected value stops the page; the returned text is
            ' appended to the message so the reason can be seen.
            If strLicense <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & strLicense)
            End If
            ' Another user's login and projects are shown only to a user allowed to view that user.
            If SelectedUser.ObjectId <> SmSession.UserMetaInfo.UserId AndAlso Not MyPMSModule.CheckAuthorization(SmSession, SelectedUser, "View") Then
                ' Throwing here skips the whole tree build, so the page shows the alert instead of
                ' another user's projects.
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' The root node shows the selected user's LOGIN value; its NodeData "ALLTASKS" marks
            ' it apart from the "S"/"T" prefixed project nodes added below it.
            Dim node As New Microsoft.Web.UI.WebControls.TreeNode
            node.Text = SelectedUser.Data.Value("LOGIN")
            node.NodeData = "ALLTASKS"
            node.ImageUrl = "images/user.gif"
            tvNav.Nodes.Add(node)

            ' Project children are added under the root before it is selected and expanded, so the
            ' expanded root shows them at once.
            GetProjectList(node)

            tvNav.SelectedNodeIndex = "0"
            tvNav.Nodes(0).Expanded = True

        Catch ex As Exception
            ' Every failure above, including license, permission and query errors, ends here as an
            ' alert; the tree keeps whatever nodes were added before the error.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub
    ''' <summary>
    ''' Builds one child node under nodeP for each relation row that links the selected user to a
    ''' project, sorted by project name.
    ''' </summary>
    Private Sub GetProjectList(ByVal nodeP As Microsoft.Web.UI.WebControls.TreeNode)
        Dim p_intClassId_task As Integer
        Dim p_intClassId, p_intClassId_prj As Integer
        p_intClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).ClassId
        p_intClassId_prj = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
        Dim SmSimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()

        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
        Dim sbSelect As String
        ' Column names come from GetRealName rather than fixed names, and the reader below must
        ' use the same mapped name to read the project name back.
        sbSelect = "select a.class_id1, a.object_id1, a.class_id2, a.object_id2, b." & GetRealName(SmSession, "PRJ_CODE") & ", b." & GetRealName(SmSession, "PRJ_NAME")


        sbSelect = sbSelect & " from " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).TableName & " a, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " b"

        sbSelect = sbSelect & " where a.class_id = " & p_intClassId
        ' The relation may store the project on either side, so the join tries both. For example,
        ' a row with class_id1 = project class, object_id1 = 42 and object_id2 = the user's id
        ' matches the first branch and joins project 42.
        sbSelect = sbSelect & " and ( (a.object_id1 = b.object_id and a.class_id1 = " & p_intClassId_prj & " and a.object_id2 = " & SelectedUser.ObjectId
        sbSelect = sbSelect & " ) or ( a.object_id2 = b.object_id and a.class_id2 = " & p_intClassId_prj & " and a.object_id1 = " & SelectedUser.ObjectId
        sbSelect = sbSelect & " )) order by b." & GetRealName(SmSession, "PRJ_NAME")


        SmSimpleQuery.SelectStatement = sbSelect
        SmSimpleQuery.Run()

        Dim i, iCount As Integer
        ' With zero rows the root is left with no children.
        iCount = SmSimpleQuery.QueryResult.RecordCount

        If iCount > 0 Then

            For i = 0 To iCount - 1
                ' Rows whose project name contains "TEMPLATE" in any letter case, such as "Site
                ' Template A", are skipped and get no node.
                If InStr(1, SmSimpleQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_NAME"), i), "TEMPLATE", CompareMethod.Text) = 0 Then
                    ' When side 1 of the row holds the project class, the node's id is taken from
                    ' OBJECT_ID1; otherwise the Else branch reads side 2.
                    If SmSimpleQuery.QueryResult.ValueAsInteger("CLASS_ID1", i) = p_intClassId_prj Or _
                        SmSimpleQuery.QueryResult.ValueAsInteger("CLASS_ID1", i) = p_intClassId_task Then
                        Dim newNode As New Microsoft.Web.UI.WebControls.TreeNode
                        If SmSimpleQuery.QueryResult.ValueAsInteger("CLASS_ID1", i) = p_intClassId_prj Then
                            ' NodeData is "S" plus the project object id, such as "S42", and the
                            ' text is the project name from the joined Projects row.
                            newNode.NodeData = "S" & SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID1", i)
                            newNode.Text = SmSimpleQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PRJ_NAME"), i)
                            newNode.ImageUrl = "images/treeimages/Projects.gif"
                            nodeP.Nodes.Add(newNode)
                        Else
                            newNode.NodeData = "T" & SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID1", i)
                            newNode.Text = SmSimpleQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PRJ_NAME"), i)
                            newNode.ImageUrl = "images/treeimages/classes.gif"
                            nodeP.Nodes.Add(newNode)
                        End If
                    Else
                        ' Here the project is on side 2, so OBJECT_ID2 supplies the id, such as
                        ' "S42" when object_id2 is 42.
                        If SmSimpleQuery.QueryResult.ValueAsInteger("CLASS_ID2", i) = p_intClassId_prj Then
                            Dim newNode As New Microsoft.Web.UI.WebControls.TreeNode
                            If SmSimpleQuery.QueryResult.ValueAsInteger("CLASS_ID2", i) = p_intClassId_prj Then
                                newNode.NodeData = "S" & SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID2", i)
                                newNode.Text = SmSimpleQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PRJ_NAME"), i)
                                newNode.ImageUrl = "images/treeimages/Projects.gif"
                                nodeP.Nodes.Add(newNode)
                            Else
                                newNode.NodeData = "T" & SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID2", i)
                                newNode.Text = SmSimpleQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PRJ_NAME"), i)
                                newNode.ImageUrl = "images/treeimages/classes.gif"
                                nodeP.Nodes.Add(newNode)
                            End If
                        End If
                    End If
                End If
            Next
        End If

    End Sub

End Class

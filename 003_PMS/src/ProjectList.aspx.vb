Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Web.UI.Page
Imports SmarTeam.Std.Foundation
''' <summary>
''' Renders a tree of projects with their linked schedules, for a page shown inside a frameset. On
''' each load, Page_Load checks the license and reads the search fields, the optional mode and the
''' optional user id. It builds one SQL query that either lists the projects where that user holds
''' the PM role or runs a filtered project search. For every project found, a second query fetches
''' its schedules, which become child nodes under the project node in tvProject. The first listed
''' project is also opened in the sibling detail frame through a startup script.
''' </summary>
Public Class ProjectList
    Inherits System.Web.UI.Page
    Protected SmSession As ISmSession
    Protected WithEvents TreeView1 As Microsoft.Web.UI.WebControls.TreeView
    ''' <summary>
    ''' Tree that Page_Load fills: top-level nodes are projects (NodeData "P") and their children
    ''' are schedules (NodeData "S"), each with ID "classId,objectId".
    ''' </summary>
    Protected WithEvents tvProject As Microsoft.Web.UI.WebControls.TreeView
    Private designerPlaceholderDeclaration As System.Object

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These headers stop the browser from caching the page, so the tree is rebuilt from
            ' the database on every request.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim sqlstr As String
            Dim i, j, row, rown As Integer
            Dim ParentNode, ChildNode As Microsoft.Web.UI.WebControls.TreeNode

            Dim memid As Integer
            Dim oLC As LC
            oLC = New LC
            Dim oNlsUtil As NlsUtility
            oNlsUtil = New NlsUtility

            SmSession = SessionUtility.SmSession
            'get license.
            Dim str As String
            ' Any return value other than the expected token counts as a license failure, and that
            ' value is appended to the exception message.
            str = oLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If str <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & str)
            End If

            Dim prjno As String = ""
            Dim prjname As String = ""
            Dim pmname As String = ""
            Dim plname As String = ""
            Dim mode As String = ""
            ' In VB, comparing a string with Nothing treats Nothing as an empty string, so a
            ' missing field and an empty field are both skipped here and leave the filter as "".
            If Request.Form("txtProjectNo") <> Nothing Then
                prjno = Request.Form("txtProjectNo").Trim()
            End If
            If Request.Form("txtProjectName") <> Nothing Then
                prjname = Request.Form("txtProjectName").Trim()
            End If
            If Request.Form("txtPM") <> Nothing Then
                pmname = Request.Form("txtPM").Trim()
            End If
            If Request.Form("txtPL") <> Nothing Then
                plname = Request.Form("txtPL").Trim()
            End If

            If Request.QueryString("mode") <> Nothing Then
                mode = Request.QueryString("mode")
            End If

            Dim UsersClassId As Short = SmSession.MetaInfo.SmClassByName("Users").ClassId
            Dim UsersId As Integer
            ' An absent uid parameter also compares equal to "", so the logged-in user is used
            ' unless a uid is given.
            If Request.QueryString("uid") = "" Then
                UsersId = (SmSession.UserMetaInfo.UserId)
            Else
                ' The string is implicitly converted to Integer; a non-numeric uid throws, and the
                ' outer Catch turns that into an alert.
                UsersId = Request.QueryString("uid")
            End If

            Dim rs, rs1 As ISmSimpleQuery
            rs = SmSession.ObjectStore.NewSimpleQuery
            rs1 = SmSession.ObjectStore.NewSimpleQuery


            Dim tabProject, tabPrjLeaf, tabPms, tabPmsPrjRel, TabUsrPrjRel As Object
            Dim reltype As ISmLookUpObjects
            ' Physical table names come from class metadata; for the PMS-specific classes, the
            ' logical names are first mapped through PMSModule.GetRealName.
            tabProject = SmSession.MetaInfo.SmClassByName("Projects").TableName
            tabPrjLeaf = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
            tabPms = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName
            tabPmsPrjRel = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName
            TabUsrPrjRel = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
            ' Lookup list of relation link types referenced by CN_LINK_TYPE on the project-user
            ' relation class; ItemByUniqueName(role).id gives the numeric value compared in the
            ' SQL filters.
            reltype = SmSession.ObjectStore.GetLookUpList(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.PrjUserRel)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId)

            ' Mode "U" ignores the search fields and returns projects where the chosen user is
            ' linked in the PM role. The relation may store the user on either side, so both
            ' OBJECT_ID1 and OBJECT_ID2 orders are matched.
            If mode = "U" Then
                sqlstr = "SELECT p.OBJECT_ID, p.CLASS_ID, p." + PMSModule.GetRealName(SmSession, "PRJ_NAME")
                sqlstr = sqlstr + " FROM " + tabProject + " p, " + TabUsrPrjRel + " ul"
                sqlstr = sqlstr + " WHERE ul.CN_LINK_TYPE = " & reltype.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PM)).id
                sqlstr = sqlstr + " AND ((p.OBJECT_ID = ul.OBJECT_ID1 AND ul.OBJECT_ID2 = " + CStr(UsersId) + " AND ul.CLASS_ID2 = " & UsersClassId & ")"
                sqlstr = sqlstr + " OR (p.OBJECT_ID = ul.OBJECT_ID2 AND ul.OBJECT_ID1 = " + CStr(UsersId) + " AND ul.CLASS_ID1 = " & UsersClassId & "))"
            Else
                ' Search mode joins projects to the leaf table on OBJECT_ID. A PM or PL relation
                ' alias and a USERS alias are joined only when that name filter is filled in.
                sqlstr = "SELECT p.OBJECT_ID, p.CLASS_ID, p." + PMSModule.GetRealName(SmSession, "PRJ_NAME")
                sqlstr = sqlstr + " FROM " + tabProject + " p, " + tabPrjLeaf + " pu"
                If pmname <> "" Then
                    sqlstr = sqlstr + ", " + TabUsrPrjRel + " PMUser"
                End If
                If plname <> "" Then
                    sqlstr = sqlstr + ", " + TabUsrPrjRel + " PLUser "
                End If
                If pmname <> "" Then
                    sqlstr = sqlstr + " ,USERS PMUSERS "
                End If
                If plname <> "" Then
                    sqlstr = sqlstr + " ,USERS PLUSERS "
                End If
                sqlstr = sqlstr + " WHERE p.OBJECT_ID = pu.OBJECT_ID "
                If pmname <> "" Then
                    sqlstr = sqlstr + " AND PMUser.CN_LINK_TYPE = " & reltype.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PM)).id
                    sqlstr = sqlstr + " AND ((p.OBJECT_ID = PMUser.OBJECT_ID1 AND PMUser.OBJECT_ID2 = PMUSERS.OBJECT_ID AND PMUser.CLASS_ID2 = " & UsersClassId & ")"
                    sqlstr = sqlstr + " OR (p.OBJECT_ID = PMUser.OBJECT_ID2 AND PMUser.OBJECT_ID1 = PMUSERS.OBJECT_ID AND PMUser.CLASS_ID1 = " & UsersClassId & "))"
                    ' The login match is a substring LIKE; single quotes are doubled, so an input
                    ' of O'Neil becomes LIKE '%O''Neil%'.
                    sqlstr = sqlstr + " AND PMUSERS.LOGIN LIKE '%" + pmname.Replace("'", "''") + "%'"
                End If
                If plname <> "" Then
                    sqlstr = sqlstr + " AND PLUser.CN_LINK_TYPE = " & reltype.ItemByUniqueName(PMSModule.GetUserRole(UserRole.PL)).id
                    sqlstr = sqlstr + " AND ((p.OBJECT_ID = PLUser.OBJECT_ID1 AND PLUser.OBJECT_ID2 = PLUSERS.OBJECT_ID AND PLUser.CLASS_ID2 = " & UsersClassId & ")"
                    sqlstr = sqlstr + " OR (p.OBJECT_ID = PLUser.OBJECT_ID2 AND PLUser.OBJECT_ID1 = PLUSERS.OBJECT_ID AND PLUser.CLASS_ID1 = " & UsersClassId & "))"

                    sqlstr = sqlstr + " AND PLUSERS.LOGIN LIKE '%" + plname.Replace("'", "''") + "%'"
                End If
                ' A value of "*" is treated like an empty field and adds no condition, so "*"
                ' lists every project.
                If prjno <> "" And prjno <> "*" Then
                    sqlstr = sqlstr + " AND p." + PMSModule.GetRealName(SmSession, "PRJ_CODE") + " LIKE '%" + prjno.Replace("'", "''") + "%'"
                End If
                If prjname <> "" And prjname <> "*" Then
                    prjname = prjname.Replace("'", "''")
                    sqlstr = sqlstr + " AND p." + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " LIKE '%" + prjname + "%'"
                End If
            End If

            rs.SelectStatement = sqlstr
            rs.RunQueryMode = RunQueryModeEnum.QueryDatabase
            rs.Run()
            row = rs.QueryResult.RecordCount()

            j = 0
            For i = 0 To row - 1 Step 1
                ' InStr returns 0 when the text is not found, so any project whose name contains
                ' TEMPLATE in any letter case is left out of the tree.
                If InStr(1, rs.QueryResult.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"), i), "TEMPLATE", CompareMethod.Text) = 0 Then
                    If j = 0 Then
                        ' For the first listed project only, a script points the detail frame at
                        ' ProjectBasicInfo.aspx, with coid in the same "classId,objectId" form
                        ' used for node IDs.
                        Me.RegisterStartupScript("SmScript", "<script language='javascript'>parent.frProjectDetail.location.href='ProjectBasicInfo.aspx?coid=" & rs.QueryResult.ValueAsString("CLASS_ID", i) & "," & rs.QueryResult.ValueAsString("OBJECT_ID", i) & "';</script>")
                        j = 1
                    End If

                    ParentNode = New Microsoft.Web.UI.WebControls.TreeNode
                    ParentNode.Text = rs.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), i)
                    ' The node ID joins class and object ids with a comma; class 12 and object 345
                    ' give "12,345".
                    ParentNode.ID = rs.QueryResult.ValueAsString("CLASS_ID", i) & "," & rs.QueryResult.ValueAsString("OBJECT_ID", i)
                    ParentNode.NodeData = "P"
                    ParentNode.ImageUrl = "images/treeimages/Projects.gif"
                    tvProject.Nodes.Add(ParentNode)

                    ' Schedules related to this project are fetched in either relation direction.
                    ' The side that is not the project must carry the Schedule class id and must
                    ' match a row in the PMS table.
                    sqlstr = "select b.OBJECT_ID, b.CLASS_ID, b." + PMSModule.GetRealName(SmSession, "PMS_NAME") + ", b.REVISION"
                    sqlstr = sqlstr + " from " + tabPmsPrjRel + " a, " + tabPms + " b"
                    sqlstr = sqlstr + " where ((a.object_id2 = " & rs.QueryResult.ValueAsString("OBJECT_ID", i)
                    sqlstr = sqlstr + " and a.class_id1 = " & SmSession.MetaInfo.SmClassByName("Schedule").ClassId
                    sqlstr = sqlstr + " and a.object_id1 = b.object_id and a.class_id1 = b.class_id )"
                    sqlstr = sqlstr + " or (a.object_id1 = " & rs.QueryResult.ValueAsString("OBJECT_ID", i)
                    sqlstr = sqlstr + " and a.class_id2 = " & SmSession.MetaInfo.SmClassByName("Schedule").ClassId
                    sqlstr = sqlstr + " and a.object_id2 = b.object_id and a.class_id2 = b.class_id ))"

                    rs1.SelectStatement = sqlstr
                    rs1.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    ' If one project's schedule query fails, an alert is shown and the loop moves
                    ' on. The project node has already been added, so it appears without children.
                    Try
                        rs1.Run()
                    Catch ex As Exception
                        MyPMSModule.SmShowAlert(Page, ex, False)
                        Continue For
                    End Try
                    For j = 0 To rs1.QueryResult.RecordCount() - 1
                        ChildNode = New Microsoft.Web.UI.WebControls.TreeNode
                        ' Child text is the schedule name, a space and its revision.
                        ChildNode.Text = rs1.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), j) & " " & rs1.QueryResult.ValueAsString("REVISION", j)
                        ChildNode.ID = rs1.QueryResult.ValueAsString("CLASS_ID", j) & "," & rs1.QueryResult.ValueAsString("OBJECT_ID", j)
                        ChildNode.NodeData = "S"
                        ChildNode.ImageUrl = "images/treeimages/schedule.gif"
                        ParentNode.Nodes.Add(ChildNode)
                    Next
                End If
            Next

            ' Query results are cleared only after the whole tree has been built, because rs is
            ' read by row index throughout the loop.
            rs1.QueryResult.Clear()
            rs1 = Nothing
            rs.QueryResult.Clear()
            rs = Nothing


        Catch ex As Exception
            ' Any failure in the load, including the license check, is shown as an alert, and the
            ' tree keeps whatever nodes were added before the error.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

End Class

' Builds a document tree for the project that owns the object named in the query string, working
' through a SmarTeam session. Page_Load loads that object, follows its project reference and
' queries the documents linked to the project. ShowDocTree puts each of those documents under a
' single "Documents" root node, and MakeTree then adds, recursively, the documents linked beneath
' each node through a direct SQL query. Every node stores its object and class ids as "oid,cid" in
' Id, and the document id, revision, state and name, joined by one separator string, in Nodedata.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports Microsoft.Web.UI.WebControls

Public Class DocTree
    Inherits System.Web.UI.Page
    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    Protected ProjectObject As ISmObject
    Protected ProjectSchedule As ISmObject
    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1
    Protected MyNlsUtility As NlsUtility

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents tvDocTree As Microsoft.Web.UI.WebControls.TreeView

    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            Dim nOid As Long
            Dim nCid As Integer
            ' When either parameter is absent, fixed default ids replace both query string values.
            If Request.QueryString("oid") = Nothing Or Request.QueryString("cid") = Nothing Then
                nOid = 4456
                nCid = 832
            Else
                nOid = CLng(Request.QueryString("oid"))
                nCid = CInt(Request.QueryString("cid"))
            End If
            ' Every later metadata lookup and query goes through this session, so it must be set
            ' before ShowDocTree or MakeTree runs.
            SmSession = SessionUtility.SmSession
            MyNlsUtility = New NlsUtility

            SmObject = SmSession.ObjectStore.RetrieveObject(nCid, nOid)
            ' The opened object itself gets no node; the tree is built from the project reached
            ' through its CN_PROJECT_ID reference.
            ProjectObject = SmObject.GetReferencedObject("CN_PROJECT_ID")
            ProjectObject.Retrieve()
            ProjectObject.Retrieve()
            Dim SmQuery As ISmQuery = SmSession.ObjectStore.NewQuery()
            Dim SmQDef As ISmQueryDefinition = SmQuery.QueryDefinition
            Dim SmQResultAttrs As ISmQueryResultAttributes = SmQDef.Select
            Dim SmQRoles As ISmQueryRoles = SmQDef.Roles

            ' The query pairs the document class under role "S" with the document-project link
            ' class under role "L". Only OBJECT_ID and CLASS_ID of role "S" are selected, so
            ' ShowDocTree must retrieve each result before it can read any other attribute.
            SmQRoles.Add(SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS")).ClassId, "S")
            SmQRoles.Add(SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_PRJ_REL")).ClassId, "L")
            SmQResultAttrs.Add("OBJECT_ID", "S", False)
            SmQResultAttrs.Add("CLASS_ID", "S", False)
            Dim SmObjectResults As ISmObjects = ProjectObject.RetrieveRelatedDesktopObjects(SmQDef)

            ShowDocTree(SmObjectResults)

        Catch ex As Exception
            ' Any exception, from parsing the parameters through running the queries, ends up in
            ' this alert, and the tree keeps whatever nodes were already added.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the "Documents" root first, then one expanded child for each related document, and has
    ''' MakeTree fill in each child; when the results are Nothing, only the root is shown.
    ''' </summary>
    Private Sub ShowDocTree(ByRef SmObjectResults As ISmObjects)
        Dim nStateClassID As Short = SmSession.MetaInfo.SmClassByName("State").ClassId
        ' The lookup list maps a document's integer STATE value to the display name placed in
        ' Nodedata.
        Dim StateLookUpList As ISmLookUpObjects = SmSession.ObjectStore.GetLookUpList(nStateClassID)
        Dim ProjectNode As New TreeNode
        ProjectNode.Text = "Documents"
        ProjectNode.ExpandedImageUrl = "images/treeimages/ctxmsc_cls.gif"
        ProjectNode.ImageUrl = "images/treeimages/ctxmsc_cls.gif"
        ProjectNode.Expanded = True
        Me.tvDocTree.Nodes.Add(ProjectNode)
        If SmObjectResults Is Nothing = False Then
            For i As Integer = 0 To SmObjectResults.Count - 1
                ' The query returned only ids, so each result is cloned and retrieved to load the
                ' attributes read below.
                Dim DocObject As ISmObject = SmObjectResults(i).Clone
                DocObject.Retrieve()
                Dim DocNode As New TreeNode
                ' MakeTree splits this "oid,cid" form to find the parent id; ObjectId 120 with
                ' classId 45 gives "120,45".
                DocNode.Id = CStr(DocObject.ObjectId) & "," & CStr(DocObject.classId)
                DocNode.Nodedata = DocObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID")) & "¤ý" & DocObject.Data.ValueAsString("REVISION") & "¤ý" & StateLookUpList.Item(DocObject.Data.ValueAsInteger("STATE")).DisplayName & "¤ý" & DocObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_NAME"))
                DocNode.Text = DocObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID")) + " " + DocObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_NAME"))
                ' Folder-class documents get open and closed folder icons, and all other documents
                ' get the generic icon.
                If DocObject.Data.ValueAsString("CLASS_ID") = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId Then
                    DocNode.ExpandedImageUrl = "images/treeimages/folder_open_16.gif"
                    DocNode.ImageUrl = "images/treeimages/folder_close_16.gif"
                Else
                    DocNode.ImageUrl = "images/treeimages/ctxmsc_cls.gif"
                End If
                DocNode.Expanded = True
                ProjectNode.Nodes.Add(DocNode)
                MakeTree(DocNode)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs one query per node and descends depth-first, so the recursion stops only at a document
    ''' that is never the parent in the link table.
    ''' </summary>
    Protected Sub MakeTree(ByRef DocNode As Microsoft.Web.UI.WebControls.TreeNode)
        Dim nodeId As String = DocNode.Id
        ' For Id "120,45", idParts(0) is "120", so nOid is 120; the class part is not used.
        Dim idParts() As String = nodeId.Split(","c)
        Dim nOid As Integer = CInt(idParts(0))
        ' The table names come from class metadata, so the SQL targets whatever tables those
        ' classes are mapped to.
        Dim rootTable As String = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS")).TableName
        Dim linkTable As String = SmSession.MetaInfo.SmClassByName("Documents Tree").TableName
        Dim stateTable As String = SmSession.MetaInfo.SmClassByName("State").TableName
        Dim SimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim sql As String
        ' Only SQL Server and Oracle get a statement. Both select the same columns, join the link
        ' table on son_object_id and keep only rows whose par_object_id is the current node.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtMSSQLServer Then
            sql = "select a.object_id OBJECT_ID, a.class_id CLASS_ID, a." + PMSModule.GetRealName(SmSession, "DOC_ID") + ", a.REVISION, c.TDM_NAME AS STATE, a." + PMSModule.GetRealName(SmSession, "DOC_NAME") + " from "
            sql += rootTable & " a INNER JOIN " & linkTable & " b ON a.object_id = b.son_object_id "
            ' The outer join keeps documents that have no matching state row; their STATE column
            ' comes back empty.
            sql += " LEFT OUTER JOIN " & stateTable & " c ON a.STATE = c.OBJECT_ID "
            sql += " Where b.par_object_id = " & CStr(nOid)
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.dbtOracle Then
            sql = "select a.object_id OBJECT_ID, a.class_id CLASS_ID, a." + PMSModule.GetRealName(SmSession, "DOC_ID") + ", a.REVISION, c.TDM_NAME AS STATE, a." + PMSModule.GetRealName(SmSession, "DOC_NAME") + " from "
            sql += rootTable & " a, " & linkTable & " b, " & stateTable & " c "
            sql += " Where a.object_id = b.son_object_id And b.par_object_id = " & CStr(nOid)
            ' The Oracle (+) form gives the same outer join as the SQL Server branch.
            sql += " And a.STATE = c.OBJECT_ID(+)"
        End If
        SimpleQuery.SelectStatement = sql
        SimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
        SimpleQuery.Run()

        For i As Integer = 0 To SimpleQuery.QueryResult.RecordCount - 1
            Dim ChildNode As New TreeNode()
            ChildNode.Text = SimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID"), i) + " " + SimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_NAME"), i)
            ' Uses the same "oid,cid" form, so the recursive call can parse it.
            ChildNode.Id = SimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i) & "," & SimpleQuery.QueryResult.ValueAsString("CLASS_ID", i)
            ' On this level the state is TDM_NAME from the State table, not a display name from
            ' the lookup list.
            ChildNode.Nodedata = SimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_ID"), i) & "¤ý" & SimpleQuery.QueryResult.ValueAsString("REVISION", i) & "¤ý" & SimpleQuery.QueryResult.ValueAsString("STATE", i) & "¤ý" & SimpleQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "DOC_NAME"), i)
            If SimpleQuery.QueryResult.ValueAsInteger("CLASS_ID", i) = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId Then
                ChildNode.ImageUrl = "images/treeimages/folder_close_16.gif"
                ChildNode.ExpandedImageUrl = "images/treeimages/folder_open_16.gif"
            Else
                ChildNode.ImageUrl = "images/treeimages/ctxmsc_cls.gif"
            End If

            DocNode.Nodes.Add(ChildNode)
            ' Each call creates its own SimpleQuery, so the parent's result stays readable while
            ' the child's subtree is built.
            MakeTree(ChildNode)
        Next
        ' The result is cleared only after every child and its subtree have been added.
        SimpleQuery.QueryResult.Clear()
        SimpleQuery = Nothing
    End Sub
End Class

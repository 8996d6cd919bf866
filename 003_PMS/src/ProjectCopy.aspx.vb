' Copies a chosen source project's structure into the target project named by the oid and cid
' query values. Page_Load checks the license and refuses projects linked to schedules. On the
' first request it fills the group list from project folders, then calls the group handler to list
' that group's projects. GetAllProjects walks the group's tree recursively and leaves out the
' target itself. btnStart_Click resolves the chosen project by its code and runs the WBS copy, the
' document-structure build and the link copy, in that order.
Imports SmarTeam.Std.Foundation.Extension
Imports System.Web.UI.WebControls
Imports DS.Solution.Common
Imports DS.Solution.Common.CodeMasters
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation


Imports System.Web.UI
Imports SmarTeam.Std.Foundation.Specialized

Public Class ProjectCopy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set again in every Page_Load from SessionUtility, so event handlers, which run after Load,
    ''' can use it.
    ''' </summary>
    Dim SmSession As SmSession
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Assigned only in btnStart_Click, from the project code in the chosen list item.
    ''' </summary>
    Dim SourceProject As ISmObject
    ''' <summary>
    ''' Loaded in every Page_Load from the query-string ids. GetAllProjects uses it to keep the
    ''' target out of the source list.
    ''' </summary>
    Dim TargetProject As ISmObject

    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1 ' General Error #
    Protected sAlertMsg3 As String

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            'Put user code to initialize the page here
            Dim ProjectOI As Long
            Dim ProjectCI As Integer
            Dim NavBarSource As String

            ' Make SURE we never cache
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ' Each script function's return value decides whether the click posts back, so the
            ' client script can cancel the postback.
            btnStart.Attributes.Add("onclick", "return fnStart()")
            btnCancel.Attributes.Add("onclick", "return fnCancel()")

            ' Get the object IDs
            ProjectOI = Request.QueryString("oid")
            ' The query values are converted implicitly to numbers, so a non-numeric cid or oid
            ' throws and ends in the catch block.
            ProjectCI = Request.QueryString("cid")
            NavBarSource = Request.QueryString("nb")

            '  Create and initiate NlsUtility
            MyNlsUtility = New NlsUtility
            '   Translate the labels of the page
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTCOPY.PAGESUBJECT", "Project Copy")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTCOPY.PAGESUBJECT", "Project Copy")
            ' The breadcrumb text is HTML-encoded before it is put in front of the page title, for
            ' example "Home>Project Copy".
            If NavBarSource <> "" Then lblPageNav.Text = Server.HtmlEncode(NavBarSource) & ">" & lblPageNav.Text
            lblSourceProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLSOURCEPROJECT", "Source Project")
            lblProjectGroup.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTGROUP", "Project Group")
            lblProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECT", "Project")
            lblTargetProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLTARGETPROJECT", "Target Project")
            lblProjectID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTID", "Project ID")
            lblProjectName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTNAME", "Project Name")
            ' Holds the translated confirmation prompt for starting the copy.
            sAlertMsg3 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG5", "Will you start to copy previous project's structure?")

            SmSession = SessionUtility.SmSession

            Dim _myLC As New LC
            Dim lic As String = _myLC.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' The license call must return exactly this literal. Any other result is thrown, with
            ' the returned text added to the message.
            If Not (lic = "iTiSoK") Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & lic)
            End If

            TargetProject = SmSession.ObjectStore.RetrieveObject(ProjectCI, ProjectOI)

            ' A target that already has linked schedule objects stops the page, so no copy can be
            ' started for it.
            If PMSModule.IsLinkWithSchedule(SmSession, TargetProject.ObjectId) Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG1", "There are schedule object(s) linked to the project. \nCannot copy WBS."))
            End If


            ' The lists are built only on the first request. On postbacks they come back from view
            ' state, which keeps the user's selection.
            If Not IsPostBack Then
                ' Only objects of the project-folder class are offered as groups.
                Dim classId As Int32 = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_FOLDER_CLASS")).ClassId
                Dim sssProjects As ISmSimpleQuery
                sssProjects = SmSession.ObjectStore.NewSimpleQuery
                sssProjects.RunQueryMode = RunQueryModeEnum.QueryDatabase
                Dim statement As String
                ' Column names are resolved through GetRealName. "order by 2" sorts the groups by
                ' name, the second selected column.
                statement = "select " + PMSModule.GetRealName(SmSession, "PRJ_CODE") + ", " + PMSModule.GetRealName(SmSession, "PRJ_NAME") + " from " + SmSession.MetaInfo.SmClassByName("Projects").TableName
                statement += " where class_id = " & classId
                statement += " order by 2"
                sssProjects.SelectStatement = statement
                sssProjects.Run()


                Dim showCnt As Int32 = sssProjects.QueryResult.RecordCount
                Dim count As Int32

                cboSourceGroup.Items.Clear()
                If showCnt > 0 Then
                    For count = 0 To showCnt - 1
                        ' Each item reads "code , name". The group handler takes element 0 after
                        ' splitting on commas, so the code must not contain a comma.
                        cboSourceGroup.Items.Add(sssProjects.QueryResult(PMSModule.GetRealName(SmSession, "PRJ_CODE"), count) & " , " & sssProjects.QueryResult(PMSModule.GetRealName(SmSession, "PRJ_NAME"), count))
                    Next

                    cboSourceGroup.SelectedIndex = 0
                    ' The handler is called directly, with no sender, to fill the project list for
                    ' the first group without waiting for a postback.
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If

            ' Runs on every request, postbacks included, because label text is set in code here.
            lblDestProjectID.Text = TargetProject.Data.Value(PMSModule.GetRealName(SmSession, "PRJ_CODE"))
            lblDestProjectName.Text = TargetProject.Data.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"))


        Catch ex As Exception
            ' Any failure above, whether license, retrieval or query, ends up as an alert on the
            ' page.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try
    End Sub

    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Try
            Dim SourceProjArray As String()
            ' For example, "P01 , Alpha" splits into "P01 " and " Alpha". The code is the trimmed
            ' first part.
            SourceProjArray = Split(cboSourceGroup.SelectedItem.Text, ",")

            If SourceProjArray.Length > 1 Then
                If Not SourceProjArray(0) Is Nothing Then
                    ' Single quotes in the code are doubled so the value stays one SQL string
                    ' literal.
                    Dim bstrCondition As String = "select object_id from " + SmSession.MetaInfo.SmClassByName("Projects").TableName + " where " & PMSModule.GetRealName(SmSession, "PRJ_CODE") & " = '" & Trim(SourceProjArray(0)).Replace("'", "''") & "'"
                    Dim sqlQuery As ISmSimpleQuery
                    sqlQuery = SmSession.ObjectStore.NewSimpleQuery
                    sqlQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    sqlQuery.SelectStatement = bstrCondition
                    sqlQuery.Run()

                    ' The list is cleared before the lookup result is checked, so a group with no
                    ' matching row leaves the project list empty.
                    cboSourceProject.Items.Clear()
                    If sqlQuery.QueryResult.RecordCount > 0 Then
                        ' Only the first row is used if several records share the code.
                        Dim sourceObjectID As Long = sqlQuery.QueryResult.Value("OBJECT_ID", 0)
                        Dim Project As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, sourceObjectID)
                        Dim strParents As String = "."
                        ' The walk starts with the path "."; every item it adds begins with that.
                        Dim frontProjects As String = GetAllProjects(Project, cboSourceProject, strParents, TargetProject.ObjectId)
                    End If
                End If
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Recursive walk over the children of TempObject. Leaf-class children become list items, and
    ''' every other child is descended into with its name added to the path.
    ''' </summary>
    Function GetAllProjects(ByVal TempObject As ISmObject, ByRef ProjectsList As DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        If TempObject Is Nothing Then
            Response.Write("AAA")
        End If
        Dim strParents As String
        ' Each branch is rebuilt from Parents, so one sibling's folder name never leaks into the
        ' next sibling's path.
        strParents = Parents
        Dim TempChildren As Object
        Dim temp As Object
        Dim count As Integer
        Dim tempObjects As Object
        Dim listObj As ISmObjects
        Dim cntObj As Integer
        Dim rc As ISmQueryDefinition

        rc = Nothing
        listObj = TempObject.RetrieveChildren(rc)
        If listObj.Count > 0 Then
            For cntObj = 0 To listObj.Count - 1
                temp = listObj(cntObj)
                ' The list entry is retrieved again as a full object so its name and code fields
                ' can be read.
                TempChildren = SmSession.ObjectStore.RetrieveObject(temp.ClassId, temp.ObjectId)
                If temp.ClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
                    ' Leaves out the project being copied into, so a project can't be offered as
                    ' its own source.
                    If TargetID <> TempChildren.ObjectId Then
                        ' For example, leaf P1 with code C1 under folder A gives ". / A / P1 ,
                        ' C1". A leaf directly under the group gives ". / P1 , C1".
                        ProjectsList.Items.Add(Parents & " / " & TempChildren.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME")) & " , " & TempChildren.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_CODE")))
                    End If
                Else
                    strParents = Parents + " / " + TempChildren.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"))
                    count = GetAllProjects(temp, ProjectsList, strParents, TargetID)
                End If
            Next
        End If
    End Function

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Try
            ' The source is retrieved as the project leaf class, the same class GetAllProjects
            ' lists.
            Dim classId As Int32 = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
            Dim copyResult As Object
            ' Both an empty list, with no selected item, and an empty item text end with the same
            ' alert and no copy.
            If cboSourceProject.SelectedItem Is Nothing Then
                RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            ElseIf cboSourceProject.SelectedItem.Text.Length = 0 Then
                RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            End If

            Dim SourceProjArray As String()
            SourceProjArray = Split(cboSourceProject.SelectedItem.Text, ",")

            If SourceProjArray.Length > 1 Then
                If Not SourceProjArray(0) Is Nothing Then
                    ' Project items are "path / name , code", so the code is the last element here,
                    ' whatever commas the path and the name hold. It is element 0 in the group
                    ' handler.
                    Dim bstrCondition As String = "select object_id from " + SmSession.MetaInfo.SmClassByName("Projects").TableName + " where " & PMSModule.GetRealName(SmSession, "PRJ_CODE") & " = '" & Trim(SourceProjArray(UBound(SourceProjArray))).Replace("'", "''") & "'"
                    Dim sqlQuery As ISmSimpleQuery
                    sqlQuery = SmSession.ObjectStore.NewSimpleQuery
                    sqlQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    sqlQuery.SelectStatement = bstrCondition
                    sqlQuery.Run()


                    If sqlQuery.QueryResult.RecordCount > 0 Then
                        SourceProject = SmSession.ObjectStore.RetrieveObject(classId, sqlQuery.QueryResult.Value("OBJECT_ID", 0))
                        ' The controls are disabled before the copy starts, so the response that
                        ' comes back shows them locked.
                        cboSourceGroup.Enabled = False
                        cboSourceProject.Enabled = False
                        btnStart.Enabled = False
                        btnCancel.Enabled = False

                        Dim wbsInstance As WBSClass = New WBSClass(SmSession, SourceProject, TargetProject)
                        ' The WBS copy runs first and the document structure second.
                        ' CopyLinkClass.Copy is given both instances, so it runs only after both
                        ' have done their work.
                        copyResult = wbsInstance.AddAsCopySchedule()

                        Dim detail_structureInstance As DOCClass = New DOCClass(SmSession, SourceProject, TargetProject)
                        copyResult = detail_structureInstance.BUILD_DOC_DEFAULT_STRUCTURE()

                        Dim objectCopy As CopyLinkClass = New CopyLinkClass(SmSession)
                        objectCopy.Copy(detail_structureInstance, wbsInstance)
                        ' On success the alert is shown and the window closes.
                        RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG4", "It is completed.") & "');window.close();</script>")
                    Else
                        ' No project record matched the code taken from the item, so nothing is
                        ' copied.
                        RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG4", "Cannot get Project ID") & "');</script>")
                    End If
                End If
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class

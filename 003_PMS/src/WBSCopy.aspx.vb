' Serves a page that copies the work breakdown of one chosen source project into a target project
' given by the "oid" and "cid" query values. Page_Load runs on every request: it checks the
' licence and the "Add" right, loads the target into a field, and refuses to go on when the target
' has linked schedules. The later handlers rely on the SmSession and TargetProject fields it sets,
' because ASP.NET runs Load before control events. On the first load it fills the group list.
' Picking a group fills the project list through the recursive GetAllProjects. The start button
' resolves the picked project and hands both projects to WBSClass for the copy.
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.DateTime
Imports System.Web
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports System.Data.OleDb
Imports System.Collections.ArrayList
Imports System.Math
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.SystemConfiguration
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Web.HttpServerUtility


Partial Class WBSCopy
    Inherits System.Web.UI.Page

    Protected SmObject                      As ISmObject
    Protected SmSession                     As ISmSession
    ''' <summary>
    ''' Set only in btnStart_Click, from the project picked in cboSourceProject.
    ''' </summary>
    Protected SourceProject                 As ISmObject
    ''' <summary>
    ''' Set on every request in Page_Load, from the query string, before any event handler reads it.
    ''' </summary>
    Protected TargetProject                 As ISmObject
    Protected Const ERR_NONE                As Integer = 0
    Protected Const ERR_GEN                 As Integer = 1
    Dim RefPmsId                            As Integer
    Dim MaxNum                              As Integer
    Dim CurIdx                              As Integer
    Dim MyNlsUtility                        As NlsUtility

    ''' <summary>
    ''' Translated confirmation text, filled in Page_Load on every request.
    ''' </summary>
    Protected sAlertMsg3                    As String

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
    ''' Control order matters: each check throws into the catch, so labels and lists are only filled
    ''' when the licence, the rights and the schedule-link checks all pass.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These headers stop the browser from showing a cached copy, so every visit rebuilds
            ' the lists from the database.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ' Returning the script function's result from onclick cancels the postback whenever
            ' that function returns false.
            btnStart.Attributes.Add("onclick", "return fnStart()")
            btnCancel.Attributes.Add("onclick", "return fnCancel()")

            MyNlsUtility = New NlsUtility

            Dim MyLc As New LC
            Dim key As String
            SmSession = SessionUtility.SmSession
            key = MyLc.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' The licence key must equal one fixed string; any other value is thrown with the key
            ' appended to the message.
            If Not key = "iTiSoK" Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & key)


            Dim ProjectOid As Long = Request.QueryString("oid")
            Dim ProjectCid As Integer = Request.QueryString("cid")
            Dim PageName As String = Request.QueryString("nb")

            ' The class and object IDs come straight from the query string and select the project
            ' that receives the copy.
            TargetProject = SmSession.ObjectStore.RetrieveObject(ProjectCid, ProjectOid)

            If Not MyPMSModule.CheckAuthorization(SmSession, TargetProject, "Add") = True Then Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))

            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.PAGESUBJECT", "WBS Copy")
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.PAGESUBJECT", "WBS Copy")
            If PageName <> "" Then lblPageNav.Text = Server.HtmlEncode(PageName) & ">" & lblPageNav.Text
            lblSourceProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLSOURCEPROJECT", "Source Project")
            lblProjectGroup.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLPROJECTGROUP", "Project Group")
            lblProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLPROJECT", "Project")
            lblTargetProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLTARGETPROJECT", "Target Project")
            lblProjectID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLPROJECTID", "Project ID")
            lblProjectName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.LBLPROJECTNAME", "Project Name")
            sAlertMsg3 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG3", "WBS copy?")

            SmSession = SessionUtility.SmSession

            ' Written into session-wide GlobalData on every request, so other code in the same
            ' session sees this value.
            SmSession.GlobalData.Value("PRJ_LINK") = "NO"

            TargetProject.Retrieve()

            SmSession.GlobalData.Value("SELECTED_OBJECT_ID") = TargetProject.ObjectId
            ' A target with linked schedule objects is refused before any list is built; the
            ' exception reaches the alert in the catch.
            If IsLinkWithSchedule(SmSession, TargetProject.ObjectId) = True Then Throw New Exception(SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG1", "There are schedule object(s) linked to the project. \nCannot copy WBS."))


            If Not IsPostBack Then
                Dim ClassId As Integer
                ' GetRealName maps logical names to real class and attribute names; here it gives
                ' the class ID used to keep only project folders.
                ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_FOLDER_CLASS")).ClassId
                Dim nRecs As Integer
                Dim sQuery As ISmSimpleQuery
                sQuery = SmSession.ObjectStore.NewSimpleQuery
                Dim SqlStr As String
                sQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
                ' Selects the code and name of every folder-class row; "order by 2" sorts by the
                ' second column, the name.
                SqlStr = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                SqlStr = SqlStr & " where class_id = " & ClassId
                SqlStr = SqlStr & " order by 2"
                sQuery.SelectStatement = SqlStr
                sQuery.Run()

                nRecs = sQuery.QueryResult.RecordCount
                Dim idx As Integer

                cboSourceGroup.Items.Clear()

                If nRecs > 0 Then
                    For idx = 0 To nRecs - 1
                        SqlStr = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                        ' Each item reads "code , name", for example "G01 , Plant", which the
                        ' group handler splits at the comma to get "G01".
                        cboSourceGroup.Items.Add(sQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_CODE"), idx) & " , " & sQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_NAME"), idx))
                    Next

                    cboSourceGroup.SelectedIndex = 0
                    ' Setting SelectedIndex in code raises no SelectedIndexChanged, so the handler
                    ' is called directly to fill the project list for the first group.
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)

                End If
            End If

            ' Filled on every request, postbacks included, from the target loaded above.
            lblDestProjectID.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE"))
            lblDestProjectName.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_NAME"))

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
            MyPMSModule.EndFailedPostBack(Page)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the selected group's object by its code and rebuilds the project list from that
    ''' group's subtree. It also runs from Page_Load on the first visit, with Nothing for both
    ''' arguments, which it never reads.
    ''' </summary>
    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Try
            Dim SqlStr As String

            Dim ValueArray() As String
            ValueArray = Split(cboSourceGroup.SelectedItem.Text, ",", , CompareMethod.Binary)
            If ValueArray.Length > 1 Then
                If Not ValueArray(0) Is Nothing Then
                    SqlStr = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' The code is trimmed and each single quote doubled before it goes into the
                    ' SQL literal, so a code such as O'B becomes 'O''B'.
                    SqlStr = SqlStr & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(ValueArray(0)), "'", "''") & "'"

                    Dim MySimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                    MySimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    MySimpleQuery.SelectStatement = SqlStr
                    MySimpleQuery.Run()


                    ' Cleared before refilling so that switching groups does not add to the
                    ' previous group's projects.
                    cboSourceProject.Items.Clear()

                    If MySimpleQuery.QueryResult.RecordCount > 0 Then
                        ' When several rows share the code, only the first one is used.
                        Dim OID As Long = MySimpleQuery.QueryResult.Value("OBJECT_ID", 0)
                        Dim PJObject As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, OID)

                        ' "." is the root of the path text, so a project directly under the group
                        ' shows as ". / Name , Code".
                        GetAllProjects(PJObject, cboSourceProject, ".", TargetProject.ObjectId)
                    End If
                End If
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the children of TempObject depth first and adds every leaf-class project to
    ''' ProjectsList as "path / name , code", skipping the one whose object ID is TargetID. Any
    ''' child that is not of the leaf class is treated as a folder and searched recursively.
    ''' </summary>
    Function GetAllProjects(ByVal TempObject As ISmObject, _
                            ByRef ProjectsList As DropDownList, _
                            ByVal Parents As String, _
                            ByVal TargetID As Long) As Integer


        Dim sParents As String
        sParents = Parents
        Dim TmpObjects As ISmObjects
        Dim TmpObject As Object

        TmpObjects = TempObject.RetrieveChildren(Nothing)
        If TmpObjects.Count > 0 Then
            Dim TmpParent As Object
            Dim idx As Integer

            For idx = 0 To TmpObjects.Count - 1
                TmpParent = TmpObjects.Item(idx)

                ' Name and code are read from this object, fetched again by class and object ID,
                ' not from the child list entry.
                TmpObject = SmSession.ObjectStore.RetrieveObject(TmpParent.ClassId, TmpParent.ObjectId)

                If TmpParent.ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
                    ' when it's leaf class
                    If TargetID <> TmpObject.ObjectId Then
                        ' The target is left out so a project cannot be chosen as its own source.
                        ProjectsList.Items.Add(Parents & " / " & TmpObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & " , " & TmpObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")))
                    End If

                Else
                    ' when it's folder class
                    sParents = Parents + " / " + TmpObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME"))
                    ' The path is built from Parents, not from the last sParents, so sibling
                    ' folders do not collect each other's names: under ". / B" a leaf P1 with code
                    ' C1 gives ". / B / P1 , C1".
                    GetAllProjects(TmpParent, ProjectsList, sParents, TargetID)

                End If

            Next

        End If
    End Function

    ''' <summary>
    ''' Resolves the chosen project, runs the copy through WBSClass, then reports the result with a
    ''' startup script.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Try
            ' Leaf class ID, used further down to load the source project.
            Dim ClassId As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId

            ' An empty list leaves SelectedItem as Nothing, so this guard is needed before the
            ' Text check.
            If cboSourceProject.SelectedItem Is Nothing Then
                RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & _
                SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            ElseIf cboSourceProject.SelectedItem.Text.Length = 0 Then
                RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & _
                SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            End If

            Dim ValueArray() As String
            ValueArray = Split(cboSourceProject.SelectedItem.Text, ",", , CompareMethod.Binary)

            ' Text without a comma cannot carry a code and is ignored without an alert.
            If ValueArray.Length > 1 Then
                If Not ValueArray(0) Is Nothing Then

                    Dim SqlStr As String
                    SqlStr = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' The code is read from the text after the last comma, because GetAllProjects
                    ' formats each item as "path / name , code" and the path and the name may hold
                    ' commas. Changing that format means changing this index too.
                    SqlStr = SqlStr & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(ValueArray(UBound(ValueArray))), "'", "''") & "'"

                    Dim MySimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                    MySimpleQuery.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    MySimpleQuery.SelectStatement = SqlStr
                    MySimpleQuery.Run()

                    If MySimpleQuery.QueryResult.RecordCount > 0 Then
                        ' The source is loaded with the leaf class ID, since only leaf projects
                        ' are listed.
                        SourceProject = SmSession.ObjectStore.RetrieveObject(ClassId, MySimpleQuery.QueryResult.Value("OBJECT_ID", 0))

                        ' These controls are rendered disabled in the response, so the copy cannot
                        ' be started again from that page.
                        cboSourceGroup.Enabled = False
                        cboSourceProject.Enabled = False
                        btnStart.Enabled = False
                        btnCancel.Enabled = False

                        Dim MyWBSClass As New WBSClass(SmSession, SourceProject, TargetProject)
                        Dim RefNum As Integer

                        ' The copy itself is done by WBSClass, built from the session, the source
                        ' and the target.
                        RefNum = MyWBSClass.AddAsCopySchedule

                        ' On success the alert is followed by window.close, so the popup closes
                        ' once the message is dismissed.
                        RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & _
                        SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG4", "It is completed.") & "');window.close();</script>")
                    Else
                        RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & _
                            SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")

                        Exit Sub
                    End If

                End If
            End If



        Catch ex As Exception
            ' Errors during lookup or copying are shown as an alert on the same page.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class

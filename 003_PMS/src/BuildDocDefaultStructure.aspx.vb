' Implements a web page that picks a source project and then runs a document default-structure
' build from that source into a target project named by the query string. Page_Load runs on every
' request: it sets localized labels, runs a license check and loads the target project. On the
' first request only, it fills the group list and calls the group handler itself. The group
' handler fills the project list through the recursive GetAllProjects walk. btnStart_Click then
' turns the chosen item back into a project and hands both projects to DOCClass. The handlers use
' SmSession and TargetProject, which Page_Load sets, and ASP.NET raises control events after Load,
' so the fields are filled before the handlers run.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports SmarTeam.Std.Foundation

Public Class BuildDocDefaultStructure
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read from SessionUtility on every request, not kept between requests, because page fields do
    ''' not survive a postback.
    ''' </summary>
    Dim SmSession As SmSession
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' TargetProject is reloaded from the query string on every load; SourceProject is set only
    ''' inside btnStart_Click.
    ''' </summary>
    Dim SourceProject, TargetProject As ISmObject

    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1

    ''' <summary>
    ''' Protected so the markup page, which derives from this class, can read the localized text
    ''' that Page_Load puts here.
    ''' </summary>
    Protected sAlertMsg3 As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnStart As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblSourceProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectGroup As System.Web.UI.WebControls.Label
    Protected WithEvents cboSourceGroup As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblProject As System.Web.UI.WebControls.Label
    Protected WithEvents cboSourceProject As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTargetProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblDestProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents lblDestProjectName As System.Web.UI.WebControls.Label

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
        'Put user code to initialize the page here
        Try

            ' These three headers stop the browser from reusing a cached copy of the page, so each
            ' visit runs Page_Load again.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ' If the client functions return false, the click's postback is cancelled, so the
            ' server handlers run only when the client allows it.
            btnStart.Attributes.Add("onclick", "return fnStart()")
            btnCancel.Attributes.Add("onclick", "return fnCancel()")

            ' A missing value converts to zero, while non-numeric text throws and ends up in the
            ' Catch below as an alert.
            Dim oid As Long = CType(Request.QueryString("oid"), Long)
            Dim cid As Integer = CType(Request.QueryString("cid"), Integer)
            Dim navBar As String = Request.QueryString("nb")


            MyNlsUtility = New NlsUtility
            lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.PAGESUBJECT", "Documents Copy") '"Documents Copy"
            ' The navigation label starts with the same subject text, and a non-empty nb value is
            ' placed in front of it.
            lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.PAGESUBJECT", "Documents Copy") '"Documents Copy"
            If navBar <> "" Then
                ' The nb value comes from the query string, so it is HTML-encoded before it goes
                ' into the label; "Projects" gives "Projects>Documents Copy".
                lblPageNav.Text = Server.HtmlEncode(navBar) & ">" & lblPageNav.Text
            End If

            lblSourceProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLSOURCEPROJECT", "Source Project") '"Source Project"
            lblProjectGroup.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTGROUP", "Project Group") '"Project Group"
            lblProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECT", "Project") '"Project"

            lblTargetProject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLTARGETPROJECT", "Target Project") '"Target Project"
            lblProjectID.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTID", "Project ID") '"Project ID"
            lblProjectName.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTNAME", "Project Name") '"Project Name"
            sAlertMsg3 = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG3", "Building Document Default Structure?")

            SmSession = CType(SessionUtility.SmSession, SmSession)

            Dim MyRun As New LC
            ' Any result other than the expected token throws, and the returned text is added to
            ' the localized message.
            Dim IsGood As String = MyRun.IsItOK(SmSession, CType(SmSession, ISmSession).UserMetaInfo.UserLogin)
            If IsGood <> "iTiSoK" Then
                Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & IsGood)          '"It is faild to get license."
            End If
            ' The class ID is narrowed to Short and the object ID to Integer, so an oid beyond the
            ' Integer range overflows here and is reported through the Catch.
            TargetProject = SmSession.ObjectStore.RetrieveObject(CType(cid, Short), CType(oid, Integer))

            ' The lists are built only on the first request; postbacks keep the user's selections
            ' in the lists carried across the round trip.
            If Not IsPostBack Then

                Dim TempRecList As ISmSimpleQuery
                Dim NumberOfProjects As Integer

                ' The logical names go through PMSModule.GetRealName before the metadata lookup,
                ' so the folder class is found by its mapped name.
                Dim ClassID As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_FOLDER_CLASS")).ClassId ' Folder
                TempRecList = SmSession.ObjectStore.NewSimpleQuery()
                TempRecList.RunQueryMode = RunQueryModeEnum.QueryDatabase

                Dim SelectQuery As String
                ' Returns the code and name of every row in the Projects table that belongs to the
                ' folder class, sorted by the second column, the name.
                SelectQuery = "select " & PMSModule.GetRealName(SmSession, "PRJ_CODE") & ", " & PMSModule.GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                SelectQuery = SelectQuery & " where class_id = " & ClassID
                SelectQuery = SelectQuery & " order by 2"
                TempRecList.SelectStatement = SelectQuery
                TempRecList.Run()

                NumberOfProjects = TempRecList.QueryResult.RecordCount

                cboSourceGroup.Items.Clear()

                Dim II As Integer

                If NumberOfProjects > 0 Then

                    For II = 0 To NumberOfProjects - 1
                        ' Each item reads "code , name", so code P1 with name Alpha gives "P1 ,
                        ' Alpha"; the group handler reads the code back from before the first
                        ' comma.
                        cboSourceGroup.Items.Add(TempRecList.QueryResult.Value(PMSModule.GetRealName(SmSession, "PRJ_CODE"), II) & " , " & TempRecList.QueryResult.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"), II))
                    Next

                    cboSourceGroup.SelectedIndex = 0
                    ' Setting SelectedIndex in code raises no change event, so the handler is
                    ' called directly to fill the project list for the first group.
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
                End If

            End If
            ' The target labels are filled on every request, postbacks included, from the freshly
            ' loaded TargetProject.
            lblDestProjectID.Text = TargetProject.Data.Value(PMSModule.GetRealName(SmSession, "PRJ_CODE"))
            lblDestProjectName.Text = TargetProject.Data.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"))

        Catch ex As Exception

            ' Errors appear as a page alert rather than an error page, so on a first request labels
            ' set before the failure still show.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
            MyPMSModule.EndFailedPostBack(Me.Page)
        End Try
    End Sub

#Region "Source Project Control"

    ''' <summary>
    ''' Turns the selected group item back into a project object and lists the leaf projects found
    ''' beneath it.
    ''' </summary>
    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Try
            Dim SqlQuery As String
            Dim TempRecList As ISmSimpleQuery
            Dim sTO As String
            Dim SplitResult() As String

            Dim SourceProjectOID As Long
            Dim ProjectID As String

            ' "P1 , Alpha" splits into "P1 " and " Alpha"; Trim on the first piece gives the code
            ' P1. An item without a comma is skipped.
            SplitResult = Split(cboSourceGroup.SelectedItem.Text, ",")

            If SplitResult.Length > 1 Then
                If Not (SplitResult(0) Is Nothing) Then
                    SqlQuery = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' Single quotes in the code are doubled so that the SQL string literal stays
                    ' intact.
                    SqlQuery = SqlQuery & " where " & PMSModule.GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(SplitResult(0)), "'", "''") & "'"
                    TempRecList = SmSession.ObjectStore.NewSimpleQuery
                    TempRecList.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    TempRecList.SelectStatement = SqlQuery
                    TempRecList.Run()
                    ' The list is cleared before the lookup, so if no row matches, the project
                    ' list stays empty.
                    cboSourceProject.Items.Clear()
                    If TempRecList.QueryResult.RecordCount > 0 Then
                        ' Only the first matching row is used if more than one project shares the
                        ' code.
                        SourceProjectOID = TempRecList.QueryResult.Value("OBJECT_ID", 0)
                        Dim TempObject As ISmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, CType(SourceProjectOID, Integer))
                        ' The walk's paths start at ".", so items read like ". / Sub / Beta , P7".
                        sTO = "."
                        ProjectID = GetAllProjects(TempObject, cboSourceProject, sTO, TargetProject.ObjectId)
                    End If
                End If
            End If
        Catch ex As Exception

            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the children depth-first. A child of the leaf class is added to ProjectsList as "path
    ''' / name , code". Any other child is walked in turn, with its name added to the path.
    ''' </summary>
    Public Function GetAllProjects(ByVal TempObject As ISmObject, ByRef ProjectsList As DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        Dim Objects As ISmObjects
        Dim TempActiveObject, TempForObject As Object
        Dim TempX As Integer
        Dim TempActiveObjectString As String = Parents

        If TempObject Is Nothing Then Response.Write("AAA")

        Objects = TempObject.RetrieveChildren(Nothing)
        If Objects.Count > 0 Then
            For TempX = 0 To Objects.Count - 1

                TempForObject = Objects(TempX)
                ' The child is retrieved again by class and object ID, so that its Data values can
                ' be read.
                TempActiveObject = SmSession.ObjectStore.RetrieveObject(TempForObject.ClassId, TempForObject.ObjectId)

                If TempForObject.ClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
                    ' The target project is left out, so it cannot be chosen as its own source.
                    If TargetID <> TempActiveObject.ObjectId Then
                        ProjectsList.Items.Add(Parents & " / " & TempActiveObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME")) & " , " & TempActiveObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_CODE")))
                    End If
                Else
                    TempActiveObjectString = Parents + " / " + TempActiveObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"))
                    ' Each recursive call receives its own extended path, while Parents stays the
                    ' same for the child's siblings.
                    Dim TempResult As Integer = GetAllProjects(TempForObject, ProjectsList, TempActiveObjectString, TargetID)
                End If
            Next TempX
        End If

    End Function

#End Region

#Region "Control Button"
    ''' <summary>
    ''' Resolves the selected project item to a leaf-class project and runs the build from that
    ''' source into the target.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Try
            Dim SqlQuery As String
            Dim TempRecList As ISmSimpleQuery
            Dim SplitResult() As String

            ' The source is retrieved under the leaf class, matching the only class that
            ' GetAllProjects adds to the list.
            Dim ProjectLeafClassID As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId

            ' An empty selection or an empty item text both end in the same localized alert
            ' through the Catch.
            If cboSourceProject.SelectedItem Is Nothing Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID")) '"Cannot get Project ID"
            If cboSourceProject.SelectedItem.Text.Length = 0 Then Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID")) '"Cannot get Project ID"

            SplitResult = Split(cboSourceProject.SelectedItem.Text, ",")

            If SplitResult.Length > 1 Then
                If Not (SplitResult(0) Is Nothing) Then
                    SqlQuery = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' The last piece here, unlike index 0 in the group handler, because project
                    ' items put the code after the last comma; the path and the name may hold commas.
                    SqlQuery = SqlQuery & " where " & PMSModule.GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(SplitResult(UBound(SplitResult))), "'", "''") & "'"
                    TempRecList = SmSession.ObjectStore.NewSimpleQuery
                    TempRecList.RunQueryMode = RunQueryModeEnum.QueryDatabase
                    TempRecList.SelectStatement = SqlQuery
                    TempRecList.Run()

                    ' If no row has the code, the Else branch throws, so the build never runs
                    ' without a source project.
                    If TempRecList.QueryResult.RecordCount > 0 Then
                        SourceProject = SmSession.ObjectStore.RetrieveObject(CType(ProjectLeafClassID, Short), CType(TempRecList.QueryResult.Value("OBJECT_ID", 0), Integer))

                        ' The controls are disabled before the build, so the page sent back shows
                        ' them inactive while the completion alert is open.
                        cboSourceGroup.Enabled = False
                        cboSourceProject.Enabled = False
                        btnStart.Enabled = False
                        btnCancel.Enabled = False

                        ' DOCClass is given the session and both projects; its build result is not
                        ' read.
                        Dim DOCR As New DOCClass(SmSession, SourceProject, TargetProject)
                        Dim MyResult As Object = DOCR.BUILD_DOC_DEFAULT_STRUCTURE()

                        ' After the build returns, the startup script shows a completion alert,
                        ' closes the window and calls refresh().
                        RegisterStartupScript("SmScript", "<script language='javascript'>alert('" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEWBSCOPY.ALERTMSG4", "It is completed.") & "');window.close();refresh();</script>")
                    Else
                        Throw New Exception(NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG4", "Cannot get Project ID")) '"Cannot get Project ID"
                    End If
                End If
            End If

        Catch ex As Exception

            ' Failures here appear as an alert on the page and do not reach an error page.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub
#End Region

End Class

' Shows a project search page whose labels are filled in only after a per-user check passes.
' Page_Init runs first and calls the empty designer hook. Page_Load then takes the session from
' SessionUtility and passes it, with the current user's login, to an LC check. If the check does
' not return the expected token, it raises an exception carrying the returned text. Otherwise it
' sets each label from translated resources that fall back to built-in English text. Any exception
' in Page_Load is sent to MyPMSModule.SmShowAlert instead of escaping the page.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam

#Region "HomePage Namespace"
#End Region

#Region "HOMEPAGE CLASS"
Public Class ProjectSearchTop
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Reassigned from SessionUtility on every load, because page instances do not survive between
    ''' requests.
    ''' </summary>
    Protected SmSession As SmApplic.ISmSession

#Region "WEB CONTROL DECLARATIONS"
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblSearch As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPM As System.Web.UI.WebControls.Label
    Protected WithEvents txtPM As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPL As System.Web.UI.WebControls.Label
    Protected WithEvents txtPL As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSearchResult As System.Web.UI.WebControls.Label
    Protected WithEvents Image1 As System.Web.UI.HtmlControls.HtmlInputImage

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object
#End Region

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#Region "PAGE_INIT and PAGE_LOAD EVENTS"
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not delete or move it.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: the session must be read before the check, and labels are only set once the
    ''' check has passed.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Declared as Object, so GetTranslatedMessage is bound late, at run time.
            Dim NLSUtil As Object = New NlsUtility
            SmSession = SessionUtility.SmSession
            Dim oCI As New LC
            Dim strCheckResult As String = oCI.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            ' Only the exact token passes; any other result, including Nothing, throws.
            If Not strCheckResult = "iTiSoK" Then
                ' Throwing here skips all label assignments below, so the labels keep whatever
                ' text the markup gives them.
                Throw New Exception(NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "LBLLICENSE", "It is faild to get license.") & " : " & strCheckResult)
            End If

            ' Each call takes a resource group, a key and default text for when no translation is
            ' found.
            lblPageSubject.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")
            ' Reuses the subject key, with a fixed prefix and ">" as a breadcrumb trail.
            lblPageNav.Text = "Smart Project>" & NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.PAGESUBJECT", "Project Search")
            lblProjectNo.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTNO", "Project No")
            lblProjectName.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTNAME", "Project Name")
            lblPM.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTPM", "Project PM")
            lblPL.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLPROJECTPL", "Project PL")
            lblSearch.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLSEARCH", "Project Search")
            lblSearchResult.Text = NLSUtil.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEPROJECTSEARCH.LBLSEARCHRESULT", "Project Search Result")
        Catch ex As Exception
            ' Catches failures from the session lookup, the check and the translations alike, and
            ' shows them on this page.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub
#End Region
End Class
#End Region

Imports System.Web.UI
Public Class UserProjectTop
    Inherits Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblPageSubject As Global.System.Web.UI.WebControls.Label

    Protected WithEvents lblPageNav As Global.System.Web.UI.WebControls.Label

    Protected WithEvents lblProject As Global.System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' No-cache headers make the browser reload the header text on every visit.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")
        Dim strUID, strNB As String
        strUID = Request.QueryString("uid")
        strNB = Request.QueryString("nb")

        Dim objNls As New SmarTeam.Std.Foundation.NlsUtility

        ' Subject and navigation label start with the same translated text, and the navigation
        ' label is then extended by the breadcrumb steps below.
        lblPageSubject.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPROJECTTOP.PAGESUBJECT", "User Project")
        lblPageNav.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPROJECTTOP.PAGESUBJECT", "User Project")
        ' The nb value is HTML-encoded before it goes into the label; nb = "Home" gives "Home>User
        ' Project".
        If strNB <> "" Then
            lblPageNav.Text = Server.HtmlEncode(strNB) + ">" + lblPageNav.Text
        End If
        ' Prefixes are added in order, so an empty uid with nb = "Home" gives "Smart
        ' Project>Home>User Project".
        If strUID = "" Then
            lblPageNav.Text = "Smart Project>" + lblPageNav.Text
        End If

        lblProject.Text = SmarTeam.Std.Foundation.NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPROJECTTOP.LBLPROJECTNO", "Project")

    End Sub

End Class

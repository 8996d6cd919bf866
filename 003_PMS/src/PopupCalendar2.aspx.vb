#Region "| Imports |"
Imports SmarTeam.Std.Interop
#End Region

Public Class PopupCalendar2
    Inherits System.Web.UI.Page

#Region " | Web Form Designer Generated Code | "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private curDate As String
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
            curDate = Request.QueryString.Get("curDate")

            ' A missing or unreadable curDate leaves the calendar at its default.
            If IsDate(curDate) Then
                Calendar1.SelectedDate = Date.Parse(curDate)
                Calendar1.VisibleDate = Date.Parse(curDate)
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        Dim strSelectedDate As String
        Try
            ' Option Strict Off turns the date into text in the server's current culture. So the
            ' format passed on can differ from PopupCalendar's fixed year-month-day.
            strSelectedDate = Calendar1.SelectedDate
            ' The key "SmScript" allows only one such block per response.
            RegisterStartupScript("SmScript", "<script language='javascript'>fnSetDate('" + strSelectedDate + "');</script>")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class

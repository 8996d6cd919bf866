#Region "| Imports |"
Imports SmarTeam.Std.Interop
#End Region

Public Class PopupCalendar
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

            ' Only a value IsDate accepts is parsed. A missing or unreadable curDate leaves the
            ' calendar at its default, so Date.Parse is never reached with it.
            If IsDate(curDate) Then
                Calendar1.SelectedDate = Date.Parse(curDate)
                ' Setting VisibleDate as well opens the calendar on the month of the passed date,
                ' not only marks it.
                Calendar1.VisibleDate = Date.Parse(curDate)
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        Dim strSelectedDate As String
        Try
            ' Builds year-month-day with month and day padded to two digits, e.g. month 3 becomes
            ' "03" and 12 stays "12".
            strSelectedDate = Calendar1.SelectedDate.Year & "-" & Microsoft.VisualBasic.Right("0" & Calendar1.SelectedDate.Month, 2) & "-" & Microsoft.VisualBasic.Right("0" & Calendar1.SelectedDate.Day, 2)
            ' The key "SmScript" allows only one such block per response.
            RegisterStartupScript("SmScript", "<script language='javascript'>fnSetDate('" + strSelectedDate + "');</script>")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class

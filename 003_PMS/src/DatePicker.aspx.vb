''' <summary>
''' Pop-up calendar page; choosing a day posts back and hands the date to the browser-side script.
''' </summary>
Public Class DatePicker
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        ' The date goes out as a four-digit year, two-digit month and two-digit day joined by
        ' hyphens, so fnSetDate always gets the same shape. Only one script per key is registered
        ' for a request.
        Me.RegisterStartupScript("SmScript", "<script language='javascript'>fnSetDate('" & Calendar1.SelectedDate.ToString("yyyy-MM-dd") & "');</script>")
    End Sub
End Class

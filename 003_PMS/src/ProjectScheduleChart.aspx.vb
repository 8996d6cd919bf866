Public Class ProjectScheduleChart
    Inherits System.Web.UI.Page
    Protected cid As Short
    Protected oid As Integer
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
        Dim coid As String
        coid = Request.QueryString("coid").Trim()
        If coid = "" Then
            Exit Sub
        End If
        cid = coid.Split(",")(0)
        oid = coid.Split(",")(1)
    End Sub

End Class

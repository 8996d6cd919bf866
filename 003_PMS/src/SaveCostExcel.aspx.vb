Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System

Public Class SaveCostExcel
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents rptOutput As System.Web.UI.WebControls.Repeater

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
        ' With nothing stored under dtOutput, the repeater renders no rows and an empty file still
        ' downloads.
        rptOutput.DataSource = Session("dtOutput")
        rptOutput.DataBind()

        Dim strFileName As String = "Cost.xls"
        Response.ContentType = "application/vnd.ms-excel"
        Response.CacheControl = "public"
        Response.AddHeader("Content-Disposition", "attachment;filename=" & strFileName)
        ' Headers are sent here, so they must be set first; the bound rows are written afterwards
        ' when the page renders.
        Response.Flush()
    End Sub

End Class

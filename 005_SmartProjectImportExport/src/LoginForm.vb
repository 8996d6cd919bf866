''' <summary>
''' Modal login dialog shown by ImportExport_Load: OK returns DialogResult.OK with the login in tbID and
''' the password in tbPassword. It only hides when closed, so it can be shown again after a failed
''' login.
''' </summary>
Public Class LoginForm

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

End Class

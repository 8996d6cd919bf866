Partial Class ImportExport
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Console As System.Windows.Forms.ListBox
    Friend WithEvents ExcelImport As System.Windows.Forms.Button
    Friend WithEvents ExcelExport As System.Windows.Forms.Button
    Friend WithEvents ProjectImport As System.Windows.Forms.Button
    Friend WithEvents ProjectExport As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ProjectImport = New System.Windows.Forms.Button
        Me.ExcelImport = New System.Windows.Forms.Button
        Me.ExcelExport = New System.Windows.Forms.Button
        Me.ProjectExport = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Console = New System.Windows.Forms.ListBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProjectImport
        '
        Me.ProjectImport.Location = New System.Drawing.Point(16, 24)
        Me.ProjectImport.Name = "ProjectImport"
        Me.ProjectImport.Size = New System.Drawing.Size(184, 24)
        Me.ProjectImport.TabIndex = 0
        Me.ProjectImport.Text = "Import"
        '
        'ExcelImport
        '
        Me.ExcelImport.Location = New System.Drawing.Point(16, 24)
        Me.ExcelImport.Name = "ExcelImport"
        Me.ExcelImport.Size = New System.Drawing.Size(184, 24)
        Me.ExcelImport.TabIndex = 2
        Me.ExcelImport.Text = "Import"
        '
        'ExcelExport
        '
        Me.ExcelExport.Location = New System.Drawing.Point(16, 56)
        Me.ExcelExport.Name = "ExcelExport"
        Me.ExcelExport.Size = New System.Drawing.Size(184, 23)
        Me.ExcelExport.TabIndex = 3
        Me.ExcelExport.Text = "Export"
        '
        'ProjectExport
        '
        Me.ProjectExport.Location = New System.Drawing.Point(16, 56)
        Me.ProjectExport.Name = "ProjectExport"
        Me.ProjectExport.Size = New System.Drawing.Size(184, 23)
        Me.ProjectExport.TabIndex = 4
        Me.ProjectExport.Text = "Export"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ExcelExport)
        Me.GroupBox1.Controls.Add(Me.ExcelImport)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(216, 88)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Excel"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ProjectExport)
        Me.GroupBox2.Controls.Add(Me.ProjectImport)
        Me.GroupBox2.Location = New System.Drawing.Point(264, 16)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(216, 88)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Project"
        '
        'Console
        '
        Me.Console.Location = New System.Drawing.Point(16, 112)
        Me.Console.Name = "Console"
        Me.Console.Size = New System.Drawing.Size(472, 368)
        Me.Console.TabIndex = 7
        '
        'ImportExport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(504, 501)
        Me.Controls.Add(Me.Console)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "ImportExport"
        Me.Text = "Import/Export"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class

' Stand-in for SmarTeam's GUI services (SmGUISrv): a view of the projects (objects of the class
' "Projects" and its subclasses) shown as a plain WinForms dialog in which the user picks one.
Imports System.Windows.Forms
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Interop.SmarTeam.SmGUISrv

    Public Enum ViewTypeEnum
        smViewTypeProject = 1
    End Enum

    Public Enum ModalResultEnum
        smResultOk = 1
        smResultCancel = 2
    End Enum

    Partial Public Class SmCommonGUI
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public ReadOnly Property Views As SmViews
            Get
                Return New SmViews(Session)
            End Get
        End Property
    End Class

    Partial Public Class SmViews
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        ''' <summary>
        ''' The viewType argument is ignored: every view made here lists projects, whatever type is
        ''' asked for, where the library builds a view of the type that is named.
        ''' </summary>
        Public Function NewViewByType(ByVal viewType As ViewTypeEnum) As ISmView
            Return New ISmView(Session)
        End Function
    End Class

    Partial Public Class ISmView
        Public Property ViewTitle As String = ""
        Public ReadOnly Property SmViewWindow As SmViewWindow
        Public ReadOnly Property Selected As New SmSelection

        Friend Sub New(ByVal session As ISmSession)
            SmViewWindow = New SmViewWindow(session, Me)
        End Sub
    End Class

    Partial Public Class SmSelection
        Public ReadOnly Property Objects As New ISmObjects
    End Class

    Partial Public Class SmViewWindow
        Private ReadOnly Session As ISmSession
        Private ReadOnly View As ISmView
        Public Property ModalResult As ModalResultEnum = ModalResultEnum.smResultCancel

        Friend Sub New(ByVal session As ISmSession, ByVal view As ISmView)
            Me.Session = session
            Me.View = view
        End Sub

        ''' <summary>Lists the projects; the one picked (OK or double click) becomes Selected.Objects(0).</summary>
        Public Sub ShowModal()
            Dim projects = Session.MetaInfo.SmClassByName("Projects")
            Dim rows = Session.Db.Query("select * from " & projects.TableName & " where class_id = any (@p0) order by object_id", Session.MetaInfo.Family(projects.ClassId).ToArray())
            Dim textCols = (From c In Session.Db.Columns(projects.TableName) Where c.Value = "character varying" OrElse c.Value = "text" Select c.Key).ToList()
            Using form As New Form With {.Text = View.ViewTitle, .Width = 500, .Height = 400, .StartPosition = FormStartPosition.CenterScreen}
                Dim list As New ListBox With {.Dock = DockStyle.Fill}
                For i As Integer = 0 To rows.RecordCount - 1
                    Dim r = i
                    list.Items.Add(String.Join(" | ", textCols.Select(Function(c) rows.ValueAsString(c, r))))
                Next
                Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                AddHandler list.DoubleClick, Sub() form.DialogResult = DialogResult.OK
                form.Controls.Add(list)
                form.Controls.Add(ok)
                form.AcceptButton = ok
                If form.ShowDialog() = DialogResult.OK AndAlso list.SelectedIndex >= 0 Then
                    View.Selected.Objects.List.Clear()
                    View.Selected.Objects.Add(Session.ObjectStore.RetrieveObject(CInt(rows.Value("CLASS_ID", list.SelectedIndex)), CInt(rows.Value("OBJECT_ID", list.SelectedIndex))))
                    ModalResult = ModalResultEnum.smResultOk
                Else
                    ModalResult = ModalResultEnum.smResultCancel
                End If
            End Using
        End Sub
    End Class

End Namespace

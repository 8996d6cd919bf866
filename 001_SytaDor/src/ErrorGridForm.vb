' Lists validation errors from an InfoPath XML document in a ListView and shows the detail of the
' selected one. Assigning Errors rebuilds the rows through RefreshGrid, one per error in
' collection order, so a row's index is also its error's index. Selecting a row uses that index to
' fill the detail box, and the button closes the form.
Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Public Class ErrorGridForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private _Errors As ErrorsCollection
    Public Property Errors() As ErrorsCollection
        Get
            Return _Errors
        End Get
        Set(ByVal value As ErrorsCollection)
            _Errors = value
            ' Each assignment rebuilds the grid, and assigning Nothing leaves it empty.
            RefreshGrid()
        End Set
    End Property

    Public Sub RefreshGrid()
        Dim i As Integer
        ListViewErrors.Items.Clear()

        If Not Errors Is Nothing Then
            For i = 0 To Errors.Count - 1
                Dim item As ListViewItem
                item = Me.ListViewErrors.Items.Add(Errors(i).ShortErrorMessage)

                item.SubItems.Add(SytaDor.Utils.GetZENMEZONodePath(Errors(i).Node, Nothing))

                ' The third column is the node's own text when the node is the TDM_DESCRIPTION
                ' element, otherwise its parent's TDM_DESCRIPTION attribute, and stays absent when
                ' neither exists.
                If Errors(i).Node.nodeName = "TDM_DESCRIPTION" Then
                    item.SubItems.Add(Errors(i).Node.text)
                ElseIf Not Errors(i).Node.parentNode Is Nothing Then
                    If Not Errors(i).Node.parentNode.attributes Is Nothing Then
                        Dim node As IXMLDOMNode
                        node = Errors(i).Node.parentNode.attributes.getNamedItem("TDM_DESCRIPTION")
                        If Not node Is Nothing Then
                            item.SubItems.Add(node.text)
                        End If
                    End If
                End If

            Next
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub ListViewErrors_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewErrors.SelectedIndexChanged
        ' Cleared first so that deselecting leaves the detail box blank.
        RichTextBoxDetailedError.Text = ""
        If Me.ListViewErrors.SelectedItems.Count > 0 Then
            If Me.ListViewErrors.SelectedItems(0).Index < Errors.Count Then
                RichTextBoxDetailedError.Text = Errors(Me.ListViewErrors.SelectedItems(0).Index).DetailedErrorMessage
            End If
        End If
    End Sub
End Class

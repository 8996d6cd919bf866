Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Imports SytaDor

' Plays InfoPath's part for the SytaDor form code, as a form template's own code would call it: opens
' a requirements form document with its ZENMEZO_LookupTables data object, raises the form events and
' prints what came back. A save with errors opens ErrorGridForm, which it reads and closes as the user
' would, so it runs under Xvfb. Used by the example (Program.vb) and by the tests.
Public Class FormHost
    Public ReadOnly Doc As Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument
    Public ReadOnly Root As XmlElement
    Public ReadOnly Ns As XmlNamespaceManager
    ' The rows of the error reports the user read ("Error | Path | ..."), and the detail of the last row.
    Public ReadOnly DialogRows As New List(Of String)
    Public DialogDetail As String

    ' Opens the form as InfoPath does: startup, then load.
    Public Sub New(ByVal form As String, ByVal lookupTables As String)
        Doc = New Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument(form)
        Doc.DataObjects.Add("ZENMEZO_LookupTables", lookupTables)
        Root = CType(CType(Doc.DOM, DOMNode).XmlNode, XmlDocument).DocumentElement
        Ns = New XmlNamespaceManager(Root.OwnerDocument.NameTable)
        Ns.AddNamespace("ns1", Root.NamespaceURI)
        FormsEvents.OnStartup(New Microsoft.Office.Interop.InfoPath.SemiTrust.Application(), Doc)
        FormsEvents.OnLoad(New DocReturnEvent(Doc), True, True)
    End Sub

    ' A new requirement named name, its other attributes empty.
    Public Function Requirement(ByVal name As String) As XmlElement
        Dim node As XmlElement = Root.OwnerDocument.CreateElement("ns1", "Requirement", Root.NamespaceURI)
        For Each attr As String In New String() {"TDMX_NAME", "TDM_DESCRIPTION", "OBJECT_ID", "STATE", "PRIORITY", "CHAPTERID", "COLLAPSE", "NEED_SYNC"}
            node.SetAttribute(attr, "")
        Next
        node.SetAttribute("TDMX_NAME", name)
        Return node
    End Function

    Private Function Dom(ByVal node As XmlNode) As IXMLDOMNode
        Return DOMNode.Wrap(node)
    End Function

    ' A step given no requirement (the form has none of the kind it needs) says so and does nothing.
    Private Function Missing(ByVal node As XmlNode) As Boolean
        If node Is Nothing Then Console.WriteLine("  skipped: the form has no such requirement")
        Return node Is Nothing
    End Function

    ' InfoPath asks the form before an element is inserted or deleted; the form may refuse.
    Private Function BeforeChange(ByVal op As String, ByVal source As XmlNode, ByVal parent As XmlNode) As DataDOMEvent
        Dim e As New DataDOMEvent(Doc, op, Dom(Root), Dom(source), Dom(parent))
        FormsEvents.OnBeforeChange_CheckOperationValidity(e)
        If Not e.ReturnStatus Then Console.WriteLine("  refused: " & e.ReturnMessage)
        Return e
    End Function

    ' After a change the event bubbles from the changed node's element up to the module: each is a Site.
    Private Sub AfterChange(ByVal op As String, ByVal source As XmlNode, ByVal parent As XmlNode)
        Dim site As XmlNode = parent
        If TypeOf parent Is XmlAttribute Then site = CType(parent, XmlAttribute).OwnerElement
        Do While TypeOf site Is XmlElement
            Dim e As New DataDOMEvent(Doc, op, Dom(site), Dom(source), Dom(parent))
            FormsEvents.OnAfterChange_UpdateChapterId(e)
            FormsEvents.OnAfterChange_UpdateDefaultLookupTableValues(e)
            FormsEvents.OnAfterChange_UpdateNeedSync(e)
            site = site.ParentNode
        Loop
    End Sub

    ' Inserts node before parent's first requirement (at the end when it has none).
    Public Function Insert(ByVal parent As XmlNode, ByVal node As XmlNode) As DataDOMEvent
        If Missing(parent) Then Return Nothing
        parent.InsertBefore(node, parent.SelectSingleNode("ns1:Requirement", Ns))
        Dim e As DataDOMEvent = BeforeChange(FormsEvents.opInsertCt, node, parent)
        If e.ReturnStatus Then
            AfterChange(FormsEvents.opInsertCt, node, parent)
        Else
            parent.RemoveChild(node)
        End If
        Return e
    End Function

    Public Function Delete(ByVal node As XmlNode) As DataDOMEvent
        If Missing(node) Then Return Nothing
        Dim parent As XmlNode = node.ParentNode
        Dim e As DataDOMEvent = BeforeChange(FormsEvents.opDeleteCt, node, parent)
        If e.ReturnStatus Then
            parent.RemoveChild(node)
            AfterChange(FormsEvents.opDeleteCt, node, parent)
        End If
        Return e
    End Function

    ' An attribute edit changes the attribute's text node.
    Public Sub Change(ByVal element As XmlElement, ByVal name As String, ByVal value As String)
        If Missing(element) Then Exit Sub
        Dim attr As XmlAttribute = element.GetAttributeNode(name)
        attr.Value = value
        AfterChange(FormsEvents.opUpdateCt, attr.FirstChild, attr)
    End Sub

    ' OnValidate is bound to each form element; InfoPath drops the old errors and validates again.
    Public Sub Validate()
        Doc.Errors.Clear()
        For Each element As XmlNode In Root.SelectNodes("descendant-or-self::ns1:*", Ns)
            Dim e As New DataDOMEvent(Doc, FormsEvents.opUpdateCt, Dom(element), Dom(element), Dom(element.ParentNode))
            FormsEvents.ValidateNameAttribute(e)
            FormsEvents.ValidateDescriptionAttribute(e)
            FormsEvents.ValidateNodeOnAsciiCharset(e)
        Next
        Console.WriteLine("  form errors: " & Doc.Errors.Count)
        For i As Integer = 0 To Doc.Errors.Count - 1
            Console.WriteLine("    " & Doc.Errors(i).ShortErrorMessage & " at " & Utils.GetZENMEZONodePath(Doc.Errors(i).Node, Nothing))
        Next
    End Sub

    ' A save (or Save As) to fileName; answer is the user's when a form with errors asks to go to a file.
    Public Function Save(ByVal saveAs As Boolean, ByVal fileName As String, ByVal answer As XdConfirmChoice) As SaveEvent
        Dim before As String = File.ReadAllText(Doc.URI)
        If File.Exists(fileName) And saveAs Then File.Delete(fileName)
        Dim timer As New Timer()
        timer.Interval = 300
        AddHandler timer.Tick, AddressOf ReadErrorDialog
        If Doc.Errors.Count > 0 Then timer.Start()
        Doc.UI.ConfirmAnswer = answer
        Dim e As New SaveEvent(Doc, saveAs, fileName)
        FormsEvents.OnSaveRequest(e)
        timer.Dispose()
        Console.WriteLine("  IsCancelled=" & e.IsCancelled & " ReturnStatus=" & e.ReturnStatus)
        If saveAs Then
            Console.WriteLine("  saved as " & fileName & ": " & File.Exists(fileName))
        Else
            Console.WriteLine("  form file rewritten: " & (File.ReadAllText(Doc.URI) <> before))
        End If
        Return e
    End Function

    ' The user's part: read the error report, select its last row and close it.
    Private Sub ReadErrorDialog(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In System.Windows.Forms.Application.OpenForms
            If TypeOf f Is ErrorGridForm Then
                CType(sender, Timer).Stop()
                Console.WriteLine("  dialog """ & f.Text & """ (Error | Path | Description):")
                Dim grid As ListView = CType(f.Controls.Find("ListViewErrors", True)(0), ListView)
                For Each item As ListViewItem In grid.Items
                    Dim cells As New List(Of String)
                    For Each cell As ListViewItem.ListViewSubItem In item.SubItems
                        cells.Add(cell.Text)
                    Next
                    DialogRows.Add(String.Join(" | ", cells))
                    Console.WriteLine("    " & DialogRows.Last())
                Next
                grid.Items(grid.Items.Count - 1).Selected = True
                DialogDetail = f.Controls.Find("RichTextBoxDetailedError", True)(0).Text
                Console.WriteLine("    detail of the last row: " & DialogDetail)
                f.Close()
                Exit For
            End If
        Next
    End Sub
End Class

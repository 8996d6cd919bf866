Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Imports SytaDor

' Plays InfoPath's part for the SytaDor form code, as a form template's own code would call it: opens
' a requirements form document with its ZENMEZO_LookupTables data object, raises the form events and
' prints what came back. Run it under Xvfb: a save with errors opens ErrorGridForm, which this
' program reads and closes as the user would.
' Usage: SytaDorExample.exe [requirements.xml [lookuptables.xml]]
Module Program
    Private Doc As Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument
    Private Root As XmlElement
    Private Ns As XmlNamespaceManager
    Private Shown As Integer = 0, Asked As Integer = 0

    Sub Main(ByVal args As String())
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim work As String = Path.Combine(Path.GetTempPath(), "SytaDorExample")
        If Directory.Exists(work) Then Directory.Delete(work, True)
        Directory.CreateDirectory(work)
        If Environment.GetEnvironmentVariable("ZENMEZO_XML_FOLDER") Is Nothing Then
            Environment.SetEnvironmentVariable("ZENMEZO_XML_FOLDER", Path.Combine(work, "ZENMEZO_XML"))
        End If
        Dim docPath As String = Path.Combine(work, "requirements.xml")
        File.Copy(If(args.Length > 0, args(0), Path.Combine(here, "requirements.xml")), docPath, True)
        Doc = New Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument(docPath)
        Doc.DataObjects.Add("ZENMEZO_LookupTables", If(args.Length > 1, args(1), Path.Combine(here, "lookuptables.xml")))
        Root = CType(CType(Doc.DOM, DOMNode).XmlNode, XmlDocument).DocumentElement
        Ns = New XmlNamespaceManager(Root.OwnerDocument.NameTable)
        Ns.AddNamespace("ns1", Root.NamespaceURI)
        Console.WriteLine("Form document: " & docPath)
        Console.WriteLine("Back end folder: " & ZenmezoXml.Application.Folder)

        Title("Load: lock objects, load lookup tables, number chapters")
        FormsEvents.OnStartup(New Microsoft.Office.Interop.InfoPath.SemiTrust.Application(), Doc)
        FormsEvents.OnLoad(New DocReturnEvent(Doc), True, True)
        Report(True)

        Title("Insert a requirement (empty attributes) at the top of 'Opening'")
        Dim added As XmlElement = Root.OwnerDocument.CreateElement("ns1", "Requirement", Root.NamespaceURI)
        For Each name As String In New String() {"TDMX_NAME", "TDM_DESCRIPTION", "OBJECT_ID", "STATE", "PRIORITY", "CHAPTERID", "COLLAPSE", "NEED_SYNC"}
            added.SetAttribute(name, "")
        Next
        Insert(Req("Opening"), added)
        Report(True)
        Title("Insert under 'Closing' (Checked In)")
        Insert(Req("Closing"), added.CloneNode(True))
        Title("Delete 'Open on badge' (Released)")
        Delete(Req("Open on badge"))
        Title("Delete 'Opening' (registered in the back end)")
        Delete(Req("Opening"))
        Title("Delete 'Open on button' (New, not registered)")
        Delete(Req("Open on button"))
        Report(True)

        Title("Attribute changes: module name, COLLAPSE of 'Closing', description of 'Opening', name of 'Alarm' (no NEED_SYNC)")
        Change(Root, "TDMX_NAME", "Door controller 2")
        Change(Req("Closing"), "COLLAPSE", "true")
        Change(Req("Opening"), "TDM_DESCRIPTION", "The door opens on request")
        Change(Req("Alarm"), "TDMX_NAME", "Alarm – siren")
        Report(True)

        Title("Validate, then save with errors: the user answers No")
        Validate()
        Save(False, docPath, XdConfirmChoice.xdNo)
        Title("Save with errors: the user answers Yes (file save)")
        Save(False, docPath, XdConfirmChoice.xdYes)
        Title("Save As")
        Save(True, Path.Combine(work, "requirements-copy.xml"), XdConfirmChoice.xdNo)

        Title("Fill the empty fields, mend the non-ASCII name, validate")
        Change(added, "TDMX_NAME", "Open on remote")
        Change(added, "TDM_DESCRIPTION", "The remote control opens the door")
        Change(Req("Alarm – siren"), "TDMX_NAME", "Alarm siren")
        Change(Req("Alarm siren"), "TDM_DESCRIPTION", "A forced door sounds the siren")
        Validate()
        Report(True)
        Title("Save without errors")
        Save(False, docPath, XdConfirmChoice.xdNo)

        Title("Shutdown: unlock objects")
        FormsEvents.OnShutdown(Doc.URI, True)
        Report(False)
    End Sub

    Private Function Req(ByVal name As String) As XmlElement
        Return CType(Root.SelectSingleNode("//ns1:Requirement[@TDMX_NAME='" & name & "']", Ns), XmlElement)
    End Function

    Private Function Dom(ByVal node As XmlNode) As IXMLDOMNode
        Return DOMNode.Wrap(node)
    End Function

    ' InfoPath asks the form before an element is inserted or deleted; the form may refuse.
    Private Function BeforeChange(ByVal op As String, ByVal source As XmlNode, ByVal parent As XmlNode) As Boolean
        Dim e As New DataDOMEvent(Doc, op, Dom(Root), Dom(source), Dom(parent))
        FormsEvents.OnBeforeChange_CheckOperationValidity(e)
        If Not e.ReturnStatus Then Console.WriteLine("  refused: " & e.ReturnMessage)
        Return e.ReturnStatus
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

    Private Sub Insert(ByVal parent As XmlNode, ByVal node As XmlNode)
        parent.InsertBefore(node, parent.SelectSingleNode("ns1:Requirement", Ns))
        If BeforeChange(FormsEvents.opInsertCt, node, parent) Then
            AfterChange(FormsEvents.opInsertCt, node, parent)
        Else
            parent.RemoveChild(node)
        End If
    End Sub

    Private Sub Delete(ByVal node As XmlNode)
        Dim parent As XmlNode = node.ParentNode
        If BeforeChange(FormsEvents.opDeleteCt, node, parent) Then
            parent.RemoveChild(node)
            AfterChange(FormsEvents.opDeleteCt, node, parent)
        End If
    End Sub

    ' An attribute edit changes the attribute's text node.
    Private Sub Change(ByVal element As XmlElement, ByVal name As String, ByVal value As String)
        Dim attr As XmlAttribute = element.GetAttributeNode(name)
        attr.Value = value
        AfterChange(FormsEvents.opUpdateCt, attr.FirstChild, attr)
    End Sub

    ' OnValidate is bound to each form element; InfoPath drops the old errors and validates again.
    Private Sub Validate()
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

    Private Sub Save(ByVal saveAs As Boolean, ByVal fileName As String, ByVal answer As XdConfirmChoice)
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
        Report(False)
    End Sub

    ' The user's part: read the error report and close it.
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
                    Console.WriteLine("    " & String.Join(" | ", cells))
                Next
                grid.Items(grid.Items.Count - 1).Selected = True
                Console.WriteLine("    detail of the last row: " & f.Controls.Find("RichTextBoxDetailedError", True)(0).Text)
                f.Close()
                Exit For
            End If
        Next
    End Sub

    Private Sub Title(ByVal text As String)
        Console.WriteLine()
        Console.WriteLine("== " & text)
    End Sub

    ' Prints the new alerts and questions, what the back end holds, and the form's tree.
    Private Sub Report(ByVal tree As Boolean)
        For Each alert As String In Doc.UI.Alerts.Skip(Shown)
            Console.WriteLine("  alert: " & alert.Split(New String() {"  at ", vbLf}, StringSplitOptions.None)(0))
        Next
        Shown = Doc.UI.Alerts.Count
        For Each question As String In Doc.UI.Confirms.Skip(Asked)
            Console.WriteLine("  confirm: " & question.Replace(vbCrLf, " "))
        Next
        Asked = Doc.UI.Confirms.Count
        Dim folder As String = ZenmezoXml.Application.Folder
        Dim locks As New List(Of String)
        For Each lockFile As String In Directory.GetFiles(Directory.CreateDirectory(Path.Combine(folder, "locks")).FullName)
            If File.ReadAllText(lockFile) = Doc.URI Then locks.Add(Path.GetFileNameWithoutExtension(lockFile))
        Next
        locks.Sort()
        Console.WriteLine("  back end locks: " & String.Join(", ", locks))
        Dim imported As String = Path.Combine(folder, "imported", Path.GetFileName(Doc.URI))
        If File.Exists(imported) Then Console.WriteLine("  back end imported: " & imported)
        If Not tree Then Exit Sub
        For Each element As XmlElement In Root.SelectNodes("descendant-or-self::ns1:*", Ns)
            Dim text As String = "  " & Space(2 * element.SelectNodes("ancestor::ns1:*", Ns).Count) & element.LocalName
            For Each attr As XmlAttribute In element.Attributes
                If attr.Prefix <> "xmlns" And attr.Name <> "xmlns" Then text &= " " & attr.Name & "=""" & attr.Value & """"
            Next
            Console.WriteLine(text)
        Next
    End Sub
End Module

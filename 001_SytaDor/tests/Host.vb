Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Office.Interop.InfoPath.SemiTrust

' Plays InfoPath's part as the example does: a form document in a folder of its own (with the back
' end's folder beside it), the form events raised as a form's code forwards them to FormsEvents.
Friend Class Host
    Public Const Form As String =
        "<ns1:Requirements_Module xmlns:ns1='urn:t' xmlns:xhtml='http://www.w3.org/1999/xhtml' TDMX_NAME='M' TDM_DESCRIPTION='d' OBJECT_ID='1' STATE='Checked Out' CHAPTERID='' COLLAPSE='' NEED_SYNC=''>" &
        "<ns1:Requirement TDMX_NAME='A' TDM_DESCRIPTION='d' OBJECT_ID='2' STATE='Checked Out' CHAPTERID='' COLLAPSE='' NEED_SYNC=''>" &
        "<ns1:Requirement TDMX_NAME='A1' TDM_DESCRIPTION='d' OBJECT_ID='' STATE='New' COLLAPSE='' NEED_SYNC=''><xhtml:p>text <xhtml:b>bold</xhtml:b></xhtml:p></ns1:Requirement>" &
        "</ns1:Requirement>" &
        "<ns1:Requirement TDMX_NAME='B' TDM_DESCRIPTION='d' OBJECT_ID='3' STATE='Released' CHAPTERID='' COLLAPSE='' NEED_SYNC='BOTH'/>" &
        "<ns1:Requirement TDMX_NAME='C' TDM_DESCRIPTION='d' OBJECT_ID='' STATE='Obsolete' COLLAPSE=''/>" &
        "</ns1:Requirements_Module>"
    Private Const Lookup As String =
        "<st:MetaData xmlns:st='http://ds.com/CSEXML'><st:LookupTable FormName='STATE' DefaultValue='New'/>" &
        "<st:LookupTable FormName='PRIORITY' DefaultValue='Medium'/><st:LookupTable FormName='TDMX_NAME' DefaultValue='Unnamed'/></st:MetaData>"

    Public ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "SytaDor.Tests", Guid.NewGuid().ToString())).FullName
    Public ReadOnly Doc As Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument
    Public ReadOnly Root As XmlElement
    Public ReadOnly DialogRows As New List(Of String)
    Public DialogDetail As String

    Public Sub New(Optional ByVal xml As String = Form)
        Environment.SetEnvironmentVariable("ZENMEZO_XML_FOLDER", Path.Combine(Dir, "backend"))
        File.WriteAllText(Path.Combine(Dir, "form.xml"), xml)
        File.WriteAllText(Path.Combine(Dir, "lookup.xml"), Lookup)
        Doc = New Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument(Path.Combine(Dir, "form.xml"))
        Doc.DataObjects.Add("ZENMEZO_LookupTables", Path.Combine(Dir, "lookup.xml"))
        Root = CType(CType(Doc.DOM, DOMNode).XmlNode, XmlDocument).DocumentElement
        FormsEvents.OnLoad(New DocReturnEvent(Doc), True, True)
    End Sub

    Public Function BackEnd(ByVal name As String) As String
        Return Path.Combine(Dir, "backend", name)
    End Function

    Public Function Req(ByVal name As String) As XmlElement
        If Root.GetAttribute("TDMX_NAME") = name Then Return Root
        For Each el As XmlElement In Root.GetElementsByTagName("ns1:Requirement")
            If el.GetAttribute("TDMX_NAME") = name Then Return el
        Next
        Return Nothing
    End Function

    Public Function Attr(ByVal name As String, ByVal attribute As String) As String
        Return Req(name).GetAttribute(attribute)
    End Function

    Private Function BeforeChange(ByVal op As String, ByVal source As XmlNode, ByVal parent As XmlNode) As DataDOMEvent
        Dim e As New DataDOMEvent(Doc, op, DOMNode.Wrap(Root), DOMNode.Wrap(source), DOMNode.Wrap(parent))
        FormsEvents.OnBeforeChange_CheckOperationValidity(e)
        Return e
    End Function

    ' The after-change event bubbles from the changed node's element up to the module.
    Private Sub AfterChange(ByVal op As String, ByVal source As XmlNode, ByVal parent As XmlNode)
        Dim site As XmlNode = If(TypeOf parent Is XmlAttribute, CType(parent, XmlAttribute).OwnerElement, parent)
        Do While TypeOf site Is XmlElement
            Dim e As New DataDOMEvent(Doc, op, DOMNode.Wrap(site), DOMNode.Wrap(source), DOMNode.Wrap(parent))
            FormsEvents.OnAfterChange_UpdateChapterId(e)
            FormsEvents.OnAfterChange_UpdateDefaultLookupTableValues(e)
            FormsEvents.OnAfterChange_UpdateNeedSync(e)
            site = site.ParentNode
        Loop
    End Sub

    ' Inserts a requirement named name (its other attributes empty) as the first child of parent.
    Public Function Insert(ByVal parent As XmlElement, ByVal name As String) As DataDOMEvent
        Dim node As XmlElement = Root.OwnerDocument.CreateElement("ns1", "Requirement", Root.NamespaceURI)
        For Each a As String In New String() {"TDMX_NAME", "OBJECT_ID", "STATE", "PRIORITY", "CHAPTERID", "NEED_SYNC"}
            node.SetAttribute(a, "")
        Next
        node.SetAttribute("TDMX_NAME", name)
        Return InsertNode(parent, node, parent.FirstChild)
    End Function

    Public Function InsertNode(ByVal parent As XmlNode, ByVal node As XmlNode, ByVal before As XmlNode) As DataDOMEvent
        parent.InsertBefore(node, before)
        Dim e As DataDOMEvent = BeforeChange("Insert", node, parent)
        If e.ReturnStatus Then AfterChange("Insert", node, parent) Else parent.RemoveChild(node)
        Return e
    End Function

    Public Function Delete(ByVal node As XmlNode) As DataDOMEvent
        Dim parent As XmlNode = node.ParentNode
        Dim e As DataDOMEvent = BeforeChange("Delete", node, parent)
        If e.ReturnStatus Then
            parent.RemoveChild(node)
            AfterChange("Delete", node, parent)
        End If
        Return e
    End Function

    Public Sub Change(ByVal name As String, ByVal attribute As String, ByVal value As String)
        Dim a As XmlAttribute = Req(name).GetAttributeNode(attribute)
        a.Value = value
        AfterChange("Update", a.FirstChild, a)
    End Sub

    ' OnValidate of each form element, after InfoPath drops the old errors.
    Public Sub Validate()
        Doc.Errors.Clear()
        For Each element As XmlElement In Root.SelectNodes("descendant-or-self::*[@TDMX_NAME]")
            Dim e As New DataDOMEvent(Doc, "Update", DOMNode.Wrap(element), DOMNode.Wrap(element), DOMNode.Wrap(element.ParentNode))
            FormsEvents.ValidateNameAttribute(e)
            FormsEvents.ValidateDescriptionAttribute(e)
            FormsEvents.ValidateNodeOnAsciiCharset(e)
        Next
    End Sub

    ' A save; when the form has errors, the user reads the error report, selects its first row,
    ' closes it and gives the answer.
    Public Function Save(ByVal saveAs As Boolean, ByVal answer As XdConfirmChoice) As SaveEvent
        Dim timer As New Timer()
        timer.Interval = 200
        AddHandler timer.Tick, AddressOf ReadErrorDialog
        If Doc.Errors.Count > 0 Then timer.Start()
        Doc.UI.ConfirmAnswer = answer
        Dim e As New SaveEvent(Doc, saveAs, Path.Combine(Dir, "saved.xml"))
        FormsEvents.OnSaveRequest(e)
        timer.Dispose()
        Return e
    End Function

    Private Sub ReadErrorDialog(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
            If TypeOf f Is ErrorGridForm Then
                CType(sender, Timer).Stop()
                Dim grid As ListView = CType(f.Controls.Find("ListViewErrors", True)(0), ListView)
                For Each item As ListViewItem In grid.Items
                    For Each cell As ListViewItem.ListViewSubItem In item.SubItems
                        DialogRows.Add(cell.Text)
                    Next
                Next
                grid.Items(0).Selected = True
                DialogDetail = f.Controls.Find("RichTextBoxDetailedError", True)(0).Text
                f.Close()
                Exit For
            End If
        Next
    End Sub
End Class

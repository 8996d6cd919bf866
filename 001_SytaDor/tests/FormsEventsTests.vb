Imports System.IO
Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Imports Xunit

' FormsEvents keeps the lookup table in a Shared field and the back end's folder is a process
' setting, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test makes its own Host, whose form has module M (OBJECT_ID 1) holding A (2, Checked Out)
''' with A1 (New, no OBJECT_ID, rich text) under it, then B (3, Released, already BOTH) and C
''' (Obsolete, no OBJECT_ID, CHAPTERID or NEED_SYNC).
''' </summary>
Public Class FormsEventsTests

    ' ---- Jobs ----

    <Fact>
    Public Sub Load_LocksTheObjectsAndNumbersTheChapters()
        Dim h As New Host()
        Dim locks = Directory.GetFiles(h.BackEnd("locks")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)
        ' Three lock files, one for each OBJECT_ID in the form (1, 2 and 3); A1 and C, whose ids
        ' are empty, get none.
        Assert.Equal(New String() {"1.lock", "2.lock", "3.lock"}, locks)
        Assert.Equal(h.Doc.URI, File.ReadAllText(h.BackEnd("locks/2.lock")))
        ' C has no CHAPTERID in the form yet gets 1.3, so the load adds the attribute as well as
        ' filling it.
        Assert.Equal({"1", "1.1", "1.1.1", "1.2", "1.3"}, {"M", "A", "A1", "B", "C"}.Select(Function(n) h.Attr(n, "CHAPTERID")))
    End Sub

    <Fact>
    Public Sub Shutdown_UnlocksTheObjects()
        Dim h As New Host()
        FormsEvents.OnShutdown(h.Doc.URI, True)
        Assert.Empty(Directory.GetFiles(h.BackEnd("locks")))
    End Sub

    <Fact>
    Public Sub Save_WithErrors_ShowsThemAndNoCancels()
        Dim h As New Host()
        ' SetAttribute edits the XML directly and raises no change event, so only Validate notices
        ' the empty name.
        h.Req("A").SetAttribute("TDMX_NAME", "")
        h.Validate()
        Dim e = h.Save(False, h.Saved, XdConfirmChoice.xdNo)
        ' The path's 1.1 is A's chapter id, so the dialog shows the ids the load assigned.
        Assert.Equal({"Name field cannot be left empty! | /Requirements_Module[1]/Requirement[1.1]/@TDMX_NAME"}, h.DialogRows)
        Assert.Equal("Name field cannot be left be empty!", h.DialogDetail)
        Assert.StartsWith("1 errors in the form, cannot save to ZENMEZO!", Assert.Single(h.Doc.UI.Confirms))
        ' Answering No cancels the save, yet ReturnStatus stays True; neither the file nor the
        ' back end gets the form.
        Assert.True(e.IsCancelled)
        Assert.True(e.ReturnStatus)
        Assert.False(File.Exists(e.FileName))
        Assert.False(Directory.Exists(h.BackEnd("imported")))
    End Sub

    <Fact>
    Public Sub ErrorDialog_WithMoreErrorsThanFit_KeepsTheListAboveTheDetail()
        ' Forty requirements with empty names are put before B so the error list holds more rows
        ' than fit. The list's visible rectangle, mapped into the form's coordinates, must overlap
        ' neither Splitter1 nor GroupBox1.
        Dim h As New Host(Host.Form.Replace("<ns1:Requirement TDMX_NAME='B'", String.Concat(Enumerable.Repeat("<ns1:Requirement TDMX_NAME='' TDM_DESCRIPTION='d' OBJECT_ID='' STATE='New' COLLAPSE='' NEED_SYNC=''/>", 40)) & "<ns1:Requirement TDMX_NAME='B'"))
        h.Validate()
        Using f As New ErrorGridForm()
            f.Errors = h.Doc.Errors
            f.Show()
            Dim list = f.Controls.Find("ListViewErrors", True)(0)
            Dim shown = f.RectangleToClient(list.RectangleToScreen(list.ClientRectangle))
            For Each name In {"Splitter1", "GroupBox1"}
                Assert.False(shown.IntersectsWith(f.Controls(name).Bounds), name)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Save_WithoutErrors_GoesToTheBackEndOnly()
        Dim h As New Host()
        h.Validate()
        Dim e = h.Save(False, h.Saved, XdConfirmChoice.xdNo)
        ' The back end copy carries A1's chapter id, so what is imported is the numbered tree.
        Assert.Contains("CHAPTERID=""1.1.1""", File.ReadAllText(h.BackEnd("imported/form.xml")))
        Assert.False(File.Exists(e.FileName))
        Assert.Empty(h.Doc.UI.Confirms)
        Assert.True(e.ReturnStatus)
    End Sub

    <Fact>
    Public Sub Changes_SetNeedSync()
        Dim h As New Host()
        h.Insert(h.Req("A"), h.Requirement("N"))
        h.Change(h.Req("A1"), "TDM_DESCRIPTION", "new")
        ' The inserted N is flagged BOTH, while A1, whose description alone changed, is flagged
        ' ATTRIBUTES.
        Assert.Equal("BOTH", h.Attr("N", "NEED_SYNC"))
        Assert.Equal("ATTRIBUTES", h.Attr("A1", "NEED_SYNC"))
        ' The events that reach the ancestors' sites flag nothing there.
        Assert.Equal("", h.Attr("A", "NEED_SYNC"))
        Assert.Equal("", h.Attr("M", "NEED_SYNC"))
        Assert.Empty(h.Doc.UI.Alerts)
    End Sub

    <Fact>
    Public Sub InsertAndDelete_RenumberTheSiblings()
        Dim h As New Host()
        h.Insert(h.Req("A"), h.Requirement("N"))
        ' Insert puts N before A's first requirement A1, so N takes 1.1.1 and A1 moves to 1.1.2;
        ' deleting N moves A1 back.
        Assert.Equal({"1.1.1", "1.1.2"}, {h.Attr("N", "CHAPTERID"), h.Attr("A1", "CHAPTERID")})
        h.Delete(h.Req("N"))
        Assert.Equal("1.1.1", h.Attr("A1", "CHAPTERID"))
    End Sub

    <Fact>
    Public Sub Insert_FillsEmptyAttributesFromTheLookupTable()
        Dim h As New Host()
        h.Insert(h.Req("A"), h.Requirement("N"))
        ' STATE and PRIORITY come from the lookup defaults. The name N is kept although the lookup
        ' has a TDMX_NAME default, and OBJECT_ID, which has no lookup entry, stays empty.
        Assert.Equal({"New", "Medium", "N", ""}, {"STATE", "PRIORITY", "TDMX_NAME", "OBJECT_ID"}.Select(Function(a) h.Attr("N", a)))
    End Sub

    <Fact>
    Public Sub Delete_OfAReleasedObject_IsRefused()
        Dim h As New Host()
        Dim e = h.Delete(h.Req("B"))
        Assert.False(e.ReturnStatus)
        Assert.Equal("Objects in ""Released"" state can't be modified.", e.ReturnMessage)
        ' Host.Delete removes the node only when ReturnStatus is True, so B is still found.
        Assert.NotNull(h.Req("B"))
    End Sub

    <Fact>
    Public Sub Validate_ReportsEmptyNameAndDescription()
        Dim h As New Host()
        Dim a1 = h.Req("A1")
        a1.SetAttribute("TDMX_NAME", "")
        a1.SetAttribute("TDM_DESCRIPTION", "")
        h.Validate()
        ' The errors come name first, then description, and each points at the attribute node
        ' rather than at the element.
        Assert.Equal(2, h.Doc.Errors.Count)
        Assert.Equal("Name field cannot be left empty!", h.Doc.Errors(0).ShortErrorMessage)
        Assert.Same(a1.GetAttributeNode("TDMX_NAME"), CType(h.Doc.Errors(0).Node, DOMNode).XmlNode)
        Assert.Equal("Description field cannot be left empty!", h.Doc.Errors(1).ShortErrorMessage)
        Assert.Same(a1.GetAttributeNode("TDM_DESCRIPTION"), CType(h.Doc.Errors(1).Node, DOMNode).XmlNode)
    End Sub

    ' ---- Rules ----

    <Fact>
    Public Sub Load_NumbersFromTheRootsOwnId_AndNotWithoutOne()
        ' String.Replace changes every match, so A also starts with CHAPTERID '3'; the load
        ' renumbers it 3.1 from the module's 3.
        Dim h As New Host(Host.Form.Replace("CHAPTERID='' COLLAPSE='' NEED_SYNC=''>", "CHAPTERID='3' COLLAPSE='' NEED_SYNC=''>"))
        Assert.Equal({"3", "3.1", "3.1.1", "3.2"}, {"M", "A", "A1", "B"}.Select(Function(n) h.Attr(n, "CHAPTERID")))
        h = New Host(Host.Form.Replace("CHAPTERID=''", ""))
        ' With every CHAPTERID='' removed, the module has no id and A1 gets no CHAPTERID.
        Assert.False(h.Req("A1").HasAttribute("CHAPTERID"))
    End Sub

    <Fact>
    Public Sub Validate_ReportsNonAsciiCharacters_InLeafTextAndAttributes()
        Dim h As New Host()
        ' A1's first child is the xhtml:p and that node's first child is the "text " node. In
        ' "café" the é is the 4th character; the error is placed on A1, not on the paragraph.
        h.Req("A1").FirstChild.FirstChild.Value = "caf" & ChrW(233)
        h.Req("B").SetAttribute("TDM_DESCRIPTION", "r" & ChrW(233) & "sum" & ChrW(233))
        h.Validate()
        Assert.Equal(2, h.Doc.Errors.Count)
        Assert.Same(h.Req("A1"), CType(h.Doc.Errors(0).Node, DOMNode).XmlNode)
        Assert.Equal("Character """ & ChrW(233) & """ at position 4 is not ASCII." & vbCrLf, h.Doc.Errors(0).DetailedErrorMessage)
        Assert.Same(h.Req("B").GetAttributeNode("TDM_DESCRIPTION"), CType(h.Doc.Errors(1).Node, DOMNode).XmlNode)
        Assert.Equal("Invalid character (non ASCII, see Full error description)", h.Doc.Errors(1).ShortErrorMessage)
        ' The two é characters in B's description give two lines of detail.
        Assert.Equal(2, h.Doc.Errors(1).DetailedErrorMessage.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub Insert_RenumbersTheSubtreesOfShiftedSiblings()
        Dim h As New Host()
        h.Insert(h.Root, h.Requirement("N"))
        ' Inserting N at the top of the module shifts A, and A's subtree moves with it: A1 goes
        ' from 1.1.1 to 1.2.1.
        Assert.Equal({"1.1", "1.2", "1.2.1", "1.3", "1.4"}, {"N", "A", "A1", "B", "C"}.Select(Function(n) h.Attr(n, "CHAPTERID")))
    End Sub

    <Fact>
    Public Sub Delete_FlagsTheParent()
        Dim h As New Host()
        h.Delete(h.Req("A1"))
        Assert.Equal("BOTH", h.Attr("A", "NEED_SYNC"))
    End Sub

    <Fact>
    Public Sub RichTextChange_FlagsTheFormElementThatHoldsIt()
        Dim h As New Host()
        Dim p = h.Req("A1").FirstChild
        ' The new xhtml:i sits inside A1's paragraph. The change events climb p, A1, A and the
        ' module, yet only A1 is flagged.
        h.Insert(p, h.Root.OwnerDocument.CreateElement("xhtml", "i", "http://www.w3.org/1999/xhtml"))
        Assert.Equal("BOTH", h.Attr("A1", "NEED_SYNC"))
        Assert.Equal("", h.Attr("A", "NEED_SYNC"))
    End Sub

    <Fact>
    Public Sub AttributeChange_KeepsBOTH_AndIgnoresTheTreesOwnAttributes()
        Dim h As New Host()
        h.Change(h.Req("B"), "TDM_DESCRIPTION", "new")
        h.Change(h.Req("A"), "COLLAPSE", "true")
        h.Change(h.Req("A"), "CHAPTERID", "9")
        ' B already held BOTH and keeps it after a description edit; on A, COLLAPSE and CHAPTERID
        ' edits flag nothing.
        Assert.Equal("BOTH", h.Attr("B", "NEED_SYNC"))
        Assert.Equal("", h.Attr("A", "NEED_SYNC"))
    End Sub

    <Fact>
    Public Sub Change_OfANodeWithoutNeedSync_GivesTheAlert()
        Dim h As New Host()
        h.Change(h.Req("C"), "TDMX_NAME", "new")
        ' C has no NEED_SYNC attribute at all.
        Assert.StartsWith("No NEED_SYNC_ATTR", Assert.Single(h.Doc.UI.Alerts))
    End Sub

    <Fact>
    Public Sub Insert_IsJudgedByTheParentsState()
        Dim h As New Host()
        Dim e = h.Insert(h.Req("C"), h.Requirement("N"))
        Assert.False(e.ReturnStatus)
        Assert.Equal("Objects in ""Obsolete"" state can't be modified.", e.ReturnMessage)
        ' C is Obsolete and refuses a child, while A1 (New) accepts one; the parent's state
        ' decides, not the new node's.
        Assert.True(h.Insert(h.Req("A1"), h.Requirement("N")).ReturnStatus)
    End Sub

    <Fact>
    Public Sub Delete_OfARegisteredObject_IsRefused()
        Dim h As New Host()
        ' A has OBJECT_ID 2, so it counts as registered.
        Dim e = h.Delete(h.Req("A"))
        Assert.False(e.ReturnStatus)
        Assert.Equal("Objects registered in SmarTeam can't be deleted from InfoPath.", e.ReturnMessage)
    End Sub

    <Fact>
    Public Sub Save_WithErrors_Yes_SavesToAFileOnly()
        Dim h As New Host()
        h.Req("A").SetAttribute("TDM_DESCRIPTION", "")
        h.Validate()
        Dim e = h.Save(False, h.Saved, XdConfirmChoice.xdYes)
        ' With Yes, the file at Saved receives the numbered tree.
        Assert.Contains("CHAPTERID=""1.1.1""", File.ReadAllText(e.FileName))
        Assert.False(Directory.Exists(h.BackEnd("imported")))
    End Sub

    <Fact>
    Public Sub SaveAs_SavesToAFileOnly()
        Dim h As New Host()
        h.Validate()
        ' Save As writes the file even with no errors, and nothing is imported.
        Dim e = h.Save(True, h.Saved, XdConfirmChoice.xdNo)
        Assert.True(File.Exists(e.FileName))
        Assert.False(Directory.Exists(h.BackEnd("imported")))
    End Sub

End Class

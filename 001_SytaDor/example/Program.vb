Imports System.IO
Imports System.Xml
Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Imports SytaDor

' Runs the SytaDor form code's jobs on a requirements form through FormHost, which plays InfoPath's
' part, and prints what came back. Each step takes its requirement from the form as opened by what the
' step needs (the first one, one Checked In, ...); where the form has none, the step says so and is
' skipped. Shutdown runs in any case. Run it under Xvfb (a save with errors opens ErrorGridForm).
' Usage: SytaDorExample.exe [requirements.xml [lookuptables.xml]]
Module Program
    ''' <summary>
    ''' Host is set once in Main and read by Pick and Report. Shown and Asked count the alerts and
    ''' confirms already printed, so each Report prints only the ones added since the previous call.
    ''' </summary>
    Private Host As FormHost
    Private Shown As Integer = 0, Asked As Integer = 0

    Sub Main(ByVal args As String())
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim work As String = Path.Combine(Path.GetTempPath(), "SytaDorExample")
        ' The work folder is wiped and made again on each run, so the copied form and the Save As
        ' copy from an earlier run are gone.
        If Directory.Exists(work) Then Directory.Delete(work, True)
        Directory.CreateDirectory(work)
        ' A ZENMEZO_XML_FOLDER already set is kept. Only when it is unset does the back end go
        ' inside the work folder, where the wipe above also clears its locks and imports.
        If Environment.GetEnvironmentVariable("ZENMEZO_XML_FOLDER") Is Nothing Then
            Environment.SetEnvironmentVariable("ZENMEZO_XML_FOLDER", Path.Combine(work, "ZENMEZO_XML"))
        End If
        Dim docPath As String = Path.Combine(work, "requirements.xml")
        ' The form is copied rather than opened in place because the saves below rewrite docPath.
        ' A first argument replaces the requirements.xml that sits beside the executable.
        File.Copy(If(args.Length > 0, args(0), Path.Combine(here, "requirements.xml")), docPath, True)
        Console.WriteLine("Form document: " & docPath)
        Console.WriteLine("Back end folder: " & ZenmezoXml.Application.Folder)

        Title("Load: lock objects, load lookup tables, number chapters")
        ' The constructor runs OnStartup and then OnLoad, so the Report right after it shows the
        ' locks and chapter ids the load made.
        Host = New FormHost(docPath, If(args.Length > 1, args(1), Path.Combine(here, "lookuptables.xml")))
        Report(True)
        ' The Try starts only once Host exists, so the Finally can always reach Host.Doc.
        Try
            ' Every requirement is picked before any change, so later steps name the nodes found
            ' in the form as opened. A predicate matching nothing gives Nothing, and the FormHost
            ' step then prints "skipped". For example, "[@OBJECT_ID!='']" takes the first
            ' requirement with a non-empty OBJECT_ID.
            Dim first As XmlElement = Pick("")
            Dim checkedIn As XmlElement = Pick("[@STATE='Checked In']")
            Dim released As XmlElement = Pick("[@STATE='Released']")
            Dim registered As XmlElement = Pick("[@OBJECT_ID!='']")
            Dim unregistered As XmlElement = Pick("[@STATE='New' and @OBJECT_ID='']")
            Dim noSync As XmlElement = Pick("[not(@NEED_SYNC)]")
            ' The original name is kept so that both renames below build on it rather than on each
            ' other. When noSync is Nothing, ?. leaves alarm Nothing and those Change calls are
            ' skipped.
            Dim alarm As String = noSync?.GetAttribute("TDMX_NAME")

            Title("Insert a requirement (empty attributes) at the top of " & Named(first))
            Dim added As XmlElement = Host.Requirement("")
            Host.Insert(first, added)
            Report(True)
            Title("Insert under " & Named(checkedIn, "Checked In"))
            ' CloneNode(True) makes a second element; inserting added itself would move it out
            ' from under first.
            Host.Insert(checkedIn, added.CloneNode(True))
            Title("Delete " & Named(released, "Released"))
            Host.Delete(released)
            Title("Delete " & Named(registered, "registered in the back end"))
            Host.Delete(registered)
            Title("Delete " & Named(unregistered, "New, not registered"))
            Host.Delete(unregistered)
            Report(True)

            Title("Attribute changes: module name, COLLAPSE of " & Named(checkedIn) & ", description of " & Named(first) & ", name of " & Named(noSync, "no NEED_SYNC"))
            ' Host.Root is the module element itself, so the events of this change start at the
            ' top of the tree.
            Host.Change(Host.Root, "TDMX_NAME", "Door controller 2")
            Host.Change(checkedIn, "COLLAPSE", "true")
            Host.Change(first, "TDM_DESCRIPTION", "The door opens on request")
            ' The en dash is not ASCII, so the Validate below reports it; the step that mends
            ' fields replaces it with a plain space.
            Host.Change(noSync, "TDMX_NAME", alarm & " – siren")
            Report(True)

            Title("Validate, then save with errors: the user answers No")
            ' Validate runs first so Doc.Errors is current, because Save starts its dialog-reading
            ' timer only when errors exist.
            Host.Validate()
            Host.Save(False, docPath, XdConfirmChoice.xdNo)
            Report(False)
            Title("Save with errors: the user answers Yes (file save)")
            Host.Save(False, docPath, XdConfirmChoice.xdYes)
            Report(False)
            Title("Save As")
            ' The copy goes to its own file, which Save deletes first if it exists, so the printed
            ' File.Exists shows this save's result.
            Host.Save(True, Path.Combine(work, "requirements-copy.xml"), XdConfirmChoice.xdNo)
            Report(False)

            Title("Fill the empty fields, mend the non-ASCII name, validate")
            Host.Change(added, "TDMX_NAME", "Open on remote")
            Host.Change(added, "TDM_DESCRIPTION", "The remote control opens the door")
            Host.Change(noSync, "TDMX_NAME", alarm & " siren")
            Host.Change(noSync, "TDM_DESCRIPTION", "A forced door sounds the siren")
            Host.Validate()
            Report(True)
            Title("Save without errors")
            Host.Save(False, docPath, XdConfirmChoice.xdNo)
            Report(False)
        Finally
            Title("Shutdown: unlock objects")
            ' OnShutdown gets the same URI that Report compares with each lock file's contents.
            FormsEvents.OnShutdown(Host.Doc.URI, True)
            Report(False)
        End Try
    End Sub

    ' The form's first requirement that the XPath predicate test selects, or Nothing.
    Private Function Pick(ByVal test As String) As XmlElement
        ' test is appended directly after the step, so it must be empty or a bracketed predicate;
        ' "" gives the first requirement in document order.
        Return CType(Host.Root.SelectSingleNode("//ns1:Requirement" & test, Host.Ns), XmlElement)
    End Function

    ' A step's requirement by name and, if given, what it was picked as.
    Private Function Named(ByVal req As XmlElement, Optional ByVal what As String = "") As String
        ' For example, a requirement named Door with what "Released" gives "'Door' (Released)",
        ' and Nothing gives "none (Released)".
        Return If(req Is Nothing, "none", "'" & req.GetAttribute("TDMX_NAME") & "'") & If(what = "", "", " (" & what & ")")
    End Function

    Private Sub Title(ByVal text As String)
        Console.WriteLine()
        Console.WriteLine("== " & text)
    End Sub

    ' Prints the new alerts and questions, what the back end holds, and the form's tree.
    Private Sub Report(ByVal tree As Boolean)
        For Each alert As String In Host.Doc.UI.Alerts.Skip(Shown)
            ' Only the text before the first "  at " or line feed is printed.
            Console.WriteLine("  alert: " & alert.Split(New String() {"  at ", vbLf}, StringSplitOptions.None)(0))
        Next
        Shown = Host.Doc.UI.Alerts.Count
        For Each question As String In Host.Doc.UI.Confirms.Skip(Asked)
            Console.WriteLine("  confirm: " & question.Replace(vbCrLf, " "))
        Next
        Asked = Host.Doc.UI.Confirms.Count
        Dim folder As String = ZenmezoXml.Application.Folder
        Dim locks As New List(Of String)
        ' CreateDirectory returns the folder even when it already exists, so GetFiles works before
        ' any lock is written. A file counts only if its text is this form's URI, and it is listed
        ' by name without extension, e.g. "2.lock" gives 2.
        For Each lockFile As String In Directory.GetFiles(Directory.CreateDirectory(Path.Combine(folder, "locks")).FullName)
            If File.ReadAllText(lockFile) = Host.Doc.URI Then locks.Add(Path.GetFileNameWithoutExtension(lockFile))
        Next
        locks.Sort()
        Console.WriteLine("  back end locks: " & String.Join(", ", locks))
        ' The imported copy carries the form file's own name.
        Dim imported As String = Path.Combine(folder, "imported", Path.GetFileName(Host.Doc.URI))
        If File.Exists(imported) Then Console.WriteLine("  back end imported: " & imported)
        If Not tree Then Exit Sub
        For Each element As XmlElement In Host.Root.SelectNodes("descendant-or-self::ns1:*", Host.Ns)
            ' Each element is indented two spaces per ns1 ancestor.
            Dim text As String = "  " & Space(2 * element.SelectNodes("ancestor::ns1:*", Host.Ns).Count) & element.LocalName
            For Each attr As XmlAttribute In element.Attributes
                ' Namespace declarations, both prefixed (xmlns:ns1) and default (xmlns), are left
                ' out of the listing.
                If attr.Prefix <> "xmlns" And attr.Name <> "xmlns" Then text &= " " & attr.Name & "=""" & attr.Value & """"
            Next
            Console.WriteLine(text)
        Next
    End Sub
End Module

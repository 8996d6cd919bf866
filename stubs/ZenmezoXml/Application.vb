' Stand-in for the back end's COM library "ZENMEZO_XML.Application" (a registered COM server that
' is not available here). CreateObject finds this class by its ProgId. It keeps its state in a
' folder: the environment variable ZENMEZO_XML_FOLDER, else ZENMEZO_XML in the temp folder.
'   locks\<OBJECT_ID>.lock     holds the URI of the document that locked the object
'   imported\<document file>   the last form imported from that document
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

<ProgId("ZENMEZO_XML.Application")>
Public Class Application

    Public Shared ReadOnly Property Folder() As String
        Get
            Dim dir As String = Environment.GetEnvironmentVariable("ZENMEZO_XML_FOLDER")
            If String.IsNullOrEmpty(dir) Then dir = Path.Combine(Path.GetTempPath(), "ZENMEZO_XML")
            Return dir
        End Get
    End Property

    ' Locks every object (non-empty OBJECT_ID) of the document; fails if another document holds one.
    Public Sub LockObjects(ByVal docURI As String)
        Dim locks As String = Directory.CreateDirectory(Path.Combine(Folder, "locks")).FullName
        Dim doc As New XmlDocument()
        doc.Load(docURI)
        Dim ids As New List(Of String)
        For Each attr As XmlNode In doc.SelectNodes("//@OBJECT_ID")
            If attr.Value <> "" Then ids.Add(attr.Value)
        Next
        For Each id As String In ids
            Dim lockFile As String = Path.Combine(locks, id & ".lock")
            If File.Exists(lockFile) AndAlso File.ReadAllText(lockFile) <> docURI Then
                Throw New InvalidOperationException("Object " & id & " is locked by " & File.ReadAllText(lockFile))
            End If
        Next
        For Each id As String In ids
            File.WriteAllText(Path.Combine(locks, id & ".lock"), docURI)
        Next
    End Sub

    ' Releases the locks the document holds.
    Public Sub UnLockObjects(ByVal docURI As String)
        Dim locks As String = Path.Combine(Folder, "locks")
        If Not Directory.Exists(locks) Then Exit Sub
        For Each lockFile As String In Directory.GetFiles(locks, "*.lock")
            If File.ReadAllText(lockFile) = docURI Then File.Delete(lockFile)
        Next
    End Sub

    ' Imports the form (an MSXML-style DOM document) saved from the document at docURI.
    Public Sub XML_Import_from_DOM(ByVal dom As Object, ByVal docURI As String)
        Dim imported As String = Directory.CreateDirectory(Path.Combine(Folder, "imported")).FullName
        Dim doc As New XmlDocument()
        doc.LoadXml(dom.xml)
        doc.Save(Path.Combine(imported, Path.GetFileName(docURI)))
    End Sub

End Class

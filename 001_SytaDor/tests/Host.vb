Imports System.IO
Imports System.Xml

' The example's FormHost on a form document in a folder of its own, with the back end's folder beside it.
Friend Class Host
    Inherits FormHost
    ''' <summary>
    ''' Tests rewrite this text with Replace on exact substrings, so changing its spacing or
    ''' attribute order silently changes what those tests build.
    ''' </summary>
    Public Const Form As String =
        "<ns1:Requirements_Module xmlns:ns1='urn:t' xmlns:xhtml='http://www.w3.org/1999/xhtml' TDMX_NAME='M' TDM_DESCRIPTION='d' OBJECT_ID='1' STATE='Checked Out' CHAPTERID='' COLLAPSE='' NEED_SYNC=''>" &
        "<ns1:Requirement TDMX_NAME='A' TDM_DESCRIPTION='d' OBJECT_ID='2' STATE='Checked Out' CHAPTERID='' COLLAPSE='' NEED_SYNC=''>" &
        "<ns1:Requirement TDMX_NAME='A1' TDM_DESCRIPTION='d' OBJECT_ID='' STATE='New' COLLAPSE='' NEED_SYNC=''><xhtml:p>text <xhtml:b>bold</xhtml:b></xhtml:p></ns1:Requirement>" &
        "</ns1:Requirement>" &
        "<ns1:Requirement TDMX_NAME='B' TDM_DESCRIPTION='d' OBJECT_ID='3' STATE='Released' CHAPTERID='' COLLAPSE='' NEED_SYNC='BOTH'/>" &
        "<ns1:Requirement TDMX_NAME='C' TDM_DESCRIPTION='d' OBJECT_ID='' STATE='Obsolete' COLLAPSE=''/>" &
        "</ns1:Requirements_Module>"
    ''' <summary>
    ''' Defaults for STATE, PRIORITY and TDMX_NAME only.
    ''' </summary>
    Private Const Lookup As String =
        "<st:MetaData xmlns:st='http://ds.com/CSEXML'><st:LookupTable FormName='STATE' DefaultValue='New'/>" &
        "<st:LookupTable FormName='PRIORITY' DefaultValue='Medium'/><st:LookupTable FormName='TDMX_NAME' DefaultValue='Unnamed'/></st:MetaData>"

    ''' <summary>
    ''' Field initialisers run after MyBase.New, so Doc.URI is already set here.
    ''' </summary>
    Public ReadOnly Dir As String = Path.GetDirectoryName(Doc.URI)
    Public ReadOnly Saved As String = Path.Combine(Dir, "saved.xml")

    Public Sub New(Optional ByVal xml As String = Form)
        ' Files runs before the base constructor, so the form, the lookup tables and the back end
        ' setting exist before the load.
        MyBase.New(Files(xml), Path.Combine(Path.GetTempPath(), "SytaDor.Tests", "lookup.xml"))
    End Sub

    ' Writes the form into a new folder (the back end's folder goes inside it), the lookup tables beside that folder.
    Private Shared Function Files(ByVal xml As String) As String
        ' A new folder per Host keeps each test's form, locks and imports apart. lookup.xml sits
        ' in their shared parent and is rewritten with the same text each time.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "SytaDor.Tests", Guid.NewGuid().ToString())).FullName
        ' This is a process-wide setting, and each new Host moves the back end.
        Environment.SetEnvironmentVariable("ZENMEZO_XML_FOLDER", Path.Combine(folder, "backend"))
        File.WriteAllText(Path.Combine(folder, "..", "lookup.xml"), Lookup)
        File.WriteAllText(Path.Combine(folder, "form.xml"), xml)
        Return Path.Combine(folder, "form.xml")
    End Function

    Public Function BackEnd(ByVal name As String) As String
        ' This matches the "backend" folder set in Files.
        Return Path.Combine(Dir, "backend", name)
    End Function

    Public Function Req(ByVal name As String) As XmlElement
        ' The module is checked first because GetElementsByTagName finds descendants only.
        ' Elements are matched by qualified name, the first in document order wins, and Nothing
        ' makes Attr throw.
        If Root.GetAttribute("TDMX_NAME") = name Then Return Root
        For Each el As XmlElement In Root.GetElementsByTagName("ns1:Requirement")
            If el.GetAttribute("TDMX_NAME") = name Then Return el
        Next
        Return Nothing
    End Function

    Public Function Attr(ByVal name As String, ByVal attribute As String) As String
        Return Req(name).GetAttribute(attribute)
    End Function
End Class

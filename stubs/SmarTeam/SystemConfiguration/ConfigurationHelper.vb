' Stand-in for SmarTeam's configuration service client (SmarTeam.Std.SystemConfiguration): the
' product's settings are the file Ds.Bpc.SmartProject.config (db/ in the repository). It is found
' by the appSettings key "SmarTeam.ConfigFile" of the program's .config / web.config (relative to the
' program's folder), else beside the program (or in its bin folder; the stand-in's build copies it
' there), else as db/Ds.Bpc.SmartProject.config in the nearest folder above the program. Every
' element with key and value attributes is a setting (as are elements that hold only text, by
' their name); all configuration sets read the same settings.
Imports System.Configuration
Imports System.IO
Imports System.Xml

Namespace SmarTeam.Std.SystemConfiguration.Service.Client

    Partial Public Class ConfigurationHelper
        Public Const FileName As String = "Ds.Bpc.SmartProject.config"

        ''' <summary>The settings seen by that user, site, application and database (all see the same file).</summary>
        Public Function Create(ByVal userId As String, ByVal siteId As String, ByVal applicationName As String, ByVal databaseId As String, ByVal extra As String) As SmConfiguration
            Return New SmConfiguration(Load())
        End Function

        Friend Shared Function FindFile() As String
            Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
            Dim configured = ConfigurationManager.AppSettings("SmarTeam.ConfigFile")
            If Not String.IsNullOrEmpty(configured) Then Return Path.GetFullPath(Path.Combine(baseDir, configured))
            For Each candidate In {Path.Combine(baseDir, FileName), Path.Combine(baseDir, "bin", FileName)}
                If File.Exists(candidate) Then Return candidate
            Next
            Dim dir = New DirectoryInfo(baseDir)
            While dir IsNot Nothing
                Dim candidate = Path.Combine(dir.FullName, "db", FileName)
                If File.Exists(candidate) Then Return candidate
                dir = dir.Parent
            End While
            Throw New FileNotFoundException("The settings file " & FileName & " was not found beside the program nor in a db folder above it.")
        End Function

        Private Shared Function Load() As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim doc As New XmlDocument
            doc.Load(FindFile())
            For Each el As XmlElement In doc.SelectNodes("//*")
                If el.HasAttribute("key") AndAlso el.HasAttribute("value") Then
                    values(el.GetAttribute("key")) = el.GetAttribute("value")
                ElseIf Not el.HasChildNodes OrElse (el.ChildNodes.Count = 1 AndAlso el.FirstChild.NodeType = XmlNodeType.Text) Then
                    If el.InnerText <> "" Then values(el.LocalName) = el.InnerText
                End If
            Next
            Return values
        End Function
    End Class

    Partial Public Class SmConfiguration
        Private ReadOnly Values As Dictionary(Of String, String)

        Friend Sub New(ByVal values As Dictionary(Of String, String))
            Me.Values = values
        End Sub

        ''' <summary>The setting's value, or Nothing when the file does not hold it.</summary>
        Default Public ReadOnly Property Item(ByVal configurationSetUri As String, ByVal key As String) As String
            Get
                Dim v As String = Nothing
                Values.TryGetValue(key, v)
                Return v
            End Get
        End Property
    End Class

End Namespace

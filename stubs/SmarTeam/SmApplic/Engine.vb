' Part of the SmarTeam stand-in: the engine (SmApplic.SmEngine), its databases and global data.
' Init reads the settings file (SmTeam32.ini): ConnectionString (Npgsql, to the database that db/start
' runs), Alias, and optionally ConfigFile (the product's settings file), HomeDirectory, Language.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    <ProgId("SmApplic.SmEngine")>
    Partial Public Class SmEngine
        Friend Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend SettingsFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Private ReadOnly Sessions As New List(Of ISmSession)
        Private ReadOnly DatabaseList As New SmDatabases

        Public ReadOnly Property GlobalData As New SmGlobalData
        ''' <summary>True when the engine runs as the server that calls the script hooks.</summary>
        Public Property ServerMode As Boolean

        ''' <summary>Reads the settings file; a relative name is looked for beside the program, then in the current folder.</summary>
        Public Sub Init(ByVal iniFile As String)
            Dim path As String = iniFile
            If Not IO.Path.IsPathRooted(path) Then
                path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, iniFile)
                If Not File.Exists(path) Then path = IO.Path.GetFullPath(iniFile)
            End If
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line In File.ReadAllLines(path)
                Dim t = line.Trim()
                Dim eq = t.IndexOf("="c)
                ' Lines are read without regard to [section] headers, so a key that appears under
                ' two sections keeps the value read last; comment lines (;), blank lines and lines
                ' without "=" are skipped.
                If t = "" OrElse t.StartsWith(";") OrElse t.StartsWith("[") OrElse eq < 0 Then Continue For
                values(t.Substring(0, eq).Trim()) = t.Substring(eq + 1).Trim()
            Next
            InitFrom(values, IO.Path.GetDirectoryName(path))
        End Sub

        Friend Sub InitFrom(ByVal values As Dictionary(Of String, String), ByVal folder As String)
            Settings = values
            SettingsFolder = folder
            DatabaseList.List.Clear()
            ' The list always holds exactly one database, built from this settings file; without
            ' an Alias setting it is named "smarteam".
            DatabaseList.List.Add(New SmDatabase With {.Alias = Setting("Alias", "smarteam"), .ConnectionString = Setting("ConnectionString", "")})
        End Sub

        Friend Function Setting(ByVal key As String, ByVal fallback As String) As String
            Dim v As String = Nothing
            If Settings.TryGetValue(key, v) AndAlso v <> "" Then Return v
            Return fallback
        End Function

        Public ReadOnly Property ConfigurationName As String
            Get
                Return Setting("Configuration", "Default")
            End Get
        End Property

        Public ReadOnly Property Databases As SmDatabases
            Get
                Return DatabaseList
            End Get
        End Property

        ''' <summary>
        ''' The configurationName argument is ignored here, so every session works on the one
        ''' database of these settings whatever configuration is asked for.
        ''' </summary>
        Public Function CreateSession(ByVal applicationName As String, ByVal configurationName As String) As SmSession
            Dim s As New SmSession(Me, applicationName)
            SyncLock Sessions
                Sessions.Add(s)
            End SyncLock
            Return s
        End Function

        ''' <summary>Closes every session's database connection.</summary>
        Public Sub Terminate()
            SyncLock Sessions
                For Each s In Sessions
                    s.CloseConnection()
                Next
                Sessions.Clear()
            End SyncLock
        End Sub
    End Class

    Partial Public Class ISmDatabase
        Public Property [Alias] As String
        Public Property Password As String = ""
        Friend ConnectionString As String

        ''' <summary>The stand-in's database answers Oracle's SQL (PostgreSQL with orafce).</summary>
        Public ReadOnly Property DatabaseType As DatabaseTypeEnum
            Get
                Return DatabaseTypeEnum.dbtOracle
            End Get
        End Property

        Public ReadOnly Property Identifier As String
            Get
                Return [Alias]
            End Get
        End Property

        Public ReadOnly Property ReplicaIdentifier As String
            Get
                Return [Alias]
            End Get
        End Property

        Public ReadOnly Property SiteId As String
            Get
                ' Every database reports the fixed site "0" in this stub.
                Return "0"
            End Get
        End Property
    End Class

    Partial Public Class SmDatabase
        Inherits ISmDatabase
    End Class

    Partial Public Class SmDatabases
        Friend ReadOnly List As New List(Of SmDatabase)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As SmDatabase
            Get
                Return List(index)
            End Get
        End Property
    End Class

    ''' <summary>Named values kept for a session (or the engine); an unset name reads as Nothing.</summary>
    Partial Public Class SmGlobalData
        Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Value(ByVal name As String) As Object
            Get
                SyncLock Values
                    Dim v As Object = Nothing
                    Values.TryGetValue(name, v)
                    Return v
                End SyncLock
            End Get
            Set(ByVal v As Object)
                SyncLock Values
                    Values(name) = v
                End SyncLock
            End Set
        End Property
    End Class

End Namespace

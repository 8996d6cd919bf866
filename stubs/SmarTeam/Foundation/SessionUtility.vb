' Stand-in for SmarTeam's web session host (SessionUtility in SmarTeam.Std.Foundation): it signs in
' the user named in the site's settings (web.config appSettings "SmarTeam.UserLogin" and
' "SmarTeam.UserPassword") on the database of "SmarTeam.ConnectionString", one session per web
' session (per program outside a web site).
Imports System.Configuration
Imports System.Web
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Foundation

    Partial Public Class SessionUtility
        Private Const Key As String = "SmarTeam.Session"
        Private Shared ProgramSession As SmSession

        ''' <summary>The signed-in session of the current web session.</summary>
        Public Shared ReadOnly Property SmSession As SmSession
            Get
                Dim web = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Session)
                SyncLock GetType(SessionUtility)
                    Dim s As SmSession = If(web Is Nothing, ProgramSession, TryCast(web(Key), SmSession))
                    If s Is Nothing Then
                        s = SignIn()
                        If web Is Nothing Then ProgramSession = s Else web(Key) = s
                    End If
                    Return s
                End SyncLock
            End Get
        End Property

        Private Shared Function SignIn() As SmSession
            Dim settings = ConfigurationManager.AppSettings
            Dim engine As New SmEngine
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"ConnectionString", settings("SmarTeam.ConnectionString")}, {"HomeDirectory", settings("SmarTeam.HomeDirectory")}}
            engine.InitFrom(values, AppDomain.CurrentDomain.BaseDirectory)
            Dim session = engine.CreateSession("WebEditor", engine.ConfigurationName)
            session.OpenDatabaseConnection(engine.Databases(0).Alias, "", True)
            If Not session.UserLogin(settings("SmarTeam.UserLogin"), settings("SmarTeam.UserPassword")) Then
                Throw New InvalidOperationException("SmarTeam.UserLogin / SmarTeam.UserPassword in the site's settings do not sign in.")
            End If
            Return session
        End Function
    End Class

End Namespace

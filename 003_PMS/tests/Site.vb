' Test harness of the 003_PMS site: runs its pages as the server runs them, through ASP.NET (Mono's System.Web) in
' an application domain of its own over the site's folder (003_PMS/src, its bin built by the PMS project), with the
' pages' VB markup compiled by stubs/vbnc. A SiteClient is one browser: it keeps its ASP.NET session cookie, so its
' requests share one web session and so one SmarTeam session (SessionUtility.SmSession, signed in as web.config's
' user). A request can first set that session up (ISessionSetup, e.g. SessionSetup.LicenseCheckPassed), as a
' test's own call; it is applied after the web session is acquired and before the page runs.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports SmarTeam.Std.Foundation

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Something a test does to its web session before the page runs (serializable: it crosses into the site's domain).</summary>
Public Interface ISessionSetup
    Sub Apply(ByVal Context As HttpContext)
End Interface

''' <summary>
''' The usual set-ups of a web session: the state a passed licence check leaves, the signed-in user, global data
''' of the SmarTeam session and items of the ASP.NET session.
''' </summary>
<Serializable()> Public Class SessionSetup
    Implements ISessionSetup

    Private ReadOnly GlobalValues As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly SessionItems As New List(Of KeyValuePair(Of String, Object))
    Private Login, Password As String

    ''' <summary>What LC.IsItOK leaves in the session when the licence passed: the expiry date it checked, ERROR_CODE -1.</summary>
    Public Shared Function LicenseCheckPassed() As SessionSetup
        Return New SessionSetup().GlobalData("LICENSE_CHECK_SP9", Today.AddYears(1).ToString("dd-MM-yyyy")).GlobalData("ERROR_CODE", -1)
    End Function

    Public Function GlobalData(ByVal Key As String, ByVal Value As Object) As SessionSetup
        GlobalValues.Add(New KeyValuePair(Of String, Object)(Key, Value))
        Return Me
    End Function

    Public Function Item(ByVal Key As String, ByVal Value As Object) As SessionSetup
        SessionItems.Add(New KeyValuePair(Of String, Object)(Key, Value))
        Return Me
    End Function

    Public Function SignIn(ByVal Login As String, ByVal Password As String) As SessionSetup
        Me.Login = Login
        Me.Password = Password
        Return Me
    End Function

    Public Sub Apply(ByVal Context As HttpContext) Implements ISessionSetup.Apply
        Dim Session = SessionUtility.SmSession
        If Login IsNot Nothing AndAlso Not Session.UserLogin(Login, Password) Then Throw New InvalidOperationException("No user " & Login)
        For Each v In GlobalValues
            Session.GlobalData.Value(v.Key) = v.Value
        Next
        For Each v In SessionItems
            Context.Session(v.Key) = v.Value
        Next
    End Sub
End Class

<Serializable()> Public Class PageResponse
    Public Status As Integer
    Public Body As String
    Public Location As String
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The body as sent, byte for byte (an image's).</summary>
    Public Bytes As Byte()
    Friend Cookies As New List(Of String)

    ''' <summary>The text of the element with that id (its inner HTML, decoded), or Nothing.</summary>
    Public Function Text(ByVal Id As String) As String
        Dim m = Regex.Match(Body, "<(\w+)[^>]*\bid=""" & Regex.Escape(Id) & """[^>]*>(.*?)</\1>", RegexOptions.Singleline)
        Return If(m.Success, HttpUtility.HtmlDecode(m.Groups(2).Value), Nothing)
    End Function

    ''' <summary>The form fields a browser would post back: hidden and text inputs, checked boxes, selected options, text areas.</summary>
    Public Function FormFields() As List(Of KeyValuePair(Of String, String))
        Dim Fields As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Body, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim Type = Attr(m.Value, "type").ToLowerInvariant()
            If Attr(m.Value, "name") = "" OrElse Not (Type = "" OrElse Type = "hidden" OrElse Type = "text" OrElse ((Type = "checkbox" OrElse Type = "radio") AndAlso m.Value.Contains("checked"))) Then Continue For
            Fields.Add(New KeyValuePair(Of String, String)(Attr(m.Value, "name"), Attr(m.Value, "value")))
        Next
        For Each m As Match In Regex.Matches(Body, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Selected = Regex.Match(m.Groups(2).Value, "<option\b[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            If Not Selected.Success Then Selected = Regex.Match(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If Selected.Success Then Fields.Add(New KeyValuePair(Of String, String)(Attr(m.Groups(1).Value, "name"), Attr(Selected.Value, "value")))
        Next
        For Each m As Match In Regex.Matches(Body, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Fields.Add(New KeyValuePair(Of String, String)(Attr(m.Groups(1).Value, "name"), HttpUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        Return Fields
    End Function

    Private Shared Function Attr(ByVal Tag As String, ByVal Name As String) As String
        Dim m = Regex.Match(Tag, "\b" & Name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, HttpUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function
End Class

''' <summary>One browser on the site: its requests share a web session.</summary>
Public Class SiteClient
    Private Cookie As String = ""

    ''' <summary>GETs the page (e.g. "Users.aspx") with the query ("a=1&amp;b=2"), after the set-up if one is given.</summary>
    Public Function [Get](ByVal Page As String, Optional ByVal Query As String = "", Optional ByVal Setup As ISessionSetup = Nothing) As PageResponse
        Return Send(Page, Query, Nothing, Setup)
    End Function

    ''' <summary>POSTs the fields (name, value, name, value ...) to the page.</summary>
    Public Function Post(ByVal Page As String, ByVal Query As String, ByVal Fields As IEnumerable(Of KeyValuePair(Of String, String)), Optional ByVal Setup As ISessionSetup = Nothing) As PageResponse
        Dim Form As New StringBuilder
        For Each f In Fields
            If Form.Length > 0 Then Form.Append("&")
            Form.Append(HttpUtility.UrlEncode(f.Key)).Append("=").Append(HttpUtility.UrlEncode(f.Value))
        Next
        Return Send(Page, Query, Form.ToString(), Setup)
    End Function

    ''' <summary>
    ''' Posts the page's form back as a browser would, from the page as it last answered, with these fields
    ''' (name, value pairs) set or added: e.g. "btnSave.x", "1", "btnSave.y", "1" for a click on an image button.
    ''' </summary>
    Public Function PostBack(ByVal Page As String, ByVal Query As String, ByVal Previous As PageResponse, ByVal ParamArray NameValues() As String) As PageResponse
        Return PostBack(CType(Nothing, ISessionSetup), Page, Query, Previous, NameValues)
    End Function

    ''' <summary>The same postback after the set-up, e.g. once another user signed in to the web session.</summary>
    Public Function PostBack(ByVal Setup As ISessionSetup, ByVal Page As String, ByVal Query As String, ByVal Previous As PageResponse, ByVal ParamArray NameValues() As String) As PageResponse
        Dim Fields = Previous.FormFields()
        For i As Integer = 0 To NameValues.Length - 2 Step 2
            Dim Name = NameValues(i)
            Fields.RemoveAll(Function(f) f.Key = Name)
            Fields.Add(New KeyValuePair(Of String, String)(Name, NameValues(i + 1)))
        Next
        Return Post(Page, Query, Fields, Setup)
    End Function

    Private Function Send(ByVal Page As String, ByVal Query As String, ByVal Form As String, ByVal Setup As ISessionSetup) As PageResponse
        Dim Response As PageResponse
        Try
            Response = Site.Host.Process(Page, Query, Form, Cookie, Setup)
        Catch ex As AppDomainUnloadedException
            ' ASP.NET restarts the site when its bin changes (a new build): a new domain serves it, with new web sessions.
            Site.Restart()
            Cookie = ""
            Response = Site.Host.Process(Page, Query, Form, Cookie, Setup)
        End Try
        For Each c In Response.Cookies
            Cookie = If(Cookie = "", "", Cookie & "; ") & c.Split(";"c)(0)
        Next
        Return Response
    End Function
End Class

''' <summary>The site's application domain, made once for the test run.</summary>
Public NotInheritable Class Site
    Private Shared _host As PageHost

    ''' <summary>The repository's folder (the one that holds 003_PMS).</summary>
    Public Shared ReadOnly Property Root As String
        Get
            Dim Folder = Path.GetDirectoryName(AssemblyFile)
            Do Until Directory.Exists(Path.Combine(Folder, "003_PMS", "src"))
                Folder = Path.GetDirectoryName(Folder)
            Loop
            Return Folder
        End Get
    End Property

    ''' <summary>This assembly's file in its build folder (xunit may run a shadow copy).</summary>
    Private Shared ReadOnly Property AssemblyFile As String
        Get
            Return New Uri(GetType(Site).Assembly.CodeBase).LocalPath
        End Get
    End Property

    Friend Shared Sub Restart()
        SyncLock GetType(Site)
            _host = Nothing
        End SyncLock
    End Sub

    Friend Shared ReadOnly Property Host As PageHost
        Get
            SyncLock GetType(Site)
                If _host Is Nothing Then
                    ' Mono's ASP.NET compiles the VB markup with "vbnc", the stand-in in stubs/vbnc.
                    Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "vbnc") & ":" & Environment.GetEnvironmentVariable("PATH"))
                    Dim Physical = Path.Combine(Root, "003_PMS", "src") & Path.DirectorySeparatorChar
                    Dim Setup As New AppDomainSetup With {.ApplicationBase = Physical, .ConfigurationFile = Physical & "web.config", .PrivateBinPath = "bin", .PrivateBinPathProbe = "*"}
                    Dim Domain = AppDomain.CreateDomain("PMS site", Nothing, Setup)
                    ' The data ASP.NET's own hosting (ApplicationHost) gives a site's domain.
                    Dim Data = New String() {".appDomain", "*", ".appPath", Physical, ".appVPath", "/WebEditor/PMS", ".appId", "PMS", ".domainId", "PMS",
                                             ".hostingVirtualPath", "/WebEditor/PMS", ".hostingInstallDir", Path.GetDirectoryName(GetType(Object).Assembly.Location),
                                             ".:!MonoAspNetHostedApp!:.", "yes"}
                    For i As Integer = 0 To Data.Length - 2 Step 2
                        Domain.SetData(Data(i), Data(i + 1))
                    Next
                    _host = CType(Domain.CreateInstanceFromAndUnwrap(AssemblyFile, GetType(PageHost).FullName), PageHost)
                End If
                Return _host
            End SyncLock
        End Get
    End Property
End Class

''' <summary>Lives in the site's domain and hands each request to ASP.NET.</summary>
Public Class PageHost
    Inherits MarshalByRefObject

    Friend Shared ReadOnly Setups As New ConcurrentDictionary(Of HttpWorkerRequest, ISessionSetup)

    Public Sub New()
        ' The set-ups the tests send are of this assembly, which was loaded here from its own folder.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(s, e) If(e.Name = GetType(PageHost).Assembly.FullName, GetType(PageHost).Assembly, Nothing)
        GetType(ApplicationHost).GetMethod("SetHostingEnvironment", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        HttpApplication.RegisterModule(GetType(SetupModule))
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Process(ByVal Page As String, ByVal Query As String, ByVal Form As String, ByVal Cookie As String, ByVal Setup As ISessionSetup) As PageResponse
        Dim Output As New StringWriter
        Dim Worker As New Request(Page, Query, Output, Form, Cookie)
        If Setup IsNot Nothing Then Setups(Worker) = Setup
        HttpRuntime.ProcessRequest(Worker)
        Worker.Done.WaitOne(TimeSpan.FromMinutes(5))
        Setups.TryRemove(Worker, Nothing)
        Worker.Response.Body = Output.ToString()
        Worker.Response.Bytes = Worker.Sent.ToArray()
        Return Worker.Response
    End Function

    ''' <summary>Applies a request's set-up once its web session is there.</summary>
    Private Class SetupModule
        Implements IHttpModule

        Public Sub Init(ByVal App As HttpApplication) Implements IHttpModule.Init
            AddHandler App.PostAcquireRequestState,
                Sub(s, e)
                    Dim Context = CType(s, HttpApplication).Context
                    Dim Setup As ISessionSetup = Nothing
                    If Setups.TryRemove(CType(CType(Context, IServiceProvider).GetService(GetType(HttpWorkerRequest)), HttpWorkerRequest), Setup) Then Setup.Apply(Context)
                End Sub
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ''' <summary>A request as a browser sends it: GET, or POST of a form, with the session cookie.</summary>
    Private Class Request
        Inherits SimpleWorkerRequest

        Friend ReadOnly Response As New PageResponse With {.Status = 200}
        Friend ReadOnly Done As New ManualResetEvent(False)
        Friend ReadOnly Sent As New MemoryStream
        Private ReadOnly Body As Byte()
        Private ReadOnly Cookie As String

        Friend Sub New(ByVal Page As String, ByVal Query As String, ByVal Output As TextWriter, ByVal Form As String, ByVal Cookie As String)
            MyBase.New(Page, Query, Output)
            If Form IsNot Nothing Then Body = Encoding.UTF8.GetBytes(Form)
            Me.Cookie = Cookie
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(Body Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Select Case index
                Case HeaderCookie : Return If(Cookie = "", Nothing, Cookie)
                Case HeaderContentType : Return If(Body Is Nothing, Nothing, "application/x-www-form-urlencoded")
                Case HeaderContentLength : Return If(Body Is Nothing, Nothing, CStr(Body.Length))
            End Select
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            Response.Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            Response.Headers(name) = value
            If String.Equals(name, "Set-Cookie", StringComparison.OrdinalIgnoreCase) Then Response.Cookies.Add(value)
            If String.Equals(name, "Location", StringComparison.OrdinalIgnoreCase) Then Response.Location = value
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
            Sent.Write(data, 0, length)
            MyBase.SendResponseFromMemory(data, length)
        End Sub

        Public Overrides Sub EndOfRequest()
            Done.Set()
        End Sub
    End Class
End Class

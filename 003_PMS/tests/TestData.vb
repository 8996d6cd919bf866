' Objects the tests make in the stand-in's database (db/start must run): through a SmarTeam session of the
' test's own (the admin of SmTeam32.ini) as the program makes them, and rows of the product's plain tables
' (assignments, off days) by SQL with parameters.
Imports System.IO
Imports Npgsql
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Friend Module TestData
    Private _session As SmSession

    ''' <summary>A signed-in admin session of the tests' own.</summary>
    Friend ReadOnly Property Session As SmSession
        Get
            If _session Is Nothing Then
                Dim Engine As New SmEngine
                Engine.Init("SmTeam32.ini")
                _session = Engine.CreateSession("PMS.Tests", Engine.ConfigurationName)
                _session.OpenDatabaseConnection(Engine.Databases(0).Alias, "", True)
                If Not _session.UserLogin("admin", "admin") Then Throw New InvalidOperationException("admin does not sign in")
            End If
            Return _session
        End Get
    End Property

    Friend Function ClassId(ByVal ClassName As String) As Integer
        Return Session.MetaInfo.SmClassByName(ClassName).ClassId
    End Function

    ''' <summary>A name no other test run used, e.g. "t1a2b3c".</summary>
    Friend Function Unique(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Function Quiet() As ISmBehavior
        Dim b = Session.ObjectStore.DefaultBehavior.Clone()
        b.CheckAuthorization = False
        b.InvokeScripts = False
        Return b
    End Function

    ''' <summary>Adds an object of the class with the attributes (name, value, name, value ...).</summary>
    Friend Function Add(ByVal ClassName As String, ByVal ParamArray NameValues() As Object) As ISmObject
        Dim o = Session.ObjectStore.NewObject(ClassId(ClassName))
        o.AddAllAttributes()
        o.FillDefaults()
        For i As Integer = 0 To NameValues.Length - 2 Step 2
            o.Data.Value(CStr(NameValues(i))) = NameValues(i + 1)
        Next
        o.InsertEx(Quiet())
        Return o
    End Function

    ''' <summary>Hangs the child under the parent in its tree (e.g. a task under a schedule).</summary>
    Friend Sub Hang(ByVal Parent As ISmObject, ByVal Child As ISmObject)
        Child.LinkToParentEx(0, Parent, Nothing, Quiet())
    End Sub

    ''' <summary>Links the two with the link class (e.g. a schedule to its project).</summary>
    Friend Sub Link(ByVal LinkClassName As String, ByVal Left As ISmObject, ByVal Right As ISmObject)
        Left.LinkOneLevelEx(ClassId(LinkClassName), Right, Nothing, Quiet())
    End Sub

    ''' <summary>The object as stored now.</summary>
    Friend Function Reread(ByVal o As ISmObject) As ISmObject
        Return Session.ObjectStore.RetrieveObject(o.ClassId, o.ObjectId)
    End Function

    ''' <summary>
    ''' A new user (password pw) allowed only the operations named, through a group of its own (none: no right at all),
    ''' signed in behind the passed licence check.
    ''' </summary>
    Friend Function SignedInUser(ByVal ParamArray Operations() As String) As SessionSetup
        Dim User = Add("Users", "LOGIN", Unique("u"), "FIRST_NAME", "Gus")
        Dim Group = Unique("g")
        Sql("update users set user_password = md5('pw') where object_id = @p0", User.ObjectId)
        Sql("insert into auth_groups (object_id, group_name) values (nextval('sm_object_id_seq'), @p0)", Group)
        Sql("insert into user_group select @p0, object_id from auth_groups where group_name = @p1", User.ObjectId, Group)
        Sql("insert into sm_operation_grant select o.operation_id, g.object_id from sm_operation o, auth_groups g where o.operation_name = any(@p0) and g.group_name = @p1", Operations, Group)
        Return SessionSetup.LicenseCheckPassed().SignIn(User.Data.ValueAsString("LOGIN"), "pw")
    End Function

    ''' <summary>An open connection to the stand-in's database (the connection string of SmTeam32.ini).</summary>
    Friend Function Connect() As NpgsqlConnection
        Dim Settings = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmTeam32.ini"))
        Dim Conn As New NpgsqlConnection(Settings.First(Function(l) l.StartsWith("ConnectionString=")).Substring(17))
        Conn.Open()
        Return Conn
    End Function

    ''' <summary>Runs a statement with values for @p0, @p1 ...</summary>
    Friend Sub Sql(ByVal Statement As String, ByVal ParamArray Values() As Object)
        Using Conn = Connect()
            Using Cmd As New NpgsqlCommand(Statement, Conn)
                For i As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("p" & i, Values(i))
                Next
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module

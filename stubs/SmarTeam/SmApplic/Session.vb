' Part of the SmarTeam stand-in: the session (ISmSession / SmSession) with its database connection,
' login against the USERS table, user data, security (operations granted to groups) and services.
Imports System.IO
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmSession
        Friend Db As SmDb
        Private ReadOnly _engine As SmEngine
        Private ReadOnly _applicationName As String
        Private ReadOnly _sessionName As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 15).ToUpperInvariant()
        Private _database As SmDatabase
        Private ReadOnly _metaInfo As ISmMetaInfo
        Private ReadOnly _objectStore As ISmObjectStore
        Private ReadOnly _userMetaInfo As New ISmUserMetaInfo
        Private ReadOnly _connection As SmDatabaseConnection
        Private ReadOnly _services As SmServices

        Friend Sub New(ByVal engine As SmEngine, ByVal applicationName As String)
            _engine = engine
            _applicationName = applicationName
            _metaInfo = New ISmMetaInfo(Me)
            _objectStore = New ISmObjectStore(Me)
            _connection = New SmDatabaseConnection(Me)
            _services = New SmServices(Me)
        End Sub

        Public ReadOnly Property Engine As SmEngine
            Get
                Return _engine
            End Get
        End Property

        ''' <summary>Opens the connection to the engine's database with that alias.</summary>
        Public Sub OpenDatabaseConnection(ByVal databaseAlias As String, ByVal password As String, ByVal exclusive As Boolean)
            For Each d In _engine.Databases.List
                If String.Equals(d.Alias, databaseAlias, StringComparison.OrdinalIgnoreCase) Then
                    _database = d
                    Db = New SmDb(d.ConnectionString)
                    Return
                End If
            Next
            Throw New ArgumentException("No database " & databaseAlias & " in the settings.")
        End Sub

        Friend Sub CloseConnection()
            Db = Nothing
        End Sub

        ''' <summary>Logs the user in when the login and password match a row of USERS.</summary>
        Public Function UserLogin(ByVal login As String, ByVal password As String) As Boolean
            Dim rows = Db.Query("select class_id, object_id from users where login = @p0 and user_password = md5(@p1)", login, If(password, ""))
            If rows.RecordCount = 0 Then Return False
            _userMetaInfo.User = ObjectStore.RetrieveObject(CInt(rows.Value("CLASS_ID", 0)), CInt(rows.Value("OBJECT_ID", 0)))
            Return True
        End Function

        Public ReadOnly Property Database As SmDatabase
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property DatabaseConnection As SmDatabaseConnection
            Get
                Return _connection
            End Get
        End Property

        Public ReadOnly Property MetaInfo As ISmMetaInfo
            Get
                Return _metaInfo
            End Get
        End Property

        Public ReadOnly Property ObjectStore As ISmObjectStore
            Get
                Return _objectStore
            End Get
        End Property

        Public ReadOnly Property UserMetaInfo As ISmUserMetaInfo
            Get
                Return _userMetaInfo
            End Get
        End Property

        Public ReadOnly Property GlobalData As New SmGlobalData

        Public ReadOnly Property SmSecurity As New ISmSecurity(Me)

        Public ReadOnly Property Config As New SmConfig(Me)

        Public ReadOnly Property Services As SmServices
            Get
                Return _services
            End Get
        End Property

        Public Function GetService(ByVal progId As String) As Object
            Return _services.Item(progId)
        End Function

        Public ReadOnly Property ApplicationName As String
            Get
                Return _applicationName
            End Get
        End Property

        ''' <summary>A name of its own for each session (the product keys its work tables by it).</summary>
        Public ReadOnly Property SessionName As String
            Get
                Return _sessionName
            End Get
        End Property

        Public ReadOnly Property USID As String
            Get
                Return _sessionName
            End Get
        End Property

        Public ReadOnly Property DefaultLanguage As String
            Get
                Return _engine.Setting("Language", "English")
            End Get
        End Property
    End Class

    Partial Public Class SmSession
        Inherits ISmSession

        Friend Sub New(ByVal engine As SmEngine, ByVal applicationName As String)
            MyBase.New(engine, applicationName)
        End Sub
    End Class

    ''' <summary>Hands the code's SQL to the database (its Oracle forms rewritten, see OracleSql), each statement on its own.</summary>
    Partial Public Class ISmDatabaseConnection
        Private ReadOnly Session As ISmSession
        Private ReadOnly Cursors As New Dictionary(Of Long, SmRecordList)

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        ''' <summary>Runs the statement; a failure raises an error.</summary>
        Public Sub ExecSQL(ByVal sql As String)
            Session.Db.Exec(sql)
        End Sub

        ''' <summary>Runs the statement and says how it went (see DatabaseOperationResultEnum).</summary>
        Public Function ExecSQL3(ByVal sql As String) As DatabaseOperationResultEnum
            If String.IsNullOrEmpty(sql) Then Return CType(5, DatabaseOperationResultEnum)
            Try
                Session.Db.Exec(sql)
                Return DatabaseOperationResultEnum.Success
            Catch ex As Npgsql.PostgresException
                Trace.WriteLine("ExecSQL3: " & ex.Message & " in: " & sql)
                Select Case ex.SqlState
                    Case "23505" : Return DatabaseOperationResultEnum.DuplicateRecord
                    Case "23503" : Return DatabaseOperationResultEnum.InvalidReference
                    Case "57014" : Return DatabaseOperationResultEnum.Cancel
                    Case Else : Return CType(5, DatabaseOperationResultEnum)
                End Select
            End Try
        End Function

        ''' <summary>Every statement is committed as it runs, so there is nothing left to commit.</summary>
        Public Sub TransactionCommit()
        End Sub

        ''' <summary>Runs a select (its values for @p0, @p1 ... in parameters) and keeps its rows under queryId for AppendRecordFromDBCursor.</summary>
        Public Sub OpenQuery(ByVal sql As String, ByVal parameters As Object, ByVal selectMode As SelectModeEnum, ByRef queryId As Long)
            Dim rows = Session.Db.Query(sql, If(TryCast(parameters, Object()), New Object() {}))
            SyncLock Cursors
                queryId = Cursors.Count + 1
                Cursors(queryId) = rows
            End SyncLock
        End Sub

        Public Sub GoFirstQueryRecord(ByVal queryId As Long)
        End Sub

        ''' <summary>Adds the query's rows to the list (its headers too, when it has none).</summary>
        Public Sub AppendRecordFromDBCursor(ByVal queryId As Long, ByVal recordList As ISmRecordList)
            Dim rows As SmRecordList
            SyncLock Cursors
                rows = Cursors(queryId)
            End SyncLock
            For i As Integer = 0 To rows.RecordCount - 1
                Dim r As Integer = recordList.AddRecord()
                For Each h In rows.HeaderSet.List
                    recordList.Value(h.Name, r) = rows.Value(h.Name, i)
                Next
            Next
        End Sub
    End Class

    Partial Public Class SmDatabaseConnection
        Inherits ISmDatabaseConnection

        Friend Sub New(ByVal session As ISmSession)
            MyBase.New(session)
        End Sub
    End Class

    ''' <summary>The logged-in user.</summary>
    Partial Public Class ISmUserMetaInfo
        Public Property User As ISmObject

        Public ReadOnly Property UserId As Integer
            Get
                Return User.ObjectId
            End Get
        End Property

        Public ReadOnly Property UserLogin As String
            Get
                Return User.Data.ValueAsString("LOGIN")
            End Get
        End Property

        Public ReadOnly Property UserAdmin As Boolean
            Get
                Return User.Data.ValueAsBoolean("USER_ADMIN")
            End Get
        End Property

        Public Function GetUserObject(ByVal classId As Integer, ByVal objectId As Integer) As ISmObject
            Return User.ObjectStore.RetrieveObject(classId, objectId)
        End Function
    End Class

    Partial Public Class SmConfig
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        ''' <summary>The setting HomeDirectory, else the folder of the settings file.</summary>
        Public ReadOnly Property HomeDirectory As String
            Get
                Return Session.Engine.Setting("HomeDirectory", Session.Engine.SettingsFolder)
            End Get
        End Property
    End Class

    ''' <summary>The services a session hands out by ProgId.</summary>
    Partial Public Class SmServices
        Private ReadOnly Session As ISmSession
        Private ReadOnly Made As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Default Public ReadOnly Property Item(ByVal progId As String) As Object
            Get
                SyncLock Made
                    Dim s As Object = Nothing
                    If Not Made.TryGetValue(progId, s) Then
                        Select Case progId.ToUpperInvariant()
                            Case "SMUTIL.SMSESSIONUTIL"
                                s = New SmUtil.SmSessionUtil(Session)
                            Case "SMARTFLOW.SMFLOWSTORE"
                                s = New SmartFlow.SmFlowStore(Session)
                            Case "SMGUISRV.SMCOMMONGUI"
                                s = New SmGUISrv.SmCommonGUI(Session)
                            Case Else
                                Throw New ArgumentException("No service " & progId & ".")
                        End Select
                        Made(progId) = s
                    End If
                    Return s
                End SyncLock
            End Get
        End Property
    End Class

    ''' <summary>Who may do what: an admin user everything, others the operations granted to their groups.</summary>
    Partial Public Class ISmSecurity
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public Function IsOperationAllowed(ByVal operationId As Integer, ByVal obj As ISmObject) As Boolean
            If Session.UserMetaInfo.UserAdmin Then Return True
            Dim rows = Session.Db.Query("select o.class_id from sm_operation o, sm_operation_grant g, user_group u" &
                                        " where o.operation_id = @p0 and g.operation_id = o.operation_id" &
                                        " and g.grp_object_id = u.grp_object_id and u.usr_object_id = @p1", operationId, Session.UserMetaInfo.UserId)
            For i As Integer = 0 To rows.RecordCount - 1
                Dim cls = rows.Value("CLASS_ID", i)
                If cls Is Nothing OrElse obj Is Nothing OrElse Session.MetaInfo.IsKindOf(obj.ClassId, CInt(cls)) Then Return True
            Next
            Return False
        End Function

        Public Function GetAllUsers() As ISmUsers
            Dim users As New ISmUsers
            Dim rows = Session.Db.Query("select object_id, login from users order by object_id")
            For i As Integer = 0 To rows.RecordCount - 1
                users.List.Add(New ISmUser(Session, CInt(rows.Value("OBJECT_ID", i)), CStr(rows.Value("LOGIN", i))))
            Next
            Return users
        End Function
    End Class

    Partial Public Class ISmUsers
        Friend ReadOnly List As New List(Of ISmUser)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmUser
            Get
                Return List(index)
            End Get
        End Property

        ''' <summary>The index of the user with that object id, or -1.</summary>
        Public Function IndexOfById(ByVal userId As Integer) As Integer
            Return List.FindIndex(Function(u) u.ObjectId = userId)
        End Function
    End Class

    Partial Public Class ISmUser
        Private ReadOnly Session As ISmSession
        Public ReadOnly Property ObjectId As Integer
        Public ReadOnly Property Login As String

        Friend Sub New(ByVal session As ISmSession, ByVal objectId As Integer, ByVal login As String)
            Me.Session = session
            Me.ObjectId = objectId
            Me.Login = login
        End Sub

        ''' <summary>The groups the user belongs to.</summary>
        Public Function GetGlobalGroups() As ISmGroups
            Dim groups As New ISmGroups
            Dim rows = Session.Db.Query("select a.group_name from auth_groups a, user_group u where u.grp_object_id = a.object_id" &
                                        " and u.usr_object_id = @p0 order by a.group_name", ObjectId)
            For i As Integer = 0 To rows.RecordCount - 1
                groups.List.Add(New ISmGroup With {.Name = CStr(rows.Value("GROUP_NAME", i))})
            Next
            Return groups
        End Function
    End Class

    Partial Public Class ISmGroups
        Friend ReadOnly List As New List(Of ISmGroup)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmGroup
            Get
                Return List(index)
            End Get
        End Property
    End Class

    Partial Public Class ISmGroup
        Public Property Name As String
    End Class

End Namespace

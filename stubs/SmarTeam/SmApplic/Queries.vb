' Part of the SmarTeam stand-in: queries. ISmSimpleQuery runs the code's SQL text (see OracleSql) and keeps
' the rows (QueryResult); ISmQueryDefinition names classes by role ("S" objects, "L" links, any
' other alias for a query of its own), attributes to select and conditions; ISmQuery runs a
' definition over its first role's class.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmSimpleQuery
        Private ReadOnly Session As ISmSession
        Private ReadOnly _result As New SmRecordList

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public Property SelectStatement As String
        Public Property RunQueryMode As RunQueryModeEnum = RunQueryModeEnum.QueryDatabase
        Public Property SelectMode As SelectModeEnum
        ''' <summary>-1: no limit.</summary>
        Public Property MaxSelectedRecords As Integer = -1

        Public ReadOnly Property QueryResult As SmRecordList
            Get
                Return _result
            End Get
        End Property

        ''' <summary>Runs SelectStatement on the database; its rows replace QueryResult's.</summary>
        Public Sub Run()
            Session.Db.Fill(_result, SelectStatement, New Object() {}, MaxSelectedRecords)
        End Sub
    End Class

    Partial Public Class ISmQueryDefinition
        Public ReadOnly Property Roles As New ISmQueryRoles
        Public ReadOnly Property [Select] As New ISmQueryResultAttributes
        Public ReadOnly Property Where As New ISmQueryConditions
        Public Property MaxBlobSize As Integer

        ''' <summary>The class id given for the role (0 when the role is not given).</summary>
        Friend Function RoleClassId(ByVal roleAlias As String) As Integer
            For Each r In Roles.List
                If String.Equals(r.Item2, roleAlias, StringComparison.OrdinalIgnoreCase) Then Return r.Item1
            Next
            Return 0
        End Function
    End Class

    Partial Public Class ISmQueryRoles
        Friend ReadOnly List As New List(Of Tuple(Of Integer, String))

        Public Sub Add(ByVal classId As Integer, ByVal roleAlias As String)
            List.Add(Tuple.Create(classId, roleAlias))
        End Sub
    End Class

    ''' <summary>The attributes to select. The stand-in always gives whole rows, so these only name what the caller reads.</summary>
    Partial Public Class ISmQueryResultAttributes
        Friend ReadOnly List As New List(Of Tuple(Of String, String))

        Public Sub Add(ByVal attributeName As String, ByVal roleAlias As String, Optional ByVal distinct As Boolean = False)
            List.Add(Tuple.Create(attributeName, roleAlias))
        End Sub
    End Class

    Partial Public Class ISmQueryConditions
        Friend ReadOnly List As New List(Of Tuple(Of String, String, String, Object))

        ''' <summary>A condition: attribute, comparison operator ("=", "<", "like" ...) and value; joined to the previous one by conjunction ("" or "AND": and, "OR": or).</summary>
        Public Sub Add(ByVal conjunction As String, ByVal attributeName As String, ByVal comparison As String, ByVal value As Object, ByVal negate As Boolean, ByVal roleAlias As String)
            List.Add(Tuple.Create(If(String.Equals(conjunction, "OR", StringComparison.OrdinalIgnoreCase), "OR", "AND"), attributeName, comparison, value))
        End Sub
    End Class

    Partial Public Class ISmQuery
        Private ReadOnly Session As ISmSession
        Private ReadOnly _result As New SmRecordList

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public ReadOnly Property QueryDefinition As New ISmQueryDefinition

        Public ReadOnly Property QueryResult As SmRecordList
            Get
                Return _result
            End Get
        End Property

        ''' <summary>Selects the objects of the first role's class (and its subclasses) that meet the conditions, as rows of QueryResult.</summary>
        Public Sub RunEx(ByVal behavior As ISmBehavior)
            Dim classId As Integer = QueryDefinition.Roles.List(0).Item1
            Dim cls = Session.MetaInfo.SmClass(classId)
            Dim cols = Session.Db.Columns(cls.TableName)
            Dim args As New List(Of Object) From {Session.MetaInfo.Family(classId).ToArray()}
            Dim sql = "select * from " & cls.TableName & " where class_id = any (@p0)"
            Dim first = True
            For Each c In QueryDefinition.Where.List
                sql &= If(first, " and (", " " & c.Item1 & " ") & c.Item2 & " " & c.Item3 & " @p" & args.Count
                args.Add(SmDb.ToColumn(c.Item4, cols(c.Item2)))
                first = False
            Next
            If Not first Then sql &= ")"
            Session.Db.Fill(_result, sql & " order by object_id", args.ToArray())
        End Sub
    End Class

End Namespace

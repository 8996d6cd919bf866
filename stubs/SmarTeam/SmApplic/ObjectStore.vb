' Part of the SmarTeam stand-in: the object store (ISmObjectStore) that makes, finds and queries
' objects, with behaviours, sequences (table sm_sequence) and lookups (lookup classes' tables).
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmObjectStore
        Friend ReadOnly Session As ISmSession
        Private ReadOnly _defaultBehavior As New ISmBehavior

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public ReadOnly Property DefaultBehavior As ISmBehavior
            Get
                Return _defaultBehavior
            End Get
        End Property

        ''' <summary>A new object of the class, not yet in the database.</summary>
        Public Function NewObject(ByVal classId As Integer) As ISmObject
            Dim obj As New ISmObject(Session, CShort(classId), 0)
            obj.Data.Value("CLASS_ID") = CShort(classId)
            obj.Data.Dirty.Clear()
            Return obj
        End Function

        ''' <summary>The object with its data from its class's table, or Nothing when there is no such row.</summary>
        Public Function RetrieveObject(ByVal classId As Integer, ByVal objectId As Integer) As ISmObject
            Dim cls = Session.MetaInfo.SmClass(classId)
            If cls Is Nothing Then Return Nothing
            Dim rows = Session.Db.Query("select * from " & cls.TableName & " where object_id = @p0", objectId)
            If rows.RecordCount = 0 Then Return Nothing
            Dim actual As Integer = classId
            If rows.Headers.HeaderExists("CLASS_ID") AndAlso rows.Value("CLASS_ID", 0) IsNot Nothing Then actual = CInt(rows.Value("CLASS_ID", 0))
            Dim obj As New ISmObject(Session, CShort(actual), objectId)
            obj.SetData(rows)
            Return obj
        End Function

        ''' <summary>An object made from a record that holds at least CLASS_ID and OBJECT_ID; its other values count as set.</summary>
        Public Function ObjectFromData(ByVal record As ISmRecordList, Optional ByVal copy As Boolean = True) As ISmObject
            ' copy is ignored in this stub: the values are read from the record's first row into a
            ' new object whatever its value.
            Dim obj As New ISmObject(Session, CShort(record.Value("CLASS_ID", 0)), CInt(record.Value("OBJECT_ID", 0)))
            For Each h In record.HeaderSet.List
                obj.Data.Value(h.Name) = record.Value(h.Name, 0)
            Next
            obj.Data.Dirty.Remove("CLASS_ID")
            obj.Data.Dirty.Remove("OBJECT_ID")
            Return obj
        End Function

        Public Function ObjectsFromData(ByVal list As ISmRecordList, Optional ByVal copy As Boolean = True) As ISmObjects
            Dim objs As New ISmObjects
            For i As Integer = 0 To list.RecordCount - 1
                objs.Add(ObjectFromData(list.GetRecord(i), copy))
            Next
            Return objs
        End Function

        Public Function NewObjects() As ISmObjects
            Return New ISmObjects
        End Function

        Public Function NewQuery() As ISmQuery
            Return New ISmQuery(Session)
        End Function

        Public Function NewQueryDefinition() As ISmQueryDefinition
            Return New ISmQueryDefinition
        End Function

        Public Function NewSimpleQuery() As ISmSimpleQuery
            Return New ISmSimpleQuery(Session)
        End Function

        Public ReadOnly Property Sequences As ISmSequences
            Get
                Return New ISmSequences(Session)
            End Get
        End Property

        ''' <summary>The link classes that may join the two objects (either way round).</summary>
        Public Function GetPossibleLinkClassesBetweenObjects(ByVal object1 As ISmObject, ByVal object2 As ISmObject, ByVal direction As LinkQueryDirectionEnum) As ISmClasses
            Dim result As New ISmClasses
            Dim meta = Session.MetaInfo
            ' direction is ignored in this stub: link classes are looked up with each object on
            ' side 1 in turn, and those found the second time are added only if not already
            ' listed.
            Dim ids = meta.LinkClassesBetween(object1.ClassId, object2.ClassId, Nothing)
            ids.AddRange(meta.LinkClassesBetween(object2.ClassId, object1.ClassId, Nothing).Except(ids))
            For Each id In ids
                result.List.Add(meta.SmClass(id))
            Next
            Return result
        End Function

        ''' <summary>The links of the link class between the two objects, in either direction.</summary>
        Public Function RetrieveGeneralLinks(ByVal linkClassId As Integer, ByVal classId1 As Integer, ByVal objectId1 As Integer, ByVal classId2 As Integer, ByVal objectId2 As Integer) As ISmObjects
            Dim result As New ISmObjects
            Dim one = RetrieveObject(classId1, objectId1)
            If one Is Nothing Then Return result
            For Each pair In one.Related(linkClassId, 0, Nothing, 0)
                If pair.Other.ObjectId = objectId2 AndAlso Session.MetaInfo.IsKindOf(pair.Other.ClassId, classId2) Then result.Add(pair.Link)
            Next
            Return result
        End Function

        Public Function GetLookUpList(ByVal classId As Integer) As ISmLookUpObjects
            Dim list As New ISmLookUpObjects
            Dim cls = Session.MetaInfo.SmClass(classId)
            Dim cols = Session.Db.Columns(cls.TableName)
            Dim sql = "select * from " & cls.TableName
            If cols.ContainsKey("CLASS_ID") Then sql &= " where class_id = any (@p0)"
            sql &= If(cols.ContainsKey("VALUE_ORDER"), " order by value_order, object_id", " order by object_id")
            Dim rows = Session.Db.Query(sql, Session.MetaInfo.Family(classId).ToArray())
            Dim uniqueCol = If(cols.ContainsKey("TDM_NAME"), "TDM_NAME", "DESCRIPTION")
            Dim displayCol = If(cols.ContainsKey("DESCRIPTION"), "DESCRIPTION", "TDM_NAME")
            For i As Integer = 0 To rows.RecordCount - 1
                Dim l As New ISmLookUpObject With {.Id = CInt(rows.Value("OBJECT_ID", i)), .UniqueName = rows.ValueAsString(uniqueCol, i), .DisplayName = rows.ValueAsString(displayCol, i)}
                If l.DisplayName Is Nothing Then l.DisplayName = l.UniqueName
                list.List.Add(l)
            Next
            Return list
        End Function

        ''' <summary>The lookup value of the class with that unique name, or Nothing.</summary>
        Public Function GetSmLookUpByUniqueName(ByVal classId As Integer, ByVal uniqueName As String) As ISmLookUpObject
            Return GetLookUpList(classId).ItemByUniqueName(uniqueName)
        End Function
    End Class

    ''' <summary>How an operation behaves; the stand-in keeps the settings and asks no questions.</summary>
    Partial Public Class ISmBehavior
        Public Property ConfirmOperations As ConfirmOperationEnum = ConfirmOperationEnum.ConfirmAll
        Public Property CheckAuthorization As Boolean = True
        Public Property InvokeScripts As Boolean = True
        Public Property ViewObjectAuthorization As ViewObjectAuthorizationEnum
        Public Property CheckLinksOnDelete As CheckLinksOnDeleteEnum

        Public Function Clone() As ISmBehavior
            Return DirectCast(MemberwiseClone(), ISmBehavior)
        End Function
    End Class

    Partial Public Class ISmSequences
        Private ReadOnly Session As ISmSession

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        ''' <summary>The sequence of that name (a row of sm_sequence), or Nothing.</summary>
        Public Function ItemByName(ByVal name As String) As ISmSequence
            If Session.Db.Scalar("select 1 from sm_sequence where sequence_name = @p0", name) Is Nothing Then Return Nothing
            Return New ISmSequence(Session, name)
        End Function
    End Class

    Partial Public Class ISmSequence
        Private ReadOnly Session As ISmSession
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal session As ISmSession, ByVal name As String)
            Me.Session = session
            Me.Name = name
        End Sub

        ''' <summary>Adds one to the sequence in the database and returns the new value.</summary>
        Public Function IncrementGlobal() As Integer
            Return CInt(Session.Db.Scalar("update sm_sequence set current_value = current_value + 1 where sequence_name = @p0 returning current_value", Name))
        End Function
    End Class

    Partial Public Class ISmLookUpObject
        Public Property Id As Integer
        Public Property UniqueName As String
        Public Property DisplayName As String
    End Class

    Partial Public Class ISmLookUpObjects
        Friend ReadOnly List As New List(Of ISmLookUpObject)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>The lookup value with that id (the value an attribute holds), or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal id As Integer) As ISmLookUpObject
            Get
                Return List.Find(Function(l) l.Id = id)
            End Get
        End Property

        Public Function ItemByUniqueName(ByVal uniqueName As String) As ISmLookUpObject
            Return List.Find(Function(l) String.Equals(l.UniqueName, uniqueName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace

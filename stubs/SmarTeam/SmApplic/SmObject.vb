' Part of the SmarTeam stand-in: objects (ISmObject) and collections of them. An object is a row of
' its class's table; a link is a row of its link class's table, side 1 (CLASS_ID1 / OBJECT_ID1 or
' PAR_CLASS_ID / PAR_OBJECT_ID) being the parent or left object, side 2 (CLASS_ID2 / OBJECT_ID2 or
' SON_CLASS_ID / SON_OBJECT_ID) the child or right one. Tree links are those of hierarchical link classes.
' An attribute that the class's table lacks is written to the table of a super class that has it (by OBJECT_ID).
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmObject
        Friend ReadOnly Session As ISmSession
        Private _classId As Short
        Private _objectId As Integer
        Private _data As New SmRecord

        Friend Sub New(ByVal session As ISmSession, ByVal classId As Short, ByVal objectId As Integer)
            Me.Session = session
            _classId = classId
            _objectId = objectId
        End Sub

        Public ReadOnly Property ClassId As Short
            Get
                Return _classId
            End Get
        End Property

        Public ReadOnly Property ObjectId As Integer
            Get
                Return _objectId
            End Get
        End Property

        Public ReadOnly Property Data As SmRecord
            Get
                Return _data
            End Get
        End Property

        Default Public Property Value(ByVal name As String) As Object
            Get
                Return _data.Value(name)
            End Get
            Set(ByVal v As Object)
                _data.Value(name) = v
            End Set
        End Property

        Public ReadOnly Property SmClass As ISmClass
            Get
                Return Session.MetaInfo.SmClass(_classId)
            End Get
        End Property

        Public ReadOnly Property ObjectStore As ISmObjectStore
            Get
                Return Session.ObjectStore
            End Get
        End Property

        Public ReadOnly Property Attributes As ISmClassAttributes
            Get
                Return SmClass.Attributes
            End Get
        End Property

        Private ReadOnly Property Table As String
            Get
                Return SmClass.TableName
            End Get
        End Property

        ''' <summary>Takes the first row of the list as the object's data (as read from the database).</summary>
        Friend Sub SetData(ByVal rows As ISmRecordList)
            Dim rec As New SmRecord
            rec.HeaderSet = rows.HeaderSet
            If rows.RecordCount > 0 Then rec.Rows.Add(rows.Rows(0))
            _data = rec
        End Sub

        ''' <summary>Adds a header for each of the class's attributes that the data lacks.</summary>
        Public Sub AddAllAttributes()
            For Each col In Session.Db.Columns(Table).Keys
                If Not _data.Headers.HeaderExists(col) Then _data.AddHeader(col, -1, SmDataTypesEnum.dtString)
            Next
        End Sub

        ''' <summary>
        ''' Gives each empty attribute of the data its column default; a new object's REVISION is the first
        ''' revision, "a", and its STATE the state "New". (Columns without a header get their defaults at insert.)
        ''' </summary>
        Public Sub FillDefaults()
            Dim defs = Session.Db.Query("select upper(column_name) column_name, column_default from information_schema.columns" &
                                        " where table_name = lower(@p0) and table_schema = any (current_schemas(false))" &
                                        " and column_default is not null and column_default not like 'nextval(%'", Table)
            If defs.RecordCount > 0 Then
                Dim values = Session.Db.Query("select " & String.Join(", ", Enumerable.Range(0, defs.RecordCount).Select(Function(i) CStr(defs.Value("COLUMN_DEFAULT", i)) & " as " & CStr(defs.Value("COLUMN_NAME", i)))))
                For i As Integer = 0 To defs.RecordCount - 1
                    Dim name = CStr(defs.Value("COLUMN_NAME", i))
                    If _data.Headers.HeaderExists(name) AndAlso ISmRecordList.IsEmpty(_data.Value(name)) Then _data.Value(name) = values.ValueByIndex(i, 0)
                Next
            End If
            If _data.Headers.HeaderExists("REVISION") AndAlso ISmRecordList.IsEmpty(_data.Value("REVISION")) Then _data.Value("REVISION") = "a"
            If _data.Headers.HeaderExists("STATE") AndAlso ISmRecordList.IsEmpty(_data.Value("STATE")) Then
                _data.Value("STATE") = Session.Db.Scalar("select object_id from state where tdm_name = 'New'")
            End If
        End Sub

        ''' <summary>Reads the object's row again.</summary>
        Public Sub Retrieve()
            Dim fresh = Session.ObjectStore.RetrieveObject(_classId, _objectId)
            If fresh Is Nothing Then Throw New InvalidOperationException("Object " & _objectId & " of class " & _classId & " does not exist.")
            _classId = fresh.ClassId
            _data = fresh.Data
        End Sub

        Public Function Clone() As ISmObject
            Dim copy As New ISmObject(Session, _classId, _objectId)
            copy._data.Copy(_data)
            copy._data.Dirty.UnionWith(_data.Dirty)
            Return copy
        End Function

        ''' <summary>Inserts the object as a new row (with a new OBJECT_ID) and reads the row back.</summary>
        Public Sub InsertEx(ByVal behavior As ISmBehavior)
            _objectId = CInt(Session.Db.Scalar("select nextval('sm_object_id_seq')::integer"))
            _data.Value("CLASS_ID") = _classId
            _data.Value("OBJECT_ID") = _objectId
            Dim cols = Session.Db.Columns(Table)
            Dim names As New List(Of String), args As New List(Of Object)
            For Each h In _data.HeaderSet.List
                Dim v = _data.Value(h.Name)
                If cols.ContainsKey(h.Name) AndAlso Not ISmRecordList.IsEmpty(v) AndAlso Not names.Contains(h.Name) Then
                    names.Add(h.Name)
                    args.Add(SmDb.ToColumn(v, cols(h.Name)))
                End If
            Next
            Session.Db.Exec("insert into " & Table & " (" & String.Join(", ", names) & ") values (" &
                            String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)) & ")", args.ToArray())
            WriteInherited(_data.HeaderSet.List.Select(Function(h) h.Name).Where(Function(n) Not ISmRecordList.IsEmpty(_data.Value(n))))
            Retrieve()
        End Sub

        ''' <summary>Writes the values set since the object was read.</summary>
        Public Sub UpdateEx(ByVal behavior As ISmBehavior)
            Dim cols = Session.Db.Columns(Table)
            Dim sets As New List(Of String), args As New List(Of Object)
            For Each name In _data.Dirty
                If cols.ContainsKey(name) AndAlso name <> "OBJECT_ID" AndAlso name <> "CLASS_ID" Then
                    sets.Add(name & " = @p" & args.Count)
                    args.Add(SmDb.ToColumn(_data.Value(name), cols(name)))
                End If
            Next
            If sets.Count > 0 Then
                args.Add(_objectId)
                Session.Db.Exec("update " & Table & " set " & String.Join(", ", sets) & " where object_id = @p" & (args.Count - 1), args.ToArray())
            End If
            WriteInherited(_data.Dirty)
            _data.Dirty.Clear()
        End Sub

        ''' <summary>Writes the attributes that the class's table lacks to the super classes' tables that have them
        ''' (a schedule's CN_COMMENT_ISSUE: tn_schedule shows the schedule's own columns of tn_pms).</summary>
        Private Sub WriteInherited(ByVal names As IEnumerable(Of String))
            Dim own = Session.Db.Columns(Table)
            Dim cls As ISmClass = SmClass
            While cls.SuperClassId <> 0
                cls = Session.MetaInfo.SmClass(cls.SuperClassId)
                Dim cols = Session.Db.Columns(cls.TableName)
                For Each name In names.Where(Function(n) cols.ContainsKey(n) AndAlso Not own.ContainsKey(n)).ToList()
                    Session.Db.Exec("update " & cls.TableName & " set " & name & " = @p0 where object_id = @p1", SmDb.ToColumn(_data.Value(name), cols(name)), _objectId)
                Next
            End While
        End Sub

        ''' <summary>Deletes the object and every link to it.</summary>
        Public Sub DeleteEx(ByVal behavior As ISmBehavior)
            For Each pair In Related(0, 0, Nothing, 0)
                pair.Link.DeleteRow()
            Next
            DeleteRow()
        End Sub

        Friend Sub DeleteRow()
            Session.Db.Exec("delete from " & Table & " where object_id = @p0", _objectId)
        End Sub

        ''' <summary>Deletes the objects hung under this one (and theirs, down the tree).</summary>
        Public Sub DeleteChildrenEx(ByVal linkClassId As Integer, ByVal behavior As ISmBehavior)
            For Each pair In Related(linkClassId, 1, True, 0)
                pair.Other.DeleteChildrenEx(linkClassId, behavior)
                pair.Other.DeleteEx(behavior)
            Next
        End Sub

        ''' <summary>Removes the object from the projects it was added to (its plain links as side 2).</summary>
        Public Sub RemoveFromDesktopEx(ByVal behavior As ISmBehavior)
            For Each pair In Related(0, 2, False, 0)
                pair.Link.DeleteRow()
            Next
        End Sub

        ''' <summary>Links the other object to this one (this one side 1, unless only the other way round fits the link rules) and returns the link.</summary>
        Public Function LinkOneLevelEx(ByVal linkClassId As Integer, ByVal other As ISmObject, ByVal linkData As Object, ByVal behavior As ISmBehavior) As ISmObject
            Dim meta = Session.MetaInfo
            If linkClassId = 0 Then
                Dim ids = meta.LinkClassesBetween(_classId, other.ClassId, False)
                If ids.Count = 0 Then
                    ids = meta.LinkClassesBetween(other.ClassId, _classId, False)
                    If ids.Count = 0 Then Throw New InvalidOperationException("No link class joins classes " & _classId & " and " & other.ClassId & ".")
                    Return other.MakeLink(ids(0), Me, linkData)
                End If
                Return MakeLink(ids(0), other, linkData)
            End If
            If meta.LinkClassesBetween(_classId, other.ClassId, Nothing).Contains(linkClassId) OrElse
               Not meta.LinkClassesBetween(other.ClassId, _classId, Nothing).Contains(linkClassId) Then
                Return MakeLink(linkClassId, other, linkData)
            End If
            Return other.MakeLink(linkClassId, Me, linkData)
        End Function

        ''' <summary>Hangs this object under the parent through the tree link class (0: the one the link rules give).</summary>
        Public Function LinkToParentEx(ByVal linkClassId As Integer, ByVal parent As ISmObject, ByVal linkData As Object, ByVal behavior As ISmBehavior) As ISmObject
            If linkClassId = 0 Then
                Dim ids = Session.MetaInfo.LinkClassesBetween(parent.ClassId, _classId, True)
                If ids.Count = 0 Then Throw New InvalidOperationException("No tree link class joins classes " & parent.ClassId & " and " & _classId & ".")
                linkClassId = ids(0)
            End If
            Return parent.MakeLink(linkClassId, Me, linkData)
        End Function

        ''' <summary>Adds the object to the project: inserts it if it is new and links it to the project (rel: the link; added: the object).</summary>
        Public Sub AddToDesktopEx(ByVal project As ISmObject, ByVal linkClassId As Integer, ByVal behavior As ISmBehavior, ByRef rel As ISmObject, ByRef added As ISmObject)
            If _objectId = 0 Then InsertEx(behavior)
            If linkClassId = 0 Then
                Dim ids = Session.MetaInfo.LinkClassesBetween(project.ClassId, _classId, False)
                If ids.Count = 0 Then Throw New InvalidOperationException("No link class joins classes " & project.ClassId & " and " & _classId & ".")
                linkClassId = ids(0)
            End If
            rel = project.MakeLink(linkClassId, Me, Nothing)
            added = Me
        End Sub

        ''' <summary>Inserts a link row: this object side 1, the other side 2, with the link attributes given in linkData (a record), if any.</summary>
        Friend Function MakeLink(ByVal linkClassId As Integer, ByVal other As ISmObject, ByVal linkData As Object) As ISmObject
            Dim link = Session.ObjectStore.NewObject(linkClassId)
            Dim cols = Session.Db.Columns(link.SmClass.TableName)
            If TypeOf linkData Is ISmRecordList Then
                Dim rec = DirectCast(linkData, ISmRecordList)
                If rec.RecordCount > 0 Then
                    For Each h In rec.HeaderSet.List
                        link.Data.Value(h.Name) = rec.Value(h.Name, 0)
                    Next
                End If
            End If
            For Each side In {({"CLASS_ID1", "PAR_CLASS_ID"}, CObj(_classId)), ({"OBJECT_ID1", "PAR_OBJECT_ID"}, CObj(_objectId)),
                              ({"CLASS_ID2", "SON_CLASS_ID"}, CObj(other.ClassId)), ({"OBJECT_ID2", "SON_OBJECT_ID"}, CObj(other.ObjectId))}
                For Each col In side.Item1
                    If cols.ContainsKey(col) Then link.Data.Value(col) = side.Item2
                Next
            Next
            link.InsertEx(Nothing)
            Return link
        End Function

        ''' <summary>Removes the links of the link class (0: any) between the other object and this one.</summary>
        Public Sub UnlinkRelationEx(ByVal linkClassId As Integer, ByVal other As ISmObject, ByVal behavior As ISmBehavior)
            For Each pair In Related(linkClassId, 0, Nothing, 0)
                If pair.Other.ObjectId = other.ObjectId AndAlso pair.Other.ClassId = other.ClassId Then pair.Link.DeleteRow()
            Next
        End Sub

        ''' <summary>Removes the tree links (of the link class, 0: any) from the parent to this object.</summary>
        Public Sub UnlinkParentEx(ByVal linkClassId As Integer, ByVal parent As ISmObject, ByVal behavior As ISmBehavior)
            For Each pair In Related(linkClassId, 2, True, 0)
                If pair.Other.ObjectId = parent.ObjectId AndAlso pair.Other.ClassId = parent.ClassId Then pair.Link.DeleteRow()
            Next
        End Sub

        ''' <summary>The objects hung under this one by tree links (query roles: "S" the class of the objects, "L" the link class).</summary>
        Public Function RetrieveChildren(ByVal query As ISmQueryDefinition) As ISmObjects
            Return Objects(RelatedBy(query, 1, True))
        End Function

        Public Function RetrieveParents(Optional ByVal query As ISmQueryDefinition = Nothing) As ISmObjects
            Return Objects(RelatedBy(query, 2, True))
        End Function

        ''' <summary>The objects linked to this one, either way round (roles "S" and "L" as for RetrieveChildren).</summary>
        Public Function RetrieveRelations(ByVal query As ISmQueryDefinition) As ISmObjects
            Return Objects(RelatedBy(query, 0, Nothing))
        End Function

        Public Function RetrieveRelatedDesktopObjects(ByVal query As ISmQueryDefinition) As ISmObjects
            Return Objects(RelatedBy(query, 0, Nothing))
        End Function

        ''' <summary>The linked objects with their links: each item holds role "S" (the object) and "L" (the link).</summary>
        Public Function RetrieveRelationsAndLinks(ByVal query As ISmQueryDefinition) As ISmCompositeObjects
            Dim result As New ISmCompositeObjects
            For Each pair In RelatedBy(query, 0, Nothing)
                result.List.Add(New ISmCompositeObject(Session, pair.Other, pair.Link))
            Next
            Return result
        End Function

        ''' <summary>The object that the attribute's value (an OBJECT_ID) refers to, or Nothing.</summary>
        Public Function GetReferencedObject(ByVal attributeName As String) As ISmObject
            Dim v = _data.Value(attributeName)
            If ISmRecordList.IsEmpty(v) Then Return Nothing
            Dim attr = Attributes.ItemByName(attributeName)
            If attr IsNot Nothing AndAlso attr.ReferencedClassId <> 0 Then Return Session.ObjectStore.RetrieveObject(attr.ReferencedClassId, CInt(v))
            ' No class registered for the attribute: look for the object in every root object class's table.
            For Each c In Session.MetaInfo.Classes.Values
                If c.SuperClassId = 0 AndAlso c.Kind = "OBJECT" Then
                    Dim found = Session.ObjectStore.RetrieveObject(c.ClassId, CInt(v))
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function Objects(ByVal pairs As List(Of SmRelation)) As ISmObjects
            Dim result As New ISmObjects
            For Each pair In pairs
                result.Add(pair.Other)
            Next
            Return result
        End Function

        Private Function RelatedBy(ByVal query As ISmQueryDefinition, ByVal mySide As Integer, ByVal hierarchical As Boolean?) As List(Of SmRelation)
            Dim objectClass As Integer = 0, linkClass As Integer = 0
            If query IsNot Nothing Then
                objectClass = query.RoleClassId("S")
                linkClass = query.RoleClassId("L")
            End If
            Return Related(linkClass, mySide, hierarchical, objectClass)
        End Function

        ''' <summary>
        ''' This object's links and the objects at their other ends. linkClassId 0: every link class (hierarchical:
        ''' True only tree links, False only others); mySide 1: links where this object is side 1, 2: side 2, 0: both;
        ''' otherClass 0: any class, else only objects of that class or its subclasses. In link order.
        ''' </summary>
        Friend Function Related(ByVal linkClassId As Integer, ByVal mySide As Integer, ByVal hierarchical As Boolean?, ByVal otherClass As Integer) As List(Of SmRelation)
            Dim meta = Session.MetaInfo
            Dim result As New List(Of SmRelation)
            Dim linkIds = If(linkClassId <> 0, New List(Of Integer) From {linkClassId}, meta.LinkClasses(hierarchical))
            Dim done As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each linkId In linkIds
                Dim linkCls = meta.SmClass(linkId)
                If linkCls Is Nothing Then Continue For
                ' Link classes that share a table are read once, for all of them.
                Dim family = If(linkClassId <> 0, meta.Family(linkId), (From id In linkIds Where meta.SmClass(id).TableName.ToLower() = linkCls.TableName.ToLower()).ToList())
                If Not done.Add(linkCls.TableName) Then Continue For
                Dim cols = Session.Db.Columns(linkCls.TableName)
                Dim c1 = If(cols.ContainsKey("CLASS_ID1"), "CLASS_ID1", If(cols.ContainsKey("PAR_CLASS_ID"), "PAR_CLASS_ID", Nothing))
                Dim o1 = If(cols.ContainsKey("OBJECT_ID1"), "OBJECT_ID1", "PAR_OBJECT_ID")
                Dim c2 = If(cols.ContainsKey("CLASS_ID2"), "CLASS_ID2", If(cols.ContainsKey("SON_CLASS_ID"), "SON_CLASS_ID", Nothing))
                Dim o2 = If(cols.ContainsKey("OBJECT_ID2"), "OBJECT_ID2", "SON_OBJECT_ID")
                For Each side In {1, 2}
                    If mySide <> 0 AndAlso mySide <> side Then Continue For
                    Dim myObj = If(side = 1, o1, o2), myCls = If(side = 1, c1, c2)
                    Dim otherObj = If(side = 1, o2, o1), otherCls = If(side = 1, c2, c1)
                    Dim sql = "select * from " & linkCls.TableName & " where " & myObj & " = @p0"
                    If myCls IsNot Nothing Then sql &= " and " & myCls & " = @p1"
                    If cols.ContainsKey("CLASS_ID") Then sql &= " and class_id = any (@p2)"
                    Dim rows = Session.Db.Query(sql & " order by object_id", _objectId, CInt(_classId), family.ToArray())
                    For i As Integer = 0 To rows.RecordCount - 1
                        Dim link As New ISmObject(Session, If(cols.ContainsKey("CLASS_ID"), CShort(rows.Value("CLASS_ID", i)), CShort(linkId)), CInt(rows.Value("OBJECT_ID", i)))
                        link.SetData(rows.GetRecord(i))
                        Dim otherClassId As Integer
                        If otherCls IsNot Nothing Then
                            otherClassId = CInt(rows.Value(otherCls, i))
                        Else
                            otherClassId = meta.LinkRules.Where(Function(r) r(0) = link.ClassId).Select(Function(r) r(If(side = 1, 2, 1))).FirstOrDefault()
                        End If
                        If otherClass <> 0 AndAlso Not meta.IsKindOf(otherClassId, otherClass) Then Continue For
                        Dim other = Session.ObjectStore.RetrieveObject(otherClassId, CInt(rows.Value(otherObj, i)))
                        If other IsNot Nothing Then result.Add(New SmRelation With {.Link = link, .Other = other})
                    Next
                Next
            Next
            Return result
        End Function
    End Class

    Partial Friend Class SmRelation
        Friend Link As ISmObject
        Friend Other As ISmObject
    End Class

    Partial Public Class SmObject
        Inherits ISmObject

        Friend Sub New(ByVal session As ISmSession, ByVal classId As Short, ByVal objectId As Integer)
            MyBase.New(session, classId, objectId)
        End Sub
    End Class

    Partial Public Class ISmObjects
        Friend ReadOnly List As New List(Of ISmObject)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmObject
            Get
                Return List(index)
            End Get
        End Property

        Public Sub Add(ByVal obj As ISmObject)
            List.Add(obj)
        End Sub
    End Class

    ''' <summary>Collections of objects (e.g. the objects attached to a flow process, by class).</summary>
    Partial Public Class ISmMultiObjects
        Friend ReadOnly List As New List(Of ISmObjects)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmObjects
            Get
                Return List(index)
            End Get
        End Property
    End Class

    ''' <summary>An object together with the link that reached it.</summary>
    Partial Public Class ISmCompositeObject
        Private ReadOnly Session As ISmSession
        Private ReadOnly Obj As ISmObject
        Private ReadOnly Link As ISmObject

        Friend Sub New(ByVal session As ISmSession, ByVal obj As ISmObject, ByVal link As ISmObject)
            Me.Session = session
            Me.Obj = obj
            Me.Link = link
        End Sub

        ''' <summary>"S": the object; "L": the link.</summary>
        Public Function ItemByRole(ByVal role As String) As ISmObject
            Return If(String.Equals(role, "L", StringComparison.OrdinalIgnoreCase), Link, Obj)
        End Function

        ''' <summary>The member of that class (or one of its subclasses), or Nothing.</summary>
        Public Function ItemByClassId(ByVal classId As Integer) As ISmObject
            If Session.MetaInfo.IsKindOf(Obj.ClassId, classId) Then Return Obj
            If Session.MetaInfo.IsKindOf(Link.ClassId, classId) Then Return Link
            Return Nothing
        End Function
    End Class

    Partial Public Class ISmCompositeObjects
        Friend ReadOnly List As New List(Of ISmCompositeObject)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmCompositeObject
            Get
                Return List(index)
            End Get
        End Property
    End Class

End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    ''' <summary>The attributes of a link to be made (a one-row record).</summary>
    Partial Public Class SmLinkAttributes
        Inherits SmRecList.SmRecord
    End Class

End Namespace

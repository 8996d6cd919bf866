' Part of the SmarTeam stand-in: class metadata (ISmMetaInfo, ISmClass), read from the registry tables
' of stubs/SmarTeam/db/smarteam.sql: sm_class (a class is a table), sm_link_rule (which classes a link
' class joins), sm_attribute (attributes that refer to a class) and sm_operation. A class's attributes
' are its table's columns.

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmMetaInfo
        Private ReadOnly Session As ISmSession
        Private _classes As Dictionary(Of Integer, ISmClass)
        Private _rules As List(Of Integer())

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Friend ReadOnly Property Classes As Dictionary(Of Integer, ISmClass)
            Get
                If _classes Is Nothing Then
                    Dim all As New Dictionary(Of Integer, ISmClass)
                    Dim rows = Session.Db.Query("select class_id, class_name, table_name, super_class_id, class_kind, hierarchical from sm_class order by class_id")
                    For i As Integer = 0 To rows.RecordCount - 1
                        Dim c As New ISmClass(Session) With {
                            .ClassId = CShort(rows.Value("CLASS_ID", i)),
                            .Name = CStr(rows.Value("CLASS_NAME", i)),
                            .TableName = CStr(rows.Value("TABLE_NAME", i)),
                            .Kind = CStr(rows.Value("CLASS_KIND", i)).ToUpperInvariant(),
                            .Hierarchical = CBool(rows.Value("HIERARCHICAL", i))}
                        If rows.Value("SUPER_CLASS_ID", i) IsNot Nothing Then c.SuperClassId = CShort(rows.Value("SUPER_CLASS_ID", i))
                        all(c.ClassId) = c
                    Next
                    _classes = all
                End If
                Return _classes
            End Get
        End Property

        ''' <summary>Link rules: link class id, class id of side 1 (parent), class id of side 2 (child).</summary>
        Friend ReadOnly Property LinkRules As List(Of Integer())
            Get
                If _rules Is Nothing Then
                    Dim all As New List(Of Integer())
                    Dim rows = Session.Db.Query("select link_class_id, class_id1, class_id2 from sm_link_rule order by link_class_id")
                    For i As Integer = 0 To rows.RecordCount - 1
                        all.Add({CInt(rows.Value("LINK_CLASS_ID", i)), CInt(rows.Value("CLASS_ID1", i)), CInt(rows.Value("CLASS_ID2", i))})
                    Next
                    _rules = all
                End If
                Return _rules
            End Get
        End Property

        Public Function SmClassByName(ByVal name As String) As ISmClass
            For Each c In Classes.Values
                If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Function SmClass(ByVal classId As Integer) As ISmClass
            Dim c As ISmClass = Nothing
            Classes.TryGetValue(classId, c)
            Return c
        End Function

        ''' <summary>True when the class is ancestorId or one of its subclasses.</summary>
        Friend Function IsKindOf(ByVal classId As Integer, ByVal ancestorId As Integer) As Boolean
            Dim c = SmClass(classId)
            While c IsNot Nothing
                If c.ClassId = ancestorId Then Return True
                c = If(c.SuperClassId = 0, Nothing, SmClass(c.SuperClassId))
            End While
            Return False
        End Function

        ''' <summary>The class and all its subclasses.</summary>
        Friend Function Family(ByVal classId As Integer) As List(Of Integer)
            Return (From c In Classes.Values Where IsKindOf(c.ClassId, classId) Select CInt(c.ClassId)).ToList()
        End Function

        ''' <summary>The link classes that may join class1 (side 1) to class2 (side 2); hierarchical: True only tree links, False only others, Nothing all.</summary>
        Friend Function LinkClassesBetween(ByVal class1 As Integer, ByVal class2 As Integer, ByVal hierarchical As Boolean?) As List(Of Integer)
            Dim result As New List(Of Integer)
            For Each r In LinkRules
                Dim link = SmClass(r(0))
                If link Is Nothing OrElse (hierarchical.HasValue AndAlso link.Hierarchical <> hierarchical.Value) Then Continue For
                If IsKindOf(class1, r(1)) AndAlso IsKindOf(class2, r(2)) AndAlso Not result.Contains(r(0)) Then result.Add(r(0))
            Next
            Return result
        End Function

        Friend Function LinkClasses(ByVal hierarchical As Boolean?) As List(Of Integer)
            Return (From c In Classes.Values Where c.Kind = "LINK" AndAlso (Not hierarchical.HasValue OrElse c.Hierarchical = hierarchical.Value) Select CInt(c.ClassId)).ToList()
        End Function

        Private Function Operations(ByVal where As String, Optional ByVal forClass As Integer = -1) As ISmOperations
            Dim ops As New ISmOperations
            Dim rows = Session.Db.Query("select operation_id, operation_name, class_id from sm_operation" & where & " order by operation_id")
            For i As Integer = 0 To rows.RecordCount - 1
                Dim cls = rows.Value("CLASS_ID", i)
                If cls Is Nothing OrElse forClass < 0 OrElse IsKindOf(forClass, CInt(cls)) Then
                    ops.List.Add(New ISmOperation With {.Id = CInt(rows.Value("OPERATION_ID", i)), .Name = CStr(rows.Value("OPERATION_NAME", i))})
                End If
            Next
            Return ops
        End Function

        Public Function AllOperations(Optional ByVal includeUserDefined As Boolean = True) As ISmOperations
            Return Operations(If(includeUserDefined, "", " where not user_defined"))
        End Function

        Public ReadOnly Property AllUserDefinedOperations As ISmOperations
            Get
                Return Operations(" where user_defined")
            End Get
        End Property

        ''' <summary>The operations that apply to the class (those of no class apply to all).</summary>
        Public Function OperationsForClass(ByVal classId As Integer, Optional ByVal includeInherited As Boolean = True) As ISmOperations
            ' includeInherited is ignored in this stub: the list always holds the operations of
            ' the class, of each of its ancestors, and those with no class.
            Return Operations("", classId)
        End Function
    End Class

    Partial Public Class ISmClass
        Private ReadOnly Session As ISmSession
        Public Property ClassId As Short
        Public Property Name As String
        Public Property TableName As String
        ''' <summary>0 for a root class.</summary>
        Public Property SuperClassId As Short
        Friend Kind As String
        Friend Hierarchical As Boolean

        Friend Sub New(ByVal session As ISmSession)
            Me.Session = session
        End Sub

        Public Function AttributeExists(ByVal attributeName As String) As Boolean
            Return Session.Db.Columns(TableName).ContainsKey(attributeName)
        End Function

        Public ReadOnly Property Attributes As ISmClassAttributes
            Get
                Dim attrs As New ISmClassAttributes
                Dim refs = Session.Db.Query("select upper(attribute_name) attribute_name, referenced_class_id from sm_attribute where class_id = any (@p0)",
                                            Ancestors().ToArray())
                For Each col In Session.Db.Columns(TableName).Keys
                    Dim a As New ISmAttribute With {.Name = col}
                    For i As Integer = 0 To refs.RecordCount - 1
                        If CStr(refs.Value("ATTRIBUTE_NAME", i)) = col Then a.ReferencedClassId = CShort(refs.Value("REFERENCED_CLASS_ID", i))
                    Next
                    attrs.List.Add(a)
                Next
                Return attrs
            End Get
        End Property

        Private Function Ancestors() As List(Of Integer)
            Dim ids As New List(Of Integer)
            Dim c = Me
            While c IsNot Nothing
                ids.Add(c.ClassId)
                c = If(c.SuperClassId = 0, Nothing, Session.MetaInfo.SmClass(c.SuperClassId))
            End While
            Return ids
        End Function

        ''' <summary>The tree link class that hangs objects under this class's objects (0 if none).</summary>
        Public ReadOnly Property DefaultHierachicalClassId As Short
            Get
                For Each r In Session.MetaInfo.LinkRules
                    Dim link = Session.MetaInfo.SmClass(r(0))
                    If link IsNot Nothing AndAlso link.Hierarchical AndAlso Session.MetaInfo.IsKindOf(ClassId, r(1)) Then Return link.ClassId
                Next
                Return 0
            End Get
        End Property

        Public ReadOnly Property ObjectTree As SmObjectTree
            Get
                Return New SmObjectTree(Session, Me)
            End Get
        End Property
    End Class

    Partial Public Class SmObjectTree
        Private ReadOnly Session As ISmSession
        Private ReadOnly Parent As ISmClass

        Friend Sub New(ByVal session As ISmSession, ByVal parent As ISmClass)
            Me.Session = session
            Me.Parent = parent
        End Sub

        ''' <summary>The classes (those without subclasses) whose objects the link class may hang under this class's objects.</summary>
        Public Function GetChildClasses(ByVal linkClassId As Integer) As ISmClasses
            Dim result As New ISmClasses
            Dim meta = Session.MetaInfo
            For Each r In meta.LinkRules
                If r(0) <> linkClassId OrElse Not meta.IsKindOf(Parent.ClassId, r(1)) Then Continue For
                For Each id In meta.Family(r(2))
                    Dim c = meta.SmClass(id)
                    If Not meta.Classes.Values.Any(Function(s) s.SuperClassId = id) AndAlso Not result.List.Contains(c) Then result.List.Add(c)
                Next
            Next
            Return result
        End Function
    End Class

    Partial Public Class ISmClasses
        Friend ReadOnly List As New List(Of ISmClass)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmClass
            Get
                Return List(index)
            End Get
        End Property
    End Class

    Partial Public Class ISmClassAttributes
        Friend ReadOnly List As New List(Of ISmAttribute)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As ISmAttribute
            Get
                Return ItemByName(name)
            End Get
        End Property

        Public Function ItemByName(ByVal name As String) As ISmAttribute
            Return List.Find(Function(a) String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Partial Public Class ISmAttribute
        Public Property Name As String
        ''' <summary>The class that the attribute's values refer to (0 for a plain value).</summary>
        Public Property ReferencedClassId As Short
    End Class

    Partial Public Class ISmOperations
        Friend ReadOnly List As New List(Of ISmOperation)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmOperation
            Get
                Return List(index)
            End Get
        End Property

        ''' <summary>The operation with that name, or Nothing.</summary>
        Public Function ItemByName(ByVal name As String) As ISmOperation
            Return List.Find(Function(o) String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Partial Public Class ISmOperation
        Public Property Id As Integer
        Public Property Name As String
    End Class

End Namespace

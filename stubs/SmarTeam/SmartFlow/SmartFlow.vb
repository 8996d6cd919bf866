' Stand-in for SmarTeam's workflow engine (SmartFlow): flow processes are rows of tdm_sf_process with
' the objects attached to them (tdm_sf_procs_cont), their nodes (tdm_sf_node; status WORKING marks the
' current ones), who acts on a node (tdm_sf_node_user) and the responses leading from node to node
' (tdm_sf_arc). The stand-in reads these; it does not route processes itself.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Namespace SmarTeam.Std.Interop.SmarTeam.SmartFlow

    ''' <summary>
    ''' Every lookup runs against the session's database or object store at the moment it is called,
    ''' and each member that returns a collection builds a new one, so query results are never
    ''' cached. A hook starts from SmFlowStore, gets a process by class and object id or a node by
    ''' id, then moves from the process's working nodes to their responses and on to the nodes they
    ''' lead to. GetOutgoingNodes matches arcs by this node's id and the response's Name only, so
    ''' ResponseType plays no part there. An empty query gives an empty collection, and a missing
    ''' process or node gives Nothing.
    ''' </summary>
    Public Enum ResponseTypeEnum
        RTP_CONTINUE = 0
        RTP_REJECT = 1
    End Enum

    ''' <summary>What the host hands a workflow hook: the flow store of the session.</summary>
    Partial Public Class SmFlowSession
        Public Property FlowStore As SmFlowStore
    End Class

    Partial Public Class SmFlowStore
        Private ReadOnly _session As ISmSession

        Public Sub New(ByVal session As ISmSession)
            _session = session
        End Sub

        Public ReadOnly Property Session As ISmSession
            Get
                Return _session
            End Get
        End Property

        ''' <summary>The flow process (an object of class "Flow Process" or a subclass), or Nothing.</summary>
        Public Function RetrieveFlowProcess(ByVal classId As Integer, ByVal objectId As Integer) As SmFlowProcess
            Dim obj = _session.ObjectStore.RetrieveObject(classId, objectId)
            If obj Is Nothing Then Return Nothing
            Return New SmFlowProcess(_session, obj)
        End Function

        Public Function OpenNode(ByVal nodeObjectId As Integer) As ISmNode
            Dim rows = _session.Db.Query("select object_id, tdm_name from tdm_sf_node where object_id = @p0", nodeObjectId)
            If rows.RecordCount = 0 Then Return Nothing
            Return New SmNode(_session, nodeObjectId, CStr(rows.Value("TDM_NAME", 0)))
        End Function
    End Class

    Partial Public Class ISmFlowProcess
        Private ReadOnly Session As ISmSession
        Private ReadOnly _object As ISmObject

        Friend Sub New(ByVal session As ISmSession, ByVal obj As ISmObject)
            Me.Session = session
            _object = obj
        End Sub

        Public ReadOnly Property SmObject As ISmObject
            Get
                Return _object
            End Get
        End Property

        Public ReadOnly Property ClassID As Short
            Get
                Return _object.ClassId
            End Get
        End Property

        Public ReadOnly Property ObjectID As Integer
            Get
                Return _object.ObjectId
            End Get
        End Property

        ''' <summary>The objects attached to the process, one collection per class, in the order they were attached.</summary>
        Public ReadOnly Property ObjectsData As ISmMultiObjects
            Get
                Dim result As New ISmMultiObjects
                Dim byClass As New Dictionary(Of Short, ISmObjects)
                For Each pair In _object.Related(0, 1, Nothing, 0)
                    If Not byClass.ContainsKey(pair.Other.ClassId) Then
                        byClass(pair.Other.ClassId) = New ISmObjects
                        result.List.Add(byClass(pair.Other.ClassId))
                    End If
                    byClass(pair.Other.ClassId).Add(pair.Other)
                Next
                Return result
            End Get
        End Property

        ''' <summary>The nodes the process is at now.</summary>
        Public Function GetWorkingNodes() As ISmNodes
            Return SmNode.Nodes(Session, "select object_id, tdm_name from tdm_sf_node where process_object_id = @p0 and node_status = 'WORKING' order by object_id", ObjectID)
        End Function
    End Class

    Partial Public Class SmFlowProcess
        Inherits ISmFlowProcess

        Friend Sub New(ByVal session As ISmSession, ByVal obj As ISmObject)
            MyBase.New(session, obj)
        End Sub
    End Class

    Partial Public Class ISmNode
        Private ReadOnly Session As ISmSession
        Public ReadOnly Property ObjectId As Integer
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal session As ISmSession, ByVal objectId As Integer, ByVal name As String)
            Me.Session = session
            Me.ObjectId = objectId
            Me.Name = name
        End Sub

        Friend Shared Function Nodes(ByVal session As ISmSession, ByVal sql As String, ByVal ParamArray args() As Object) As ISmNodes
            Dim result As New ISmNodes
            Dim rows = session.Db.Query(sql, args)
            For i As Integer = 0 To rows.RecordCount - 1
                result.List.Add(New SmNode(session, CInt(rows.Value("OBJECT_ID", i)), CStr(rows.Value("TDM_NAME", i))))
            Next
            Return result
        End Function

        Private Function Responses(ByVal reject As Boolean) As ISmResponses
            Dim result As New ISmResponses
            Dim rows = Session.Db.Query("select distinct response_name from tdm_sf_arc where from_node_id = @p0 and reject = @p1 order by response_name", ObjectId, reject)
            For i As Integer = 0 To rows.RecordCount - 1
                result.List.Add(New SmResponse With {.Name = CStr(rows.Value("RESPONSE_NAME", i)), .ResponseType = If(reject, ResponseTypeEnum.RTP_REJECT, ResponseTypeEnum.RTP_CONTINUE)})
            Next
            Return result
        End Function

        Public Function GetNotRejectResponses() As ISmResponses
            Return Responses(False)
        End Function

        Public Function GetRejectResponses() As ISmResponses
            Return Responses(True)
        End Function

        ''' <summary>The nodes that the response leads to from this node.</summary>
        Public Function GetOutgoingNodes(ByVal response As ISmResponse) As ISmNodes
            Return Nodes(Session, "select n.object_id, n.tdm_name from tdm_sf_arc a, tdm_sf_node n where a.from_node_id = @p0" &
                         " and a.response_name = @p1 and n.object_id = a.to_node_id order by n.object_id", ObjectId, response.Name)
        End Function

        Public ReadOnly Property Users As ISmExecutors
            Get
                Return New ISmExecutors(Session, ObjectId)
            End Get
        End Property
    End Class

    Partial Public Class SmNode
        Inherits ISmNode

        Friend Sub New(ByVal session As ISmSession, ByVal objectId As Integer, ByVal name As String)
            MyBase.New(session, objectId, name)
        End Sub
    End Class

    Partial Public Class ISmNodes
        Friend ReadOnly List As New List(Of ISmNode)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmNode
            Get
                Return List(index)
            End Get
        End Property
    End Class

    ''' <summary>Who acts on a node.</summary>
    Partial Public Class ISmExecutors
        Private ReadOnly Session As ISmSession
        Private ReadOnly NodeId As Integer

        Friend Sub New(ByVal session As ISmSession, ByVal nodeId As Integer)
            Me.Session = session
            Me.NodeId = nodeId
        End Sub

        Public Function GetUsers() As ISmObjects
            Dim result As New ISmObjects
            Dim rows = Session.Db.Query("select u.class_id, u.object_id from tdm_sf_node_user n, users u where n.node_object_id = @p0 and u.object_id = n.usr_object_id order by u.object_id", NodeId)
            For i As Integer = 0 To rows.RecordCount - 1
                result.Add(Session.ObjectStore.RetrieveObject(CInt(rows.Value("CLASS_ID", i)), CInt(rows.Value("OBJECT_ID", i))))
            Next
            Return result
        End Function
    End Class

    Partial Public Class ISmResponse
        Public Property Name As String
        Public Property ResponseType As ResponseTypeEnum
    End Class

    Partial Public Class SmResponse
        Inherits ISmResponse
    End Class

    Partial Public Class ISmResponses
        Friend ReadOnly List As New List(Of ISmResponse)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ISmResponse
            Get
                Return List(index)
            End Get
        End Property
    End Class

End Namespace

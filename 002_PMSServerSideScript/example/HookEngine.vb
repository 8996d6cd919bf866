' Plays the part of SmarTeam's hook engine for 002's server hooks, and no more (the hooks run inside SmarTeam's
' server, which can't be had): it opens a session through the SmarTeam stand-in and, around each operation it
' performs through the stand-in, calls the hooks registered for that operation (the public entry points of
' PMSServerSideScript.Functions) as the engine does. FirstPar holds the record operated on, ThirdPar receives the
' record the operation then writes, a hook that throws refuses the operation, and an Instead hook does the operation
' in the engine's place. Hooks fire only for the operations done here, not for those the hooks do themselves.
' Used by the example (Program.vb) and by the tests.
Public Class HookEngine
    ''' <summary>The session the hooks get (the engine runs in server mode).</summary>
    Public ReadOnly Session As ISmSession
    ''' <summary>The script registered with the engine: 002's public entry points.</summary>
    Public ReadOnly Hooks As New PMSServerSideScript.Functions
    ''' <summary>The message of the last hook that refused an operation, without its HTML.</summary>
    Public Refusal As String

    Private Delegate Function Hook(ByVal Session As ISmSession, ByVal ClassId As Integer, ByVal Operation As ISmOperation, ByVal Stage As HookStageEnum, ByVal Str As String, ByVal FirstPar As SmRecordList, ByVal SecondPar As SmRecordList, ByVal ThirdPar As SmRecordList) As ErrorCodeEnum

    ''' <summary>Logs the user in on the stand-in (settings in SmTeam32.ini), then After_OnLogin.</summary>
    Public Sub New(ByVal login As String, ByVal password As String)
        Dim engine As New SmEngine
        engine.Init("SmTeam32.ini")
        engine.ServerMode = True
        Session = engine.CreateSession("SmarTeam hook engine", engine.ConfigurationName)
        Session.OpenDatabaseConnection(engine.Databases(0).Alias, engine.Databases(0).Password, False)
        If Not Session.UserLogin(login, password) Then Throw New ArgumentException("No user " & login & " with that password.")
        RunHook(AddressOf Hooks.After_OnLogin, "After_OnLogin", 0, "", HookStageEnum.After, New SmRecordList, New SmRecordList)
    End Sub

    ''' <summary>Calls the hook and prints what it answered; False when it threw, which refuses the operation.</summary>
    Private Function RunHook(ByVal hook As Hook, ByVal name As String, ByVal classId As Integer, ByVal operation As String, ByVal stage As HookStageEnum, ByVal first As SmRecordList, ByVal third As SmRecordList) As Boolean
        Try
            Console.WriteLine("    " & name & " answered " & CInt(hook(Session, classId, Session.MetaInfo.AllOperations().ItemByName(operation), stage, "", first, New SmRecordList, third)))
            Return True
        Catch ex As Exception
            Refusal = Regex.Replace(ex.Message, "<[^>]*>", "")
            Console.WriteLine("    " & name & " refused: " & Refusal)
            Return False
        End Try
    End Function

    ''' <summary>A one-record list of the values given as name, value, name, value ...</summary>
    Public Shared Function Record(ByVal ParamArray values() As Object) As SmRecordList
        Dim rec As New SmRecordList
        rec.AddRecord()
        For i As Integer = 0 To values.Length - 2 Step 2
            rec.Value(CStr(values(i)), 0) = values(i + 1)
        Next
        Return rec
    End Function

    ''' <summary>The object's data as the engine hands it to a hook.</summary>
    Public Shared Function Data(ByVal obj As ISmObject) As SmRecordList
        Dim rec As New SmRecordList
        rec.Copy(obj.Data)
        Return rec
    End Function

    ''' <summary>True when the object's class is that class or one below it.</summary>
    Public Function IsKind(ByVal obj As ISmObject, ByVal className As String) As Boolean
        Dim cls As ISmClass = obj.SmClass
        While cls IsNot Nothing
            If cls.Name = className Then Return True
            cls = If(cls.SuperClassId = 0, Nothing, Session.MetaInfo.SmClass(cls.SuperClassId))
        End While
        Return False
    End Function

    ''' <summary>Adds an object of the class with its defaults and the values: Before_Add_PMS with its record (a PMS
    ''' object), the insert of ThirdPar's record, After_Add_PMS with the record saved. Nothing when refused.</summary>
    Public Function Add(ByVal className As String, ByVal ParamArray values() As Object) As ISmObject
        Dim obj As ISmObject = Session.ObjectStore.NewObject(Session.MetaInfo.SmClassByName(className).ClassId)
        Dim pms As Boolean = IsKind(obj, "PMS")
        obj.AddAllAttributes()
        obj.FillDefaults()
        For i As Integer = 0 To values.Length - 2 Step 2
            obj.Data.Value(CStr(values(i))) = values(i + 1)
        Next
        Dim third As New SmRecordList
        If pms AndAlso Not RunHook(AddressOf Hooks.Before_Add_PMS, "Before_Add_PMS", obj.ClassId, "Add", HookStageEnum.Before, Data(obj), third) Then Return Nothing
        If pms Then
            obj = Session.ObjectStore.NewObject(obj.ClassId)
            For i As Integer = 0 To third.Headers.Count - 1
                obj.Data.Value(third.Headers(i).Name) = third.Value(third.Headers(i).Name, 0)
            Next
        End If
        obj.InsertEx(Session.ObjectStore.DefaultBehavior)
        If pms Then RunHook(AddressOf Hooks.After_Add_PMS, "After_Add_PMS", obj.ClassId, "Add", HookStageEnum.After, Data(obj), New SmRecordList)
        obj.Retrieve()
        Return obj
    End Function

    ''' <summary>Updates the object: Before_Update_PMS with the update's record (CLASS_ID, OBJECT_ID and the values), the
    ''' update with ThirdPar's record (FirstPar's when the hook leaves ThirdPar empty), then the after hook of its class
    ''' with that record. False when a hook refused or failed.</summary>
    Public Function Update(ByVal obj As ISmObject, ByVal ParamArray values() As Object) As Boolean
        Dim first As SmRecordList = Record(values)
        first.Value("CLASS_ID", 0) = obj.ClassId
        first.Value("OBJECT_ID", 0) = obj.ObjectId
        Dim third As New SmRecordList
        If IsKind(obj, "PMS") AndAlso Not RunHook(AddressOf Hooks.Before_Update_PMS, "Before_Update_PMS", obj.ClassId, "Update", HookStageEnum.Before, first, third) Then Return False
        If third.RecordCount = 0 Then third = first
        Session.ObjectStore.ObjectFromData(third.GetRecord(0), True).UpdateEx(Session.ObjectStore.DefaultBehavior)
        Dim done As Boolean = True
        If IsKind(obj, "Task") Then
            done = RunHook(AddressOf Hooks.After_Update_Task, "After_Update_Task", obj.ClassId, "Update", HookStageEnum.After, third, New SmRecordList)
        ElseIf IsKind(obj, "Schedule") Then
            done = RunHook(AddressOf Hooks.After_Update_Schedule, "After_Update_Schedule", obj.ClassId, "Update", HookStageEnum.After, third, New SmRecordList)
        ElseIf IsKind(obj, "Projects") Then
            done = RunHook(AddressOf Hooks.After_Update_Pjt, "After_Update_Pjt", obj.ClassId, "Update", HookStageEnum.After, third, New SmRecordList)
        End If
        obj.Retrieve()
        Return done
    End Function

    ''' <summary>Deletes the object; a PMS object's delete is Instead_Delete_PMS's alone. False when refused.</summary>
    Public Function Delete(ByVal obj As ISmObject) As Boolean
        If IsKind(obj, "PMS") Then Return RunHook(AddressOf Hooks.Instead_Delete_PMS, "Instead_Delete_PMS", obj.ClassId, "Delete", HookStageEnum.Instead, Data(obj), New SmRecordList)
        obj.DeleteEx(Session.ObjectStore.DefaultBehavior)
        Return True
    End Function

    ''' <summary>Hangs the child under the parent by the WBS tree link: Before_Add_PMSTree with the link's record, the
    ''' link, After_Add_PMSTree with the link saved. False when a hook refused or failed.</summary>
    Public Function LinkToParent(ByVal parent As ISmObject, ByVal child As ISmObject) As Boolean
        Dim linkClassId As Integer = parent.SmClass.DefaultHierachicalClassId
        Dim first As SmRecordList = Record("CLASS_ID", linkClassId, "CLASS_ID1", parent.ClassId, "OBJECT_ID1", parent.ObjectId,
                                           "CLASS_ID2", child.ClassId, "OBJECT_ID2", child.ObjectId, "PAR_CLASS_ID", parent.ClassId,
                                           "PAR_OBJECT_ID", parent.ObjectId, "SON_CLASS_ID", child.ClassId, "SON_OBJECT_ID", child.ObjectId)
        If Not RunHook(AddressOf Hooks.Before_Add_PMSTree, "Before_Add_PMSTree", linkClassId, "Add", HookStageEnum.Before, first, New SmRecordList) Then Return False
        Dim link As ISmObject = child.LinkToParentEx(linkClassId, parent, Nothing, Session.ObjectStore.DefaultBehavior)
        Return RunHook(AddressOf Hooks.After_Add_PMSTree, "After_Add_PMSTree", linkClassId, "Add", HookStageEnum.After, Data(link), New SmRecordList)
    End Function

    ''' <summary>Removes the WBS tree link from the parent to the child, between Before_ and After_Delete_PMSTree. False
    ''' when a hook refused or failed.</summary>
    Public Function UnlinkFromParent(ByVal parent As ISmObject, ByVal child As ISmObject) As Boolean
        Dim linkClassId As Integer = parent.SmClass.DefaultHierachicalClassId
        Dim link As ISmObject = Session.ObjectStore.RetrieveGeneralLinks(linkClassId, parent.ClassId, parent.ObjectId, child.ClassId, child.ObjectId)(0)
        If Not RunHook(AddressOf Hooks.Before_Delete_PMSTree, "Before_Delete_PMSTree", linkClassId, "Delete", HookStageEnum.Before, Data(link), New SmRecordList) Then Return False
        child.UnlinkParentEx(linkClassId, parent, Session.ObjectStore.DefaultBehavior)
        Return RunHook(AddressOf Hooks.After_Delete_PMSTree, "After_Delete_PMSTree", linkClassId, "Delete", HookStageEnum.After, Data(link), New SmRecordList)
    End Function

    ''' <summary>The lifecycle operation that makes a new revision: Before_Lifecycle_PMS with the object's record, a copy of
    ''' its row with the next REVISION (PAR_REVISION the object's), After_LifeCycle_PMS with the copy's record.</summary>
    Public Function NewRevision(ByVal obj As ISmObject) As ISmObject
        If Not RunHook(AddressOf Hooks.Before_Lifecycle_PMS, "Before_Lifecycle_PMS", obj.ClassId, "", HookStageEnum.Before, Data(obj), New SmRecordList) Then Return Nothing
        Dim revision As ISmObject = Session.ObjectStore.NewObject(obj.ClassId)
        For i As Integer = 0 To obj.Data.Headers.Count - 1
            If obj.Data.Headers(i).Name <> "OBJECT_ID" Then revision.Data.Value(obj.Data.Headers(i).Name) = obj.Data.Value(obj.Data.Headers(i).Name)
        Next
        revision.Data.Value("PAR_REVISION") = obj.Data.Value("REVISION")
        revision.Data.Value("REVISION") = ChrW(AscW(CStr(obj.Data.Value("REVISION"))) + 1)
        revision.InsertEx(Session.ObjectStore.DefaultBehavior)
        RunHook(AddressOf Hooks.After_LifeCycle_PMS, "After_LifeCycle_PMS", revision.ClassId, "", HookStageEnum.After, Data(revision), New SmRecordList)
        Return revision
    End Function

    ''' <summary>Releases the document (STATE 3, Released), then After_Release_Doc, or SPW_After_Release_Doc when spw.</summary>
    Public Sub Release(ByVal doc As ISmObject, Optional ByVal spw As Boolean = False)
        doc.Data.Value("STATE") = 3
        doc.UpdateEx(Session.ObjectStore.DefaultBehavior)
        If Not spw Then
            RunHook(AddressOf Hooks.After_Release_Doc, "After_Release_Doc", doc.ClassId, "", HookStageEnum.After, Data(doc), New SmRecordList)
            Return
        End If
        Try
            Console.WriteLine("    SPW_After_Release_Doc answered " & Hooks.SPW_After_Release_Doc(Session, "", Data(doc), New SmRecordList, New SmRecordList))
        Catch ex As Exception
            Refusal = ex.Message
            Console.WriteLine("    SPW_After_Release_Doc failed: " & Refusal)
        End Try
    End Sub

    ''' <summary>Retrieves the documents, a row each (CLASS_ID, OBJECT_ID, TDM_ID), then After_DocsRetrieve with that
    ''' list; the list shown is FirstPar as the hook leaves it.</summary>
    Public Function RetrieveDocuments(ByVal ParamArray docs() As ISmObject) As SmRecordList
        Dim list As New SmRecordList
        For i As Integer = 0 To docs.Length - 1
            list.Value("CLASS_ID", i) = docs(i).ClassId
            list.Value("OBJECT_ID", i) = docs(i).ObjectId
            list.Value("TDM_ID", i) = docs(i).Data.Value("TDM_ID")
        Next
        RunHook(AddressOf Hooks.After_DocsRetrieve, "After_DocsRetrieve", docs(0).ClassId, "", HookStageEnum.After, list, New SmRecordList)
        Return list
    End Function

    ''' <summary>A flow process (SmartFlow's part) with the document attached and the nodes, in order, not reached yet.</summary>
    Public Function NewProcess(ByVal name As String, ByVal doc As ISmObject, ByVal ParamArray nodes() As String) As ISmObject
        Dim process As ISmObject = Add("Flow Process", "TDM_NAME", name)
        process.LinkOneLevelEx(Session.MetaInfo.SmClassByName("Flow Process Content").ClassId, doc, Nothing, Session.ObjectStore.DefaultBehavior)
        For Each node In nodes
            Session.DatabaseConnection.ExecSQL("insert into tdm_sf_node (object_id, process_object_id, tdm_name) values (nextval('sm_object_id_seq'), @p0, @p1)", process.ObjectId, node)
        Next
        Return process
    End Function

    ''' <summary>Sends the process on: the next node (the first, at the start) becomes its working node, then OnSendBefore
    ''' and OnSendAfter run with the process at that node and a Continue response; shown runs after each.</summary>
    Public Sub Send(ByVal process As ISmObject, ByVal shown As Action)
        Session.DatabaseConnection.ExecSQL("update tdm_sf_node set node_status = case node_status when 'WORKING' then 'DONE' else 'WORKING' end" &
                                           " where process_object_id = @p0 and (node_status = 'WORKING' or object_id = (select min(object_id)" &
                                           " from tdm_sf_node where process_object_id = @p0 and node_status = 'WAITING'))", process.ObjectId)
        Dim flowSession As New SmFlowSession With {.FlowStore = New SmFlowStore(Session)}
        Dim flowProcess As SmFlowProcess = flowSession.FlowStore.RetrieveFlowProcess(process.ClassId, process.ObjectId)
        Dim node As SmNode = CType(flowProcess.GetWorkingNodes()(0), SmNode)
        Dim response As New SmResponse With {.Name = "Continue", .ResponseType = ResponseTypeEnum.RTP_CONTINUE}
        Console.WriteLine("    at node " & node.Name & ": OnSendBefore answered " & CInt(Hooks.OnSendBefore(flowSession, flowProcess, node, response)))
        shown()
        Console.WriteLine("    at node " & node.Name & ": OnSendAfter answered " & CInt(Hooks.OnSendAfter(flowSession, flowProcess, node, response)))
        shown()
    End Sub

    ''' <summary>A user (SmarTeam's administration) with that login and password, daily rate and groups.</summary>
    Public Function AddUser(ByVal login As String, ByVal password As String, ByVal dailyRate As Double, ByVal ParamArray groups() As String) As ISmObject
        Dim user As ISmObject = Add("Users", "LOGIN", login, "FIRST_NAME", login, "LAST_NAME", "Example", "CN_DAILY_RATE", dailyRate)
        Session.DatabaseConnection.ExecSQL("update users set user_password = md5(@p1) where object_id = @p0", user.ObjectId, password)
        For Each group In groups
            Session.DatabaseConnection.ExecSQL("insert into user_group (usr_object_id, grp_object_id) select @p0, object_id from auth_groups where group_name = @p1", user.ObjectId, group)
        Next
        Return user
    End Function

    ''' <summary>The number a count query (its column N) gives, with values for @p0, @p1 ...</summary>
    Public Function Count(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Dim rows As New SmRecordList
        Dim queryId As Long
        Session.DatabaseConnection.OpenQuery(sql, values, SelectModeEnum.stQueryOnData, queryId)
        Session.DatabaseConnection.AppendRecordFromDBCursor(queryId, rows)
        Return CInt(rows.Value("N", 0))
    End Function

    ''' <summary>Assigns the user to the task with that share in percent, as the product's assignment page does.</summary>
    Public Sub Assign(ByVal task As ISmObject, ByVal user As ISmObject, ByVal share As Double)
        Session.DatabaseConnection.ExecSQL("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (@p0, @p1, @p2, 'N')", task.ObjectId, user.ObjectId, share)
    End Sub
End Class

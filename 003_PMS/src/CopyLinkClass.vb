' Copies the links that the original tasks had to documents onto their current copies, and carries
' over each link's CN_WEIGHT. Copy builds a list of the tasks' original IDs and uses the first
' document and first task to find a link class. It reads that class's link table twice, once with
' the task on side 2 and once with it on side 1. For each row whose task and document are both in
' the given collections, it creates the same kind of link between the current objects.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Public Class CopyLinkClass
    ''' <summary>
    ''' Session given to the constructor; every metadata lookup, query, retrieve and link call in
    ''' Copy goes through it.
    ''' </summary>
    Private SmSession As ISmSession

    Public Sub New(ByRef _SmSession As ISmSession)
        SmSession = _SmSession
    End Sub
    ''' <summary>
    ''' Does nothing unless both collections hold items, and returns no value. Collection items are
    ''' read by 1-based index and also by string key.
    ''' </summary>
    Public Function Copy(ByRef Doc As DOCClass, ByRef WBS As WBSClass)
        Dim i As Integer
        Dim d As ISmClasses
        Dim b As ISmBehavior
        Dim TaskDocLink As STObject
        Dim DocObj, connection As ISmObject
        Dim q As ISmSimpleQuery
        Dim TaskInspStr As String
        Dim TaskClassID As Integer
        Dim TaskInsp As STObject
        Dim TaskObj As ISmObject
        Const Comma_ As String = ","
        Const CloseBrackets_ As String = "))"
        Dim str(5) As String

        If Doc.ObjectCollection.Count > 0 And WBS.ObjectCollection.Count > 0 Then

            ' A clone is used so the session's default behavior stays unchanged. The clone answers
            ' No to confirmations and skips authorization checks and scripts on the link and
            ' update calls below.
            b = SmSession.ObjectStore.DefaultBehavior.Clone
            b.ConfirmOperations = ConfirmOperationEnum.AnswerNo
            b.CheckAuthorization = False
            b.InvokeScripts = False

            ' The task class is resolved through PMSModule's name mapping; its ClassId restricts
            ' the task side of the link-table query.
            TaskClassID = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId

            If WBS.ObjectCollection.Count > 0 Then

                TaskInspStr = ""

                ' Joins OrgObjectID values with commas. For example, tasks with original IDs 101
                ' and 102 give "101,102"; a Nothing item adds no ID.
                For i = 0 To WBS.ObjectCollection.Count - 1
                    TaskInsp = WBS.ObjectCollection.Item(i + 1)
                    If Not TaskInsp Is Nothing Then
                        If Not i = 0 Then
                            TaskInspStr &= Comma_
                        End If
                        TaskInspStr &= (TaskInsp.OrgObjectID).ToString
                    End If
                Next

                ' Only the first document and the first task are used to find a link class, and
                ' only d(0) is used afterwards, so every pair is linked with that one class.
                DocObj = SmSession.ObjectStore.RetrieveObject(Doc.ObjectCollection.Item(1).ClassID, Doc.ObjectCollection.Item(1).ObjectID)
                TaskObj = SmSession.ObjectStore.RetrieveObject(WBS.ObjectCollection.Item(1).ClassID, WBS.ObjectCollection.Item(1).ObjectID)

                d = SmSession.ObjectStore.GetPossibleLinkClassesBetweenObjects(DocObj, TaskObj, LinkQueryDirectionEnum.lqdBothWays)

                If d.Count > 0 Then

                    q = SmSession.ObjectStore.NewSimpleQuery

                    'Value 1

                    q.SelectStatement = "SELECT CLASS_ID1, OBJECT_ID1, CLASS_ID2, OBJECT_ID2, CN_WEIGHT FROM " & d(0).TableName & " WHERE "

                    ' The six parts are joined into one statement, for example "... WHERE
                    ' (CLASS_ID2 = 7 AND OBJECT_ID2 IN (101,102))". The integer class ID becomes
                    ' text when it is assigned to the string slot.
                    With q
                        str(0) = .SelectStatement
                        str(1) = "(CLASS_ID2 = "
                        str(2) = TaskClassID
                        str(3) = " AND OBJECT_ID2 IN ("
                        str(4) = TaskInspStr
                        str(5) = CloseBrackets_
                        .SelectStatement = String.Concat(str)
                    End With
                    q.Run()
                    For i = 0 To q.QueryResult.RecordCount - 1

                        ' Uses the row's original task ID as a string key into the WBS collection.
                        TaskInsp = WBS.ObjectCollection.Item(q.QueryResult.ValueAsString("OBJECT_ID2", i))
                        ' The document is looked up only if the key exists; otherwise Nothing
                        ' makes the row be skipped.
                        TaskDocLink = If(Doc.ObjectCollection.Contains(q.QueryResult.ValueAsString("OBJECT_ID1", i)), Doc.ObjectCollection.Item(q.QueryResult.ValueAsString("OBJECT_ID1", i)), Nothing)

                        If Not TaskInsp Is Nothing And Not TaskDocLink Is Nothing Then

                            DocObj = SmSession.ObjectStore.RetrieveObject(TaskDocLink.ClassID, TaskDocLink.ObjectID)
                            TaskObj = SmSession.ObjectStore.RetrieveObject(TaskInsp.ClassID, TaskInsp.ObjectID)

                            If Not TaskObj Is Nothing And Not DocObj Is Nothing Then

                                ' Creates the link between the current objects. The old link's
                                ' weight is then written on it and saved with the same behavior.
                                connection = DocObj.LinkOneLevelEx(d(0).ClassId, TaskObj, Nothing, b)
                                connection.Data.Value("CN_WEIGHT") = q.QueryResult.ValueAsString("CN_WEIGHT", i)
                                connection.UpdateEx(b)
                            End If
                        End If

                    Next

                    'Value 2

                    q.SelectStatement = "SELECT CLASS_ID1, OBJECT_ID1, CLASS_ID2, OBJECT_ID2, CN_WEIGHT " & " FROM " & d(0).TableName & " WHERE "
                    ' Repeats the first pass with the sides swapped, so links stored with the task
                    ' on side 1 are also copied.
                    With q
                        str(0) = .SelectStatement
                        str(1) = "(CLASS_ID1 = "
                        str(2) = TaskClassID
                        str(3) = " AND OBJECT_ID1 IN ("
                        str(4) = TaskInspStr
                        str(5) = CloseBrackets_
                        .SelectStatement = String.Concat(str)
                    End With
                    q.Run()
                    For i = 0 To q.QueryResult.RecordCount - 1

                        TaskInsp = WBS.ObjectCollection.Item(q.QueryResult.ValueAsString("OBJECT_ID1", i))
                        TaskDocLink = If(Doc.ObjectCollection.Contains(q.QueryResult.ValueAsString("OBJECT_ID2", i)), Doc.ObjectCollection.Item(q.QueryResult.ValueAsString("OBJECT_ID2", i)), Nothing)

                        If Not TaskInsp Is Nothing And Not TaskDocLink Is Nothing Then

                            DocObj = SmSession.ObjectStore.RetrieveObject(TaskDocLink.ClassID, TaskDocLink.ObjectID)
                            TaskObj = SmSession.ObjectStore.RetrieveObject(TaskInsp.ClassID, TaskInsp.ObjectID)


                            If Not TaskObj Is Nothing And Not DocObj Is Nothing Then

                                connection = DocObj.LinkOneLevelEx(d(0).ClassId, TaskObj, Nothing, b)
                                connection.Data.Value("CN_WEIGHT") = q.QueryResult.ValueAsString("CN_WEIGHT", i)
                                connection.UpdateEx(b)
                            End If
                        End If

                    Next

                End If
            End If
        End If

    End Function
End Class

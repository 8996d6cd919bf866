' After a document is released, each PMS task linked to it through the document-relation link
' class gets the link's weight added to its progress, capped at 100. The task's result end is
' stamped with the current time, and a missing result start is filled in from the task's term.
' Each task is saved with a cloned behavior, then passed to Update_Cost and Propagation2.
' GetStartDate asks a database-side GET_START_DATE function, in SQL Server or Oracle dialect, for
' a start date and returns it as a Double.
Imports SmarTeam.Std.Interop.SmarTeam

Module Document
    Function After_Release_Doc(ByVal SmSession As SmApplic.ISmSession, _
                        ByVal ClassId As Integer, _
                        ByVal Operation As SmApplic.ISmOperation, _
                        ByVal Stage As SmartServerHook.HookStageEnum, _
                        ByVal Str As String, _
                        ByVal FirstPar As SmRecList.SmRecordList, _
                        ByVal SecondPar As SmRecList.SmRecordList, _
                        ByVal ThirdPar As SmRecList.SmRecordList) _
                        As SmartServerHook.ErrorCodeEnum
        Dim DocRelClass, PMSClass As SmApplic.ISmClass
        Dim idx As Integer
        Dim doc_rel As SmApplic.ISmObject
        Dim task_row As SmApplic.ISmObject
        Dim SmBehavior As SmApplic.ISmBehavior

        ' The link class name goes through GetRealName, while the task class is looked up by the
        ' literal name "PMS".
        DocRelClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_DOC_REL"))
        PMSClass = SmSession.MetaInfo.SmClassByName("PMS")

        ' The default behavior is cloned so it stays unchanged. The copy answers No to
        ' confirmations and runs no scripts during the save below.
        SmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        SmBehavior.ConfirmOperations = SmApplic.ConfirmOperationEnum.AnswerNo
        SmBehavior.InvokeScripts = False

        Dim SmQueryDefinition As SmApplic.ISmQueryDefinition
        Dim Select1 As SmApplic.ISmQueryResultAttributes
        Dim roles As SmApplic.ISmQueryRoles
        Dim CompositeObjects As SmApplic.ISmCompositeObjects
        Dim CompositeObject As SmApplic.ISmCompositeObject
        Dim DocObj As SmApplic.ISmObject
        Dim tasks_calc_Obj As SmApplic.ISmObject

        ' FirstPar carries the CLASS_ID and OBJECT_ID of the released document.
        DocObj = SmSession.ObjectStore.RetrieveObject(FirstPar.ValueAsInteger("CLASS_ID"), FirstPar.ValueAsInteger("OBJECT_ID"))
        SmQueryDefinition = DocObj.ObjectStore.NewQueryDefinition()
        Select1 = SmQueryDefinition.Select
        roles = SmQueryDefinition.Roles
        ' The aliases "S" (task) and "L" (link) tie each selected attribute to its class. Progress
        ' and result end come from the task, and the weight comes from the link.
        roles.Add(PMSClass.ClassId, "S")
        roles.Add(DocRelClass.ClassId, "L")
        Select1.Add("CN_PROGRESS", "S")
        Select1.Add("CN_RESULT_END", "S")
        Select1.Add("CN_WEIGHT", "L")
        CompositeObjects = DocObj.RetrieveRelationsAndLinks(SmQueryDefinition)
        ' Each composite object is one link and task pair.
        For idx = 0 To CompositeObjects.Count - 1
            CompositeObject = CompositeObjects.Item(idx)
            doc_rel = CompositeObject.ItemByClassId(DocRelClass.ClassId)
            task_row = CompositeObject.ItemByClassId(PMSClass.ClassId)
            ' A zero weight throws and stops the loop. Tasks earlier in the loop are already saved
            ' by then.
            If (doc_rel.Data.Value("CN_WEIGHT") = 0) Then
                Throw New Exception("Can't get Weight")
            End If
            ' The query row holds only the selected columns, so edits and the save go through a
            ' separately retrieved task object.
            tasks_calc_Obj = SmSession.ObjectStore.RetrieveObject(task_row.ClassId, task_row.ObjectId)
            ' Example: progress 80 plus weight 30 is 110, so progress becomes 100. Progress 60
            ' plus weight 30 gives 90.
            If (task_row.Data.Value("CN_PROGRESS") + doc_rel.Data.Value("CN_WEIGHT") > 100) Then
                tasks_calc_Obj.Data.Value("CN_PROGRESS") = 100
            Else
                tasks_calc_Obj.Data.Value("CN_PROGRESS") = task_row.Data.Value("CN_PROGRESS") + doc_rel.Data.Value("CN_WEIGHT")
            End If
            tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_END") = Now.ToOADate
            ' A DBNull start and a zero start are handled the same way. A missing term, or one
            ' below 1, becomes 1 and the start is set to now. Otherwise GetStartDate works back
            ' from now using the term.
            If IsDBNull(tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START")) Then
                If IsDBNull(tasks_calc_Obj.Data.Value("CN_TERM")) Then
                    tasks_calc_Obj.Data.Value("CN_TERM") = 1
                    tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = Now.ToOADate()
                ElseIf (tasks_calc_Obj.Data.Value("CN_TERM") < 1) Then
                    tasks_calc_Obj.Data.Value("CN_TERM") = 1
                    tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = Now.ToOADate()
                Else
                    tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = GetStartDate(SmSession, tasks_calc_Obj.ObjectId, Now, tasks_calc_Obj.Data.Value("CN_TERM"))
                End If
            ElseIf (tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = 0) Then
                If IsDBNull(tasks_calc_Obj.Data.Value("CN_TERM")) Then
                    tasks_calc_Obj.Data.Value("CN_TERM") = 1
                    tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = Now.ToOADate()
                ElseIf (tasks_calc_Obj.Data.Value("CN_TERM") < 1) Then
                    tasks_calc_Obj.Data.Value("CN_TERM") = 1
                    tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = Now.ToOADate()
                Else
                    tasks_calc_Obj.Data.ValueAsDate("CN_RESULT_START") = GetStartDate(SmSession, tasks_calc_Obj.ObjectId, Now, tasks_calc_Obj.Data.Value("CN_TERM"))
                End If
            End If
            ' The task is saved before Update_Cost and Propagation2, and both receive the updated
            ' object.
            tasks_calc_Obj.UpdateEx(SmBehavior)
            Update_Cost(SmSession, tasks_calc_Obj)
            Propagation2(SmSession, tasks_calc_Obj, tasks_calc_Obj.ClassId)
        Next

        ' The hook returns ssOK unless an exception was thrown.
        Return SmartServerHook.ErrorCodeEnum.ssOK

    End Function

    ''' <summary>
    ''' If Duration is negative or EndDate is not after the OLE Automation zero date, nothing is
    ''' queried and the result stays 0.
    ''' </summary>
    Public Function GetStartDate(ByRef SmSession As SmApplic.ISmSession, _
                                  ByVal ObjectId As Long, _
                                  ByVal EndDate As System.DateTime, _
                                  ByVal Duration As Single) As Double

        '//db.DatabaseType = 2 orcale   4 MSSQL 
        If (Duration >= 0 And EndDate.ToOADate > 0) Then
            Dim sql As String
            Dim oSq As SmApplic.ISmSimpleQuery
            Dim FuncName As String
            oSq = SmSession.ObjectStore.NewSimpleQuery()
            oSq.RunQueryMode = SmApplic.RunQueryModeEnum.QueryDatabase
            If (SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.dbtMSSQLServer) Then


                ' On SQL Server the function is qualified with the database owner.
                FuncName = GetDBOwner(SmSession) & ".GET_START_DATE"
                sql = "SELECT " & FuncName & "( " & ObjectId
                ' The date is sent as year-month-day with no zero padding and no time of day.
                ' Duration is inserted as plain text.
                sql = sql & ", convert( datetime, '" & EndDate.Year & "-" & EndDate.Month & "-" & EndDate.Day & "', 120 )"
                sql = sql & ", " & Duration & ") enddate from dual"
            ElseIf (SmSession.Database.DatabaseType = SmApplic.DatabaseTypeEnum.dbtOracle) Then
                'GET_START_DATE( owner_id, owner_class_id, Attribute, end_date, Duration ) RETURN DATE;
                sql = "SELECT GET_START_DATE( " & ObjectId

                sql = sql & ", to_date('" & EndDate.Year & "-" & EndDate.Month & "-" & EndDate.Day & "','yyyy-MM-dd')"
                sql = sql & ", " & Duration & ") enddate from dual"
            End If
            oSq.SelectStatement = sql
            oSq.Run()
            ' The value is read from the ENDDATE column alias and returned as an OLE Automation
            ' date number.
            GetStartDate = oSq.QueryResult.ValueAsDate("ENDDATE")

            oSq.QueryResult.Clear()
            oSq = Nothing
            sql = "'"
        End If
    End Function
End Module
